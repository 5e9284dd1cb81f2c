/*
 * Carries one Dashboard flag after the common packet fields. The default constructor marks the
 * packet SeenOnWeb with acknowledgement requested, ToBytes appends the flag as one byte after the
 * base serialization, and TryParse reads it back, leaving Dashboard false when no byte remains.
 */
using System;

namespace CyleNor.Info.Packets
{
    public class SeenOnWebPacketInfo : PacketInfo
    {
        public bool Dashboard { get; set; }

        public SeenOnWebPacketInfo()
        {
            PacketType = PacketTypes.SeenOnWeb;
            Flags = PacketFlags.RequestAcknowledge;
        }
        public SeenOnWebPacketInfo(
            ArraySegment<byte> data)
            : base(
                data)
        {
        }

        protected override bool TryParse(
            ArraySegment<byte> data,
            ref int index)
        {
            if (!base.TryParse(
                    data,
                    ref index)
                || (data.Array == null))
                return false;

            if ((data.Count - index) < 1)
                return true;

            // Any nonzero byte counts as true, though ToBytes only ever writes 0 or 1.
            Dashboard = data.Array[data.Offset + index]
                > 0;
            index++;

            return true;
        }

        public override byte[] ToBytes(
            PacketKeyInfo? keyInfo)
        {
            var ms = new System.IO.MemoryStream();

            ms.Write(base.ToBytes(keyInfo));

            ms.WriteByte(
                (byte)(Dashboard
                    ? 1
                    : 0));

            return ms.ToArray();
        }
    }
}
