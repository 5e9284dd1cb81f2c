/*
 * Defines the common packet header and the factory that turns received bytes into typed packets.
 * TryCreateFrom checks that the 45-byte header can fit, reads the type value from the first four
 * bytes, wraps the buffer in the matching subclass and runs its TryParse override. Each override
 * calls this base TryParse first and then reads its own fields from the same shared index. ToBytes
 * works the other way: subclasses write the header from here and append their fields in the same
 * order.
 */
using System.Text;

using CyleNor.Extensions;

namespace CyleNor.Info.Packets;

public class PacketInfo
{
    /// <summary>
    ///     We track which instance we are creating the packets on.
    ///     Keep in the same AppDomain we're contained in.
    /// </summary>
    private static readonly Guid _instanceId =
        Guid.NewGuid();
    
    #region Nested Types

    /// <summary>
    /// Values are numbered from zero in declaration order and go on the wire as a 32-bit int, so
    /// ClientHello is 0 and MtuFragmentedPong is 19. Inserting or reordering members changes how
    /// peers built with the old order read packets.
    /// </summary>
    public enum PacketTypes
    {
        ClientHello,
        Acknowledge,
        CloudStorableObjectChanged,
        CloudStorableObjectsChanged,
        Disconnected,
        ClientShutdown,
        Metrics,
        SeenOnWeb,
        Command,
        CommandComplete,
        SetAppState,
        Ping,
        Pong,
        AcknowledgeDisconnected,
        CloudStorableKeyedObjectChanged,
        MtuPing,
        MtuPong,
        SetMtu,
        MtuFragmentedPing,
        MtuFragmentedPong,
    }

    /// <summary>
    /// Serialized as one byte at header offset 20, and each member is its own bit so the flags
    /// combine with |.
    /// </summary>
    [Flags]
    public enum PacketFlags : byte
    {
        RequestAcknowledge = 0b00000001,
        ResetPacketIndex = 0b00000010
    }

    /// <summary>
    /// ToBytes never writes these bits. They travel only with the object as send instructions,
    /// alongside SendExpandSize.
    /// </summary>
    [Flags]
    public enum PacketSendFlags : byte
    {
        NoSend = 0b00000001,
        NoFragmenting = 0b00000010,
        ExpandToSize = 0b00000100
    }

    #endregion

    #region Constructors

    public PacketInfo()
    {
    }

    /// <summary>
    /// Subclasses pass the received buffer through here and keep a reference to it in _data.
    /// </summary>
    protected PacketInfo(
        ArraySegment<byte> data)
    {
        _data = data;
    }

    #endregion
    
    #region Data Members

    public PacketTypes PacketType;
    public Guid PacketId;
    public PacketFlags Flags;
    public ulong PacketIndex;
    /// <summary>
    /// Only TryParse fills this field. ToBytes writes the static _instanceId instead, so setting
    /// InstanceId does not change outgoing bytes.
    /// </summary>
    public Guid InstanceId;
    public ArraySegment<byte> Payload;
    public PacketSendFlags SendFlags;
    public int SendExpandSize;

    protected ArraySegment<byte> _data;

    private ulong _createVersion;
    
    #endregion
    
    #region Public Methods

