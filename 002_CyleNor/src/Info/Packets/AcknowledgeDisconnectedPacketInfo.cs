using System;
using System.Linq;
using System.Text;

namespace CyleNor.Info.Packets
{
    /// <summary>
    /// This is sent back by the server when it receives a <see cref="ClientShutdownPacketInfo"/> packet.
    /// </summary>
    public class AcknowledgeDisconnectedPacketInfo : AcknowledgePacketInfo
    {
        /// <summary>
        /// This is the port that the client should connect to to reconnect. Generally speaking,
        /// servers using reverse lookups should send this as 0, where as servers using port forwarding
        /// should notify their port.
        /// </summary>
        public int ConnectEndpointPortHint;
        /// <summary>
        /// Null and empty are both sent as length 0 and parse back as null, so an empty string does
        /// not survive a round trip.
        /// </summary>
        public string? ConnectEndpointHostHint;

        public AcknowledgeDisconnectedPacketInfo()
        {
            PacketType = PacketTypes.AcknowledgeDisconnected;
        }

        public AcknowledgeDisconnectedPacketInfo(ArraySegment<Byte> data)
            : base(data)
        {
        }

        /// <summary>
        /// Layout after the acknowledge fields: int32 port, int32 byte length, then that many UTF-8
        /// bytes. Unlike the base fields, these are required: a short packet fails to parse.
        /// </summary>
        protected override bool TryParse(ArraySegment<Byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            if (data.Count - index < 4)
                return false;
            this.ConnectEndpointPortHint = BitConverter.ToInt32(data.Array!, data.Offset + index);
            index += 4;

            if (data.Count - index < 4)
                return false;
            int len = BitConverter.ToInt32(data.Array!, data.Offset + index);
            index += 4;
            // A negative length is rejected rather than treated as empty.
            if (len < 0)
                return false;
            if (len > 0)
            {
                if (data.Count - index < len)
                    return false;
                this.ConnectEndpointHostHint = Encoding.UTF8.GetString(data.Array!, data.Offset + index, len);
                index += len;
            }

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            System.IO.MemoryStream stream = new System.IO.MemoryStream();
            stream.Write(base.ToBytes(keyInfo));

            stream.Write(BitConverter.GetBytes(this.ConnectEndpointPortHint));
            if (!String.IsNullOrEmpty(this.ConnectEndpointHostHint))
            {
                // The prefix counts UTF-8 bytes, not characters, because the parser reads it as a
                // byte count. For example, "é" is 1 char but 2 bytes.
                stream.Write(BitConverter.GetBytes(Encoding.UTF8.GetByteCount(this.ConnectEndpointHostHint)));
                stream.Write(Encoding.UTF8.GetBytes(this.ConnectEndpointHostHint));
            }
            else
            {
                stream.Write(BitConverter.GetBytes(0));
            }

            return stream.ToArray();
        }
    }
}
