/*
 * Builds and reads a change notice for one cloud object. After the base packet fields come a
 * 16-byte object id and an 8-byte revision, 24 bytes in all. ToBytes writes these in the same
 * order that TryParse reads them, so the two methods must change together.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;

using CyleNor.Extensions;

namespace CyleNor.Info.Packets
{
    public class CloudStorableObjectChangedPacketInfo : PacketInfo
    {
        public CloudStorableObjectChangedPacketInfo()
        {
            // Assigns rather than ORs, so RequestAcknowledge replaces any flags set earlier.
            PacketType = PacketTypes.CloudStorableObjectChanged;
            Flags = PacketFlags.RequestAcknowledge;
        }

        public CloudStorableObjectChangedPacketInfo(ArraySegment<byte> data) : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            // Both fields have a fixed size, so one check for 24 remaining bytes covers both
            // reads; with fewer bytes the parse fails instead of reading past the segment.
            if (data.Count - index < 16 + 8)
                return false;

            // CloudObjectId, 16 bytes
            CloudObjectId = data.ToGuid(index);
            index += 16;

            // CloudRevision, 8 bytes
            CloudRevision = BitConverter.ToUInt64(data.Array, data.Offset + index);
            index += 8;

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            MemoryStream stream = new MemoryStream();

            stream.Write(base.ToBytes(keyInfo));

            // CloudObjectId, 16 bytes
            stream.Write(CloudObjectId.ToByteArray());

            // CloudRevision, 8 bytes
            stream.Write(BitConverter.GetBytes(CloudRevision));

            return stream.ToArray();
        }

        public Guid CloudObjectId;
        public UInt64 CloudRevision;
    }
}
