/*
 * Acknowledgement packet that extends the base packet with a count of reliable packets that could
 * not be delivered and a flags byte saying whether the sender has been seen on the web or on its
 * dashboard. Both fields are optional when parsing, so a shorter packet still parses successfully.
 */
using System;
using System.Linq;
using System.Text;

namespace CyleNor.Info.Packets
{
    public class AcknowledgePacketInfo : PacketInfo
    {
        [Flags]
        public enum AcknowledgeFlagValues : byte
        {
            None = 0,
            SeenOnWeb = 1 << 0,
            SeenOnWebDashboard = 1 << 1,
        }
        public uint ReliableUndeliverableCount;

        public AcknowledgeFlagValues AcknowledgeFlags;

        public AcknowledgePacketInfo()
        {
            PacketType = PacketTypes.Acknowledge;
        }

        public AcknowledgePacketInfo(ArraySegment<Byte> data)
            : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<Byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            // --- Flags ---

            if (data.Count - index < 4)
                return true;
            // With too few bytes left for the count, parsing returns true rather than false,
            // leaving the count at 0 and the flags at None.
            this.ReliableUndeliverableCount = BitConverter.ToUInt32(data.Array!, data.Offset + index);
            index += 4;

            if (data.Count - index < 1)
                return true;
            this.AcknowledgeFlags = (AcknowledgeFlagValues)data.Array![data.Offset + index];
            index += 1;

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            System.IO.MemoryStream stream = new System.IO.MemoryStream();
            stream.Write(base.ToBytes(keyInfo));

            // Serialization always writes both fields, so the output is the base bytes plus 5.
            stream.Write(BitConverter.GetBytes(this.ReliableUndeliverableCount));

            stream.Write([(byte)this.AcknowledgeFlags]);

            return stream.ToArray();
        }
    }
}
