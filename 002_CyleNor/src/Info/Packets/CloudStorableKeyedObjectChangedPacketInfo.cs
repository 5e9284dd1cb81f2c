/*
 * Packet announcing that a keyed cloud-stored object changed, carrying its revision and a key
 * hash. After the base fields the layout is an 8-byte revision, a 4-byte length, then that many
 * hash bytes.
 */
using System;

namespace CyleNor.Info.Packets
{
    public class CloudStorableKeyedObjectChangedPacketInfo : PacketInfo
    {
        public ulong CloudRevision;
        public byte[]? KeyHash;

        public CloudStorableKeyedObjectChangedPacketInfo()
        {
            PacketType = PacketTypes.CloudStorableKeyedObjectChanged;
            // Assigning replaces the whole flags value, so new instances request acknowledgement
            // and nothing else.
            Flags = PacketInfo.PacketFlags.RequestAcknowledge;
        }

        public CloudStorableKeyedObjectChangedPacketInfo(ArraySegment<byte> data)
            : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            // --- Revision ---

            if (data.Count - index < 8 + 4)
                return false;
            // The check above covers both the revision and the length prefix, so a packet too
            // short for them fails to parse, unlike the optional trailing fields of the
            // acknowledgement and hello packets.
            CloudRevision = BitConverter.ToUInt64(data.Array!, data.Offset + index);
            index += 8;

            // --- KeyHash ---

            int keyHashLength = BitConverter.ToInt32(data.Array!, data.Offset + index);
            index += 4;
            // For example, with 10 bytes left a length of 16 rejects the packet, while a length of
            // 0 gives an empty array.
            if (keyHashLength < 0 || data.Count - index < keyHashLength)
                return false;

            KeyHash = new byte[keyHashLength];
            Buffer.BlockCopy(data.Array!, data.Offset + index, KeyHash, 0, keyHashLength);

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            System.IO.MemoryStream stream = new System.IO.MemoryStream();
            stream.Write(base.ToBytes(keyInfo));

            stream.Write(BitConverter.GetBytes(CloudRevision));
            stream.Write(BitConverter.GetBytes(KeyHash?.Length ?? 0));
            stream.Write(KeyHash);

            return stream.ToArray();
        }
    }
}