    public static bool TryCreateFrom(
        ulong version,
        ArraySegment<byte> data,
        out PacketInfo? packet)
    {
        packet = null;
        
        // 45 = 4 type + 16 packet id + 1 flags + 8 packet index + 16 instance id, the exact header
        // TryParse reads.
        if (data.Count < 45)
        {
            return false;
        }

        // The type is read here only to choose a subclass, and TryParse reads it again.
        var rawPacketType =
            BitConverter.ToInt32(
                data.Array!,
                data.Offset);

        var packetType =
            (PacketTypes) rawPacketType;

        // Starting at zero makes the subclass parse begin at the start of the segment and walk
        // over the header again.
        var index = 0;

        switch (packetType)
        {
            case PacketTypes.ClientHello:

                // The packet is assigned before parsing, so after a false return it can still be
                // non-null and partly filled. Success is given by the return value, not by the out
                // value.
                packet =
                    new ClientHelloPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.Acknowledge:

                packet =
                    new AcknowledgePacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.CloudStorableObjectChanged:

                packet =
                    new CloudStorableObjectChangedPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.CloudStorableObjectsChanged:

                packet =
                    new CloudStorableObjectsChangedPacketInfo(
                        data);
                
                packet._createVersion = version;
                
                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.Disconnected:

                packet =
                    new DisconnectedPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.ClientShutdown:

                packet =
                    new ClientShutdownPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.Metrics:

                packet =
                    new MetricsPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.SeenOnWeb:

                packet =
                    new SeenOnWebPacketInfo(
                        data);
                
                packet._createVersion = version;
                
                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.Command:

                packet =
                    new CommandPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.CommandComplete:

                packet =
                    new CommandCompletePacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.SetAppState:

                packet =
                    new SetAppStatePacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.Ping:

                packet =
                    new PingPacketInfo(
                        data);
                
                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.Pong:

                packet =
                    new PongPacketInfo(
                        data);
                
                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.AcknowledgeDisconnected:
                
                packet =
                    new AcknowledgeDisconnectedPacketInfo(
                        data);
                
                packet._createVersion = version;
                
                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.CloudStorableKeyedObjectChanged:
                
                packet =
                    new CloudStorableKeyedObjectChangedPacketInfo(
                        data);
                
                packet._createVersion = version;
                
                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.MtuPing:

                packet =
                    new MtuPingPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.MtuPong:

                packet =
                    new MtuPongPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.SetMtu:

                packet =
                    new SetMtuPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);
            
            case PacketTypes.MtuFragmentedPing:

                packet =
                    new MtuFragmentedPingPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            case PacketTypes.MtuFragmentedPong:

                packet =
                    new MtuFragmentedPongPacketInfo(
                        data);

                packet._createVersion = version;

                return packet.TryParse(
                    data,
                    ref index);

            // A type value outside the enum, such as 20 or a negative number, gives false and
            // null.
            default:
                packet = null;
                return false;
        }
    }

    #endregion

    #region Virtual Methods

    protected virtual bool TryParse(
        ArraySegment<byte> data,
        ref int index)
    {
        if (data.Array == null)
        {
            return false;
        }

        // This is read at data.Offset rather than at index, which lines up only because
        // TryCreateFrom starts index at zero.
        PacketType =
            (PacketTypes) BitConverter.ToInt32(
                data.Array!,
                data.Offset);

        index += 4;

        PacketId =
            data.ToGuid(
                index);

        index += 16;

        // Offsets within the segment: type at 0, packet id at 4, flags at 20, packet index at 21,
        // instance id at 29, ending at 45.
        Flags =
            (PacketFlags) data.Array[
                data.Offset + index];

        index++;

        PacketIndex =
            BitConverter.ToUInt64(
                data.Array,
                data.Offset + index);

        index += 8;

        InstanceId =
            data.ToGuid(
                index);

        index += 16;

        return true;
    }

    #endregion

    #region Public Methods

    /// <summary>
    /// Writes the same 45-byte layout that TryParse reads. The integers use BitConverter's machine
    /// byte order, so both ends must share that order.
    /// </summary>
    public virtual byte[] ToBytes(
        PacketKeyInfo keyInfo)
    {
        var ms = new MemoryStream();

        ms.Write(
            BitConverter.GetBytes(
                (int)PacketType),
            0,
            4);

        ms.Write(
            PacketId.ToByteArray(),
            0,
            16);

        ms.WriteByte(
            (byte) Flags);

        ms.Write(
            BitConverter.GetBytes(
                PacketIndex),
            0,
            8);

        // The process-wide id is sent rather than the InstanceId field, so a packet re-sent after
        // parsing carries this process's id, not the original sender's.
        ms.Write(
            _instanceId.ToByteArray(),
            0,
            16);

        return ms.ToArray();
    }

    #endregion
}
