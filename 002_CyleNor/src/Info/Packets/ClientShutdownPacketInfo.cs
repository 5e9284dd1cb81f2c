/*
 * Marker packet with no fields of its own; the base class parses and serializes it, and this class
 * only sets its type.
 */
using System;

namespace CyleNor.Info.Packets
{
    public class ClientShutdownPacketInfo : PacketInfo
    {
        public ClientShutdownPacketInfo()
        {
            PacketType = PacketTypes.ClientShutdown;
        }

        public ClientShutdownPacketInfo(ArraySegment<Byte> data)
            : base(data)
        {
        }
    }
}
