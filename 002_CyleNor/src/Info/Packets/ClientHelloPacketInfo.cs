/*
 * Client hello packet that adds an optional send timestamp and an optional flags byte to the base
 * packet. When either is missing, parsing still succeeds and leaves that field null, so a reader
 * can tell a missing value from a present zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace CyleNor.Info.Packets
{
    public class ClientHelloPacketInfo : PacketInfo
    {
        [Flags]
        public enum HelloFlagValues : byte
        {
            None = 0,
            Connected = 1 << 0,
        }
        public DateTime? SentTimeUtc { get; set; }

        public HelloFlagValues? HelloFlags;

        public ClientHelloPacketInfo()
        {
            PacketType = PacketTypes.ClientHello;
        }

        public ClientHelloPacketInfo(ArraySegment<Byte> data)
            : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<Byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            // --- Flags ---

            if (data.Count - index < 8)
                return true;
            // ToBinary and FromBinary round-trip the DateTime together with its Kind in 8 bytes.
            this.SentTimeUtc = DateTime.FromBinary(BitConverter.ToInt64(data.Array!, data.Offset + index));
            index += 8;

            if (data.Count - index < 1)
                return true;
            this.HelloFlags = (HelloFlagValues)data.Array![data.Offset + index];
            index += 1;

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            System.IO.MemoryStream stream = new System.IO.MemoryStream();
            stream.Write(base.ToBytes(keyInfo));

            // A null time is stamped with the current UTC time when serialized, and null flags are
            // written as None, so the output always holds both fields.
            stream.Write(BitConverter.GetBytes((this.SentTimeUtc ?? DateTime.UtcNow).ToBinary()));
            stream.WriteByte((byte)this.HelloFlags.GetValueOrDefault());

            return stream.ToArray();
        }
    }
}
