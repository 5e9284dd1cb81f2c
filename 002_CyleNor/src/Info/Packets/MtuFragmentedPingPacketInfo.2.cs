/*
 * Describes a probe packet that carries a target Size and a ProbeIndex counter after the common
 * 45-byte header. Setting Size also copies it into SendExpandSize and adds ExpandToSize to
 * SendFlags, so the size request travels with the object. TryParse and ToBytes handle the two
 * fields in the same order.
 */
using CyleNor.Extensions;

namespace CyleNor.Info.Packets;

public class MtuFragmentedPingPacketInfo :
    PacketInfo
{
    #region Constructors

    public MtuFragmentedPingPacketInfo()
    {
        PacketType = PacketTypes.MtuFragmentedPing;
        SendFlags = PacketSendFlags.NoFragmenting;
        Flags = PacketFlags.RequestAcknowledge;
    }

    public MtuFragmentedPingPacketInfo(ArraySegment<byte> data)
        : base(data)
    {
    }

    #endregion

    #region Properties

    private int _size;
    public int Size
    {
        get => _size;
        // Assigning SendFlags directly after this setter would drop the ExpandToSize bit it adds.
        set
        {
            _size = value;
            SendExpandSize = value;
            SendFlags |= PacketSendFlags.ExpandToSize;
        }
    }
    public long ProbeIndex;

    #endregion

    #region Virtual Methods

    protected override bool TryParse(
        ArraySegment<byte> data,
        ref int index)
    {
        if (!base.TryParse(
            data,
            ref index))
        {
            return false;
        }

        // Going through the property means a parsed packet also gets ExpandToSize set, on top of
        // empty SendFlags rather than NoFragmenting.
        Size = data.ToInt32At(
            ref index);

        ProbeIndex = data.ToInt64At(
            ref index);

        return true;
    }

    public override byte[] ToBytes(
        PacketKeyInfo packetKey)
    {
        var ms = new MemoryStream();

        ms.Write(
            base.ToBytes(
                packetKey));

        // The output is 45 + 4 + 8 = 57 bytes, and nothing here pads it toward Size.
        ms.Write(
            BitConverter.GetBytes(
                Size));

        ms.Write(
            BitConverter.GetBytes(
                ProbeIndex));

        return ms.ToArray();
    }

    #endregion
}
