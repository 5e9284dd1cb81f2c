/*
 * Lays out the completion reply as the base packet fields, a 16-byte command id, then two BSON
 * blobs for the result and the error. Each blob has a 2-byte unsigned length prefix. A zero length
 * stands for "no blob" in both directions: ToBytes writes 0 for null, and TryParse then leaves the
 * property unassigned.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;

using CyleNor.Extensions;

namespace CyleNor.Info.Packets
{
    /// <summary>
    /// Used to signal the requesting client when a remote command has completed.
    /// </summary>
    public class CommandCompletePacketInfo : PacketInfo
    {
        public CommandCompletePacketInfo()
        {
            PacketType = PacketTypes.CommandComplete;
            // ORs the flag in, so any flags already set are kept.
            Flags |= PacketFlags.RequestAcknowledge;
        }

        public CommandCompletePacketInfo(ArraySegment<byte> data) : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            // Covers only the id and the first length prefix; each variable part is checked once
            // its length has been read.
            if (data.Count - index < 16 + 2)
                return false;

            // Id, 16 bytes
            var id = data.ToGuid(index);
            Id = id;
            index += 16;

            // ResultBsonLength, 2 bytes
            UInt16 resultBsonLength = BitConverter.ToUInt16(data.Array, data.Offset + index);
            index += 2;

            // Requires the result bytes plus the 2-byte error length that follows, so the next
            // ToUInt16 stays inside the segment. For example, a length of 10 needs 12 bytes left.
            if (data.Count - index < resultBsonLength + 2)
                return false;

            // ResultBson
            if (resultBsonLength > 0)
            {
                ResultBson = new byte[resultBsonLength];
                Buffer.BlockCopy(data.Array, data.Offset + index, ResultBson, 0, resultBsonLength);
                index += resultBsonLength;
            }

            // ResultErrorBson
            UInt16 resultErrorBsonLength = BitConverter.ToUInt16(data.Array, data.Offset + index);
            index += 2;

            // If the error length is larger than what remains, the parse fails; a length of 0
            // skips the copy and leaves ResultErrorBson as it was.
            if (data.Count - index < resultErrorBsonLength)
                return false;

            if (resultErrorBsonLength > 0)
            {
                ResultErrorBson = new byte[resultErrorBsonLength];
                Buffer.BlockCopy(data.Array, data.Offset + index, ResultErrorBson, 0, resultErrorBsonLength);
                index += resultErrorBsonLength;
            }

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            MemoryStream stream = new MemoryStream();

            stream.Write(base.ToBytes(keyInfo));

            // Id, 16 bytes
            var id = Id;
            stream.Write(id.ToByteArray());

            // ResultBson
            if (ResultBson != null)
            {
                stream.Write(BitConverter.GetBytes((UInt16)ResultBson.Length));
                stream.Write(ResultBson);
            }
            else
            {
                // A null blob and an empty array both go out as length 0 and are parsed back as
                // null.
                stream.Write(BitConverter.GetBytes((UInt16)0));
            }

            // ResultErrorBson
            if (ResultErrorBson != null)
            {
                stream.Write(BitConverter.GetBytes((UInt16)ResultErrorBson.Length));
                stream.Write(ResultErrorBson);
            }
            else
            {
                stream.Write(BitConverter.GetBytes((UInt16)0));
            }

            return stream.ToArray();
        }

        public Guid Id { get; set; }
        public byte[]? ResultBson { get; set; }
        public byte[]? ResultErrorBson { get; set; }
    }
}
