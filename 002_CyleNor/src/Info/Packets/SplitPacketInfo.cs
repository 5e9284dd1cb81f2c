/*
 * Splits a serialized secure packet into signed parts, and parses and verifies such parts when
 * they arrive. CreateFrom picks a builder by packet version. Each builder cuts the packet's bytes
 * into chunks, writes a wrap header, a shared part-set Guid, the part index and the part count
 * before each chunk, and appends an HMAC-SHA256 over everything before it. TryCreateFrom parses
 * one received part from a private copy of the data, and VerifySignature recomputes that HMAC over
 * ToVerify and compares it with Signature.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;
using CyleNor;
using CyleNor.Extensions;

namespace CyleNor.Info.Packets;

public class SplitPacketInfo : WrapPacketInfo
{
    /// <summary>
    /// Bytes each part needs beyond the 21-byte wrap header and its payload: a 16-byte part-set
    /// Guid, two UInt16 counters and a 32-byte signature.
    /// </summary>
    private const int SplitPacketOverheadSize = 52;

    public Guid Id;
    public ushort PartIndex;
    public ushort PartCount;

    public ArraySegment<byte> Packet;
    public ArraySegment<byte> ToVerify;
    public ArraySegment<byte> Signature;

    private static ResourcePool<HMACSHA256> _hmacSha256Pool;
    private static RandomNumberGenerator _sRand;

    static SplitPacketInfo()
    {
        _sRand = RandomNumberGenerator.Create();

        // Pool of HMACSHA256 instances capped at 10; each use sets the key again before hashing.
        _hmacSha256Pool = new ResourcePool<HMACSHA256>(TimeSpan.FromMinutes(2), () => new HMACSHA256());

        _hmacSha256Pool.MaximumResourceCount = 10;
    }

    private SplitPacketInfo(ArraySegment<byte> data)
        : base(WrapPackets.Split, data)
    {
    }

    private SplitPacketInfo(byte[] data)
        : base(WrapPackets.Split, data)
    {
    }

    public static bool TryCreateFrom(ArraySegment<byte> data, int index, out SplitPacketInfo packet)
    {
        packet = null;

        // This check ensures the payload size computed below is not negative.
        if ((data.Count - index) < SplitPacketOverheadSize)
        {
            packet = null;
            return false;
        }

        // Make a copy to be safe.
        var newData = new ArraySegment<byte>(new ArraySegment<byte>(data.Array, data.Offset, data.Count).ToArray());

        var splitPacket = new SplitPacketInfo(newData);

        splitPacket.Id = newData.ToGuidAt(ref index);
        splitPacket.PartIndex = newData.ToUInt16At(ref index);
        splitPacket.PartCount = newData.ToUInt16At(ref index);

        int signatureSize = 32;
        // Everything between the part counters and the last 32 bytes is payload. A 200-byte
        // datagram with index 41 after the header and counters leaves 200 - 41 - 32 = 127 payload
        // bytes.
        int packetSize = newData.Count - index - signatureSize;
        splitPacket.Packet = new ArraySegment<byte>(newData.Array, index + newData.Offset, packetSize);
        index += packetSize;

        // The signed range runs from the very start of the datagram, wrap header included, up to
        // the end of the payload.
        splitPacket.ToVerify = new ArraySegment<byte>(newData.Array, newData.Offset, index);
        splitPacket.Signature = new ArraySegment<byte>(newData.Array, index + newData.Offset, signatureSize);
        index += signatureSize;

        packet = splitPacket;

        return true;
    }

    public bool VerifySignature(PacketKeyInfo packetKey)
    {
        byte[] hmacKey;

        // Versions before 11 use a fixed literal key. From 11 on, the key is the UTF-8 refresh
        // token followed by the access token, the same key Create11From signs with.
        if (Version < 11)
        {
            hmacKey = Encoding.UTF8.GetBytes("TEST");
        }
        else
        {
            hmacKey = Encoding.UTF8.GetBytes(packetKey.RefreshToken).Concat(Encoding.UTF8.GetBytes(packetKey.AccessToken)).ToArray();
        }

        byte[] hash = null;

        _hmacSha256Pool.UseResource(sha256 =>
        {
            sha256.Key = hmacKey;
            hash = sha256.ComputeHash(ToVerify.Array, ToVerify.Offset, ToVerify.Count);
        });

        // Both sides are 32-byte HMAC-SHA256 values, compared by length and content.
        return hash.FastEquals(Signature);
    }

    public static void CreateFrom(int maximumPacketSize, PacketKeyInfo packetKey, SecurePacketInfo packetInfo, out SplitPacketInfo[] splitPacketInfos)
    {
        switch (packetInfo.Version)
        {
            case 10:
                Create10From(maximumPacketSize, packetKey, packetInfo, out splitPacketInfos);
                break;

            case 11:
                Create11From(maximumPacketSize, packetKey, packetInfo, out splitPacketInfos);
                break;

            default:
                throw new NotSupportedException($"Version '{packetInfo.Version}' not supported for SplitPacketInfo.");
        }
    }

    private static void Create10From(int maximumPacketSize, PacketKeyInfo packetKey, SecurePacketInfo packetInfo,
        out SplitPacketInfo[] splitPacketInfos)
    {
        var allData = packetInfo.ToBytes();

        // The 73 header and signature bytes per part come off the budget, so the input must exceed
        // 73. For example, 1000 leaves 927 payload bytes, and 2000 bytes of packet data give 2
        // full parts plus one of 146, so 3 parts.
        maximumPacketSize -= 4 + 1 + 16 + 16 + 2 + 2 + 32;                 // Version + Packet Type + Installation Id + Wrapper Id + PartIndex + PartCount + Signature

        int partCount = allData.Length / maximumPacketSize + (allData.Length % maximumPacketSize != 0 ? 1 : 0);

        splitPacketInfos = new SplitPacketInfo[partCount];

        var id = Guid.NewGuid();

        for (ushort ip = 0; ip < partCount; ip++)
        {
            var ms = new MemoryStream();
            // Version 10 parts carry a literal 10 here, while Create11From writes the header
            // through WriteTo with LatestVersion.
            ms.Write(BitConverter.GetBytes((uint)10));   // Version
            ms.WriteByte((byte)WrapPackets.Split);   // Packet Type
            ms.WriteGuid(packetInfo.InstallationId);
            ms.Write(id.ToByteArray());
            ms.Write(BitConverter.GetBytes(ip));
            ms.Write(BitConverter.GetBytes((ushort)partCount));

            int dataOffset = ip * maximumPacketSize;
            int dataCount = Math.Min(maximumPacketSize, allData.Length - dataOffset);
            ms.Write(allData, dataOffset, dataCount);

            var hmacKey = Encoding.UTF8.GetBytes("TEST");

            // Copied to locals because an out parameter cannot be used inside a lambda and the
            // loop variable changes every iteration.
            var spis = splitPacketInfos;
            var iNow = ip;

            _hmacSha256Pool.UseResource(sha256 =>
            {
                sha256.Key = hmacKey;

                // Signs every byte written so far (header, Guid, counters and chunk), then appends
                // the 32-byte result as the trailing signature.
                var signature = sha256.ComputeHash(ms.ToArray(), 0, (int)ms.Length);
                ms.Write(signature);

                // The part's bytes are the full signed datagram, while Packet points into the
                // unsplit data rather than into those bytes.
                spis[iNow] = new SplitPacketInfo(ms.ToArray())
                {
                    Id = id,
                    InstallationId = packetInfo.InstallationId,
                    PartIndex = iNow,
                    PartCount = (ushort)partCount,
                    Packet = new ArraySegment<byte>(allData, dataOffset, dataCount),
                    Signature = new ArraySegment<byte>(signature, 0, signature.Length)
                };
            });
        }
    }

    private static void Create11From(int maximumPacketSize, PacketKeyInfo packetKey, SecurePacketInfo packetInfo,
        out SplitPacketInfo[] splitPacketInfos)
    {
        var allData = packetInfo.ToBytes();

        maximumPacketSize -= 4 + 1 + 16 + 16 + 2 + 2 + 32;                 // Version + Packet Type + Installation Id + Wrapper Id + PartIndex + PartCount + Signature

        int partCount = allData.Length / maximumPacketSize + (allData.Length % maximumPacketSize != 0 ? 1 : 0);

        splitPacketInfos = new SplitPacketInfo[partCount];

        var id = Guid.NewGuid();

        for (ushort ip = 0; ip < partCount; ip++)
        {
            var ms = new MemoryStream();
            WriteTo(WrapPackets.Split, packetInfo.InstallationId, ms);
            ms.Write(id.ToByteArray());
            ms.Write(BitConverter.GetBytes(ip));
            ms.Write(BitConverter.GetBytes((ushort)partCount));

            int dataOffset = ip * maximumPacketSize;
            int dataCount = Math.Min(maximumPacketSize, allData.Length - dataOffset);
            ms.Write(allData, dataOffset, dataCount);

            var hmacKey = Encoding.UTF8.GetBytes(packetKey.RefreshToken).Concat(Encoding.UTF8.GetBytes(packetKey.AccessToken)).ToArray();

            var spis = splitPacketInfos;
            var iNow = ip;

            _hmacSha256Pool.UseResource(sha256 =>
            {
                sha256.Key = hmacKey;

                var signature = sha256.ComputeHash(ms.ToArray(), 0, (int)ms.Length);
                ms.Write(signature);

                spis[iNow] = new SplitPacketInfo(ms.ToArray())
                {
                    Id = id,
                    InstallationId = packetInfo.InstallationId,
                    PartIndex = iNow,
                    PartCount = (ushort)partCount,
                    Packet = new ArraySegment<byte>(allData, dataOffset, dataCount),
                    Signature = new ArraySegment<byte>(signature, 0, signature.Length)
                };
            });
        }
    }
}
