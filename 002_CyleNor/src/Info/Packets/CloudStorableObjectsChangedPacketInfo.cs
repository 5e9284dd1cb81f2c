/*
 * Builds and reads a notice that cloud objects changed. It carries only a change type, as a 4-byte
 * integer after the base packet fields, and TryParse and ToBytes use that same layout.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;

using CyleNor.Extensions;

namespace CyleNor.Info.Packets
{
    public class CloudStorableObjectsChangedPacketInfo : PacketInfo
    {
        public CloudStorableObjectsChangedPacketInfo()
        {
            PacketType = PacketTypes.CloudStorableObjectsChanged;
            // Assignment replaces any earlier flags, so RequestAcknowledge ends up as the only
            // one.
            Flags = PacketFlags.RequestAcknowledge;
        }

        public CloudStorableObjectsChangedPacketInfo(ArraySegment<byte> data) : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            // If fewer than 4 bytes remain after the base fields, the parse fails.
            if (data.Count - index < 4)
                return false;

            // ChangeType, 4 bytes
            ChangeType = (CloudStorableObjectChangeTypes)BitConverter.ToInt32(data.Array, data.Offset + index);
            index += 4;

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            MemoryStream stream = new MemoryStream();

            stream.Write(base.ToBytes(keyInfo));

            // ChangeType, 4 bytes
            stream.Write(BitConverter.GetBytes((int)ChangeType));

            return stream.ToArray();
        }

        public CloudStorableObjectChangeTypes ChangeType;
    }
}
