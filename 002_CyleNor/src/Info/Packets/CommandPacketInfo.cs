/*
 * Lays out a remote command request as the base packet fields, a 16-byte id, a UTF-8 name with a
 * 2-byte length, and an optional BSON options blob with a 2-byte length. Reading and writing
 * follow the same order. A missing options blob is sent as length 0 and leaves OptionsBson
 * unassigned when parsed.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;

using CyleNor.Extensions;

namespace CyleNor.Info.Packets
{
    public class CommandPacketInfo : PacketInfo
    {
        public CommandPacketInfo()
        {
            PacketType = PacketTypes.Command;
            Flags |= PacketFlags.RequestAcknowledge;
        }

        public CommandPacketInfo(ArraySegment<byte> data) : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            // Covers the id and the name length; the name and options sizes are checked after
            // their lengths are read.
            if (data.Count - index < 16 + 2)
                return false;

            // Id, 16 bytes
            var id = data.ToGuid(index);
            Id = id;
            index += 16;

            // NameLength, 2 bytes
            UInt16 nameLength = BitConverter.ToUInt16(data.Array, data.Offset + index);
            index += 2;

            // Requires the name bytes plus the 2-byte options length that follows. For example, a
            // nameLength of 5 needs 7 bytes left.
            if (data.Count - index < nameLength + 2)
                return false;

            // Name
            Name = System.Text.Encoding.UTF8.GetString(data.Array, data.Offset + index, nameLength);
            index += nameLength;

            // OptionsBsonLength, 2 bytes
            UInt16 optionsBsonLength = BitConverter.ToUInt16(data.Array, data.Offset + index);
            index += 2;

            if (data.Count - index < optionsBsonLength)
                return false;

            // OptionsBson
            if (optionsBsonLength > 0)
            {
                OptionsBson = new byte[optionsBsonLength];
                Buffer.BlockCopy(data.Array, data.Offset + index, OptionsBson, 0, optionsBsonLength);
                index += optionsBsonLength;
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

            // NameLength, 2 bytes
            if (Encoding.UTF8.GetByteCount(Name) > UInt16.MaxValue)
                throw new Exception("CommandName is too long.");

            var commandName = Encoding.UTF8.GetBytes(Name);
            stream.Write(BitConverter.GetBytes((UInt16)commandName.Length));

            // Name
            stream.Write(commandName);

            // OptionsBson
            if (OptionsBson != null)
            {
                stream.Write(BitConverter.GetBytes((UInt16)OptionsBson.Length));
                stream.Write(OptionsBson);
            }
            else
            {
                // Length 0 marks the options blob as absent; TryParse then copies nothing.
                stream.Write(BitConverter.GetBytes((UInt16)0));
            }

            return stream.ToArray();
        }

        public Guid Id { get; set; }
        public string? Name { get; set; }
        public byte[]? OptionsBson { get; set; }
    }
}
