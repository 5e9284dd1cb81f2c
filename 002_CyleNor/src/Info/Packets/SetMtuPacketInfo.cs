/*
 * Packet that carries an MTU setting: Size as Int32, CanAutoFragment as one byte and SetIndex as
 * Int64, 13 bytes after the base header, read and written in that order. The parameterless
 * constructor replaces all flags with RequestAcknowledge alone.
 */
using System;
using System.IO;
using CyleNor.Extensions;

namespace CyleNor.Info.Packets;

public class SetMtuPacketInfo : PacketInfo
{
    public int Size;
    public bool CanAutoFragment;
    public long SetIndex;

    public SetMtuPacketInfo()
    {
        PacketType = PacketTypes.SetMtu;

        Flags = PacketFlags.RequestAcknowledge;
    }

    public SetMtuPacketInfo(ArraySegment<byte> data)
        : base(data)
    {
    }

    protected override bool TryParse(ArraySegment<byte> data, ref int index)
    {
        if (!base.TryParse(data, ref index))
            return false;

        Size = data.ToInt32At(ref index);
        CanAutoFragment = data.ToBoolAt(ref index);
        SetIndex = data.ToInt64At(ref index);

        return true;
    }

    public override byte[] ToBytes(PacketKeyInfo packetKey)
    {
        var ms = new MemoryStream();

        ms.Write(base.ToBytes(packetKey));
        ms.WriteInt32(Size);
        ms.WriteBool(CanAutoFragment);
        ms.WriteInt64(SetIndex);

        return ms.ToArray();
    }
}
