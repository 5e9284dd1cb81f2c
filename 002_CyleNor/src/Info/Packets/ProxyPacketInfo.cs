/*
 * Wraps a secure packet with the endpoint it came from, behind a version number. The layout is
 * version (2 bytes), IPv4 address (4), port (2), then the remaining bytes as the inner packet.
 * TryCreateFrom splits received bytes along this layout, and CreateFrom builds the same layout
 * from an endpoint and a WrapPacketInfo, keeping the finished bytes for ToBytes.
 */
using System.Net;
using System.Text;


namespace CyleNor.Info.Packets;

internal class ProxyPacketInfo
{
    #region Constructors

    private ProxyPacketInfo()
    {
    }

    private ProxyPacketInfo(
        byte[] data)
    {
        _data = data;
    }

    #endregion

    #region Data Members

    public ulong Version;

    /// <summary>
    ///     This is the IP address of the machine that this packet
    ///     came in from.
    /// </summary>
    public IPEndPoint Source;

    public ArraySegment<byte> SecurePacketData;

    private byte[] _data;

    #endregion

    #region Public Methods

    public static bool TryCreateFrom(
        ArraySegment<byte> data,
        out ProxyPacketInfo packet)
    {
        packet = null;
        
        // The 8-byte prefix must be present plus at least 6 more bytes. With fewer, nothing is
        // read.
        if (data.Count < 14)
        {
            packet = null;
            return false;
        }

        var tempPacket =
            new ProxyPacketInfo();

        tempPacket.Version =
            BitConverter.ToUInt16(
                data.Array!,
                data.Offset);

        var index = 2;

        // Only CurrentVersion, which is 1, is accepted. Any other value returns false with packet
        // null.
        if (tempPacket.Version != CurrentVersion)
        {
            return false;
        }

        var sourceIp =
            new IPAddress(
                new ArraySegment<byte>(
                        data.Array!,
                        data.Offset + index,
                        4)
                    .ToArray());

        index += 4;

        // The port is read in machine byte order through BitConverter, matching how CreateFrom
        // writes it, not network order.
        var sourcePort =
            BitConverter.ToUInt16(
                data.Array!,
                data.Offset + index);

        index += 2;

        tempPacket.Source =
            new IPEndPoint(
                sourceIp,
                sourcePort);

        // The inner segment points into the caller's array without copying. For example, a 20-byte
        // input gives a 12-byte segment starting 8 bytes in, so the buffer must stay unchanged
        // while this packet is in use.
        tempPacket.SecurePacketData =
            new ArraySegment<byte>(
                data.Array!,
                data.Offset + index,
                data.Count - index);

        // Built through the parameterless constructor, so _data is never set on this path and
        // ToBytes does not return the input bytes.
        packet = tempPacket;

        return true;
    }

    public static ProxyPacketInfo CreateFrom(
        IPEndPoint source,
        WrapPacketInfo wrapPacketInfo)
    {
        var ms = new MemoryStream();

        // CurrentVersion is a UInt16, so this writes exactly the 2 bytes TryCreateFrom reads back.
        ms.Write(
            BitConverter.GetBytes(
                CurrentVersion));

        // The format holds 4 address bytes, so an IPv4-mapped IPv6 address is written as IPv4.
        ms.Write(source.Address.MapToIPv4().GetAddressBytes());
        ms.Write(BitConverter.GetBytes((UInt16)source.Port));

        ms.Write(
            wrapPacketInfo.ToBytes());

        // On this path only the byte array is stored. Version, Source and SecurePacketData stay
        // unset, and ToBytes returns this array.
        return new ProxyPacketInfo(
            ms.ToArray());
    }

    #endregion

    #region Public Methods

    public byte[] ToBytes() => _data;

    #endregion

    #region Fields

    internal static readonly UInt16 CurrentVersion = 1;

    #endregion
}
