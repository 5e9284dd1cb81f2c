/*
 * Reply packet of type MtuFragmentedPong that requests acknowledgement and carries a Size and a
 * ProbeIndex. They are written after the base header as a 32-bit and then a 64-bit integer, and
 * TryParse reads them back in that order.
 */
using CyleNor.Extensions;

namespace CyleNor.Info.Packets
{
    public class MtuFragmentedPongPacketInfo : PacketInfo
    {
        Int32 _size = 0;

        public Int32 Size
        {
            get
            {
                return _size;
            }
            // Setting Size, including while parsing, also stores it as SendExpandSize and adds
            // ExpandToSize to SendFlags, so the sent value and the send expansion stay equal.
            set
            {
                _size = value;
                SendExpandSize = value;
                SendFlags |= PacketSendFlags.ExpandToSize;
            }
        }
        public Int64 ProbeIndex = 0;

        public MtuFragmentedPongPacketInfo()
        {
            PacketType = PacketTypes.MtuFragmentedPong;
            Flags = PacketFlags.RequestAcknowledge;
        }

        public MtuFragmentedPongPacketInfo(ArraySegment<byte> data)
        : base(data)
        {
        }

        protected override bool TryParse(ArraySegment<byte> data, ref int index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            Size = data.ToInt32At(ref index);
            ProbeIndex = data.ToInt64At(ref index);

            return true;
        }

        public override byte[] ToBytes(PacketKeyInfo packetKey)
        {
            MemoryStream stream = new MemoryStream();

            stream.Write(base.ToBytes(packetKey));

            stream.Write(BitConverter.GetBytes(Size));
            stream.Write(BitConverter.GetBytes(ProbeIndex));

            return stream.ToArray();
        }
    }
}
