/*
 * Outer envelope for datagrams: a UInt32 version, a one-byte wrap type and a 16-byte installation
 * Guid, 21 bytes in all, followed by a Secure or Split body. TryCreateFrom reads that header,
 * hands the bytes to the matching subclass factory, then stamps the header values onto the result.
 * WriteTo emits the same header for outgoing packets, and ToBytes returns a copy of the raw bytes
 * the instance was built from.
 */
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using Newtonsoft.Json.Linq;
using CyleNor.Extensions;

namespace CyleNor.Info.Packets;

public class WrapPacketInfo
{
    public enum WrapPackets : byte
    {
        Secure = 0,
        Split = 1
    }

    protected const int WrapPacketOverheadSize = 21;
    internal const uint LatestVersion = 11;
    internal const ulong OldestVersion = 8;

    public uint Version;
    public WrapPackets PacketType;
    public Guid InstallationId;

    protected ArraySegment<byte> _data;

    protected WrapPacketInfo(WrapPackets wrapPacket, ArraySegment<byte> data)
    {
        Version = LatestVersion;
        PacketType = wrapPacket;
        _data = data;
    }

    protected WrapPacketInfo(WrapPackets wrapPacket, byte[] data)
    {
        Version = LatestVersion;
        PacketType = wrapPacket;
        _data = new ArraySegment<byte>(data);
    }

    public static bool TryCreateFrom(IPEndPoint iPEndPoint, ArraySegment<byte> data, out WrapPacketInfo packet)
    {
        packet = null;

        if (data.Count < WrapPacketOverheadSize)
        {
            return false;
        }

        int index = 0;

        var version = data.ToUInt32At(ref index);

        // Versions below 10 use an older layout, so the whole datagram goes to the secure parser
        // without reading further header fields here.
        if (version < 10)
        {
            bool result = SecurePacketInfo.TryCreate8to9From(data, out var secure8v);
            packet = secure8v;
            return result;
        }

        // Only versions 10 and LatestVersion 11 continue; anything else is rejected.
        if (version != LatestVersion && version != 10)
        {
            return false;
        }

        var wrapPacketType = (WrapPackets)data.ToByteAt(ref index);
        var installationId = data.ToGuidAt(ref index);

        switch (wrapPacketType)
        {
            case WrapPackets.Secure:
                if (!SecurePacketInfo.TryCreateFrom(version, data, index, out var secure))
                {
                    return false;
                }
                packet = secure;
                break;

            case WrapPackets.Split:
                if (!SplitPacketInfo.TryCreateFrom(data, index, out var split))
                {
                    return false;
                }
                packet = split;
                break;

            default:
                return false;
        }

        // Overwrites the LatestVersion the constructors set, so a parsed packet reports the
        // version it arrived with.
        packet.Version = version;
        packet.PacketType = wrapPacketType;
        packet.InstallationId = installationId;

        return true;
    }

    protected static void WriteTo(WrapPackets wrapPacket, Guid installationId, Stream s)
    {
        s.Write(BitConverter.GetBytes(LatestVersion));

        s.WriteByte((byte)wrapPacket);
        s.WriteGuid(installationId);
    }

    public byte[] ToBytes()
    {
        return _data.ToArray();
    }
}
