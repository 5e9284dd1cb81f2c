/*
 * Builds and reads a disconnect notice that carries nothing beyond the base packet fields.
 * TryParse and ToBytes only defer to the base implementation. The parameterless constructor tags
 * the packet as Disconnected and requests acknowledgement.
 */
using System;
using System.IO;
using System.Linq;

namespace CyleNor.Info.Packets
{
    public class DisconnectedPacketInfo : PacketInfo
    {
        public DisconnectedPacketInfo()
        {
            PacketType = PacketTypes.Disconnected;
            // Assignment replaces any earlier flags, leaving RequestAcknowledge as the only one.
            Flags = PacketFlags.RequestAcknowledge;
        }

        public DisconnectedPacketInfo(ArraySegment<byte> data) : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            MemoryStream stream = new MemoryStream();

            stream.Write(base.ToBytes(keyInfo));

            return stream.ToArray();
        }
    }
}
