/*
 * Checks the framing of the TCP signalling packets: length-prefixed datagrams, the hello frame and
 * PROXY protocol v2 headers. Each test builds raw bytes by hand, runs the type's static TryParse
 * over a sequence of them, and reads the three outcomes. Success means a whole packet was read,
 * InsufficientData means the bytes so far are a valid but unfinished prefix, and Invalid means
 * they can never become a packet. The two helpers build a v2 header with chosen TLVs and compute
 * the checksum one of those TLVs can carry.
 */
using System.Buffers;
using System.Buffers.Binary;
using System.Net;
using System.Text;
using CyleNor.Signal.Tcp.Plumbing.Packets;
using CyleNor.Signal.Tcp.Plumbing.Packets.Plumbing;

namespace TeldeToCloud.Tests.CyleNorTests;

public class TcpPacketTests
{
    [Fact]
    public void Datagram_frame_round_trips_and_waits_for_the_rest()
    {
        // The frame is a 4-byte big-endian length followed by the payload, so five payload bytes
        // give 9 bytes in all.
        var frame = TcpUdpDataPacketInfo.CreateFrame([1, 2, 3, 4, 5]);

        Assert.Equal([0, 0, 0, 5], frame[..4]);
        Assert.Equal(ParseResult.Success, TcpUdpDataPacketInfo.TryParse(new(frame), out var packet));
        Assert.Equal([1, 2, 3, 4, 5], packet!.Value.Data);
        // frame[..7] holds the whole length prefix but only 3 of the 5 payload bytes, so the
        // parser asks for more instead of failing.
        Assert.Equal(ParseResult.InsufficientData, TcpUdpDataPacketInfo.TryParse(new(frame[..7]), out _));
        // Both prefixes claim lengths far larger than the parser accepts. The second is
        // 0x00200000, about 2 MiB, so it is rejected from the header alone rather than waited on.
        Assert.Equal(ParseResult.Invalid, TcpUdpDataPacketInfo.TryParse(new(new byte[] { 0xFF, 0, 0, 0 }), out _));
        Assert.Equal(ParseResult.Invalid, TcpUdpDataPacketInfo.TryParse(new(new byte[] { 0, 0x20, 0, 0 }), out _));
    }

    [Fact]
    public void Hello_frame_is_recognised()
    {
        var frame = TcpHelloPacketInfo.CreateFrame().ToArray();

        Assert.Equal(ParseResult.Success, TcpHelloPacketInfo.TryParse(new(frame), out var hello));
        Assert.Equal(1, hello!.Value.Version);
        // Flipping one bit of the first byte spoils the fixed hello frame, so the parser reports
        // Invalid and not InsufficientData.
        frame[0] ^= 1;
        Assert.Equal(ParseResult.Invalid, TcpHelloPacketInfo.TryParse(new(frame), out _));
    }

    /// <summary>A PROXY v2 header for 10.0.0.1:5000 -> 10.0.0.2:443 over TCP, with the given TLVs.</summary>
    static byte[] ProxyHeader(byte command, params (byte Type, byte[] Value)[] tlvs)
    {
        // Each TLV is written as a type byte, a big-endian 2-byte length and the value, and the
        // TLVs are joined in argument order.
        var tlvBlock = tlvs.SelectMany(t => new[] { t.Type, (byte)(t.Value.Length >> 8), (byte)t.Value.Length }.Concat(t.Value)).ToArray();
        // After the 12-byte signature comes the version/command byte, with the high nibble 2 for
        // version 2 and the low nibble as the command. The next byte, 0x11, selects TCP over IPv4,
        // and it is followed by two length bytes that are filled in below.
        var header = new List<byte>(TcpProxyV2HeaderPacketInfo.SignatureBytes) { (byte)(0x20 | command), 0x11, 0, 0 };
        // Both IPv4 addresses come first, then the big-endian ports: 0x1388 = 5000 and 0x01BB =
        // 443.
        header.AddRange([10, 0, 0, 1, 10, 0, 0, 2, 0x13, 0x88, 0x01, 0xBB]);
        header.AddRange(tlvBlock);
        var bytes = header.ToArray();
        // The length at offset 14 counts everything after the 16-byte fixed part: 12 address bytes
        // plus the TLV block.
        BinaryPrimitives.WriteUInt16BigEndian(bytes.AsSpan(14), (ushort)(12 + tlvBlock.Length));
        return bytes;
    }

    /// <summary>
    /// A bit-by-bit reflected CRC that starts from all ones and inverts the result, as the name
    /// says for CRC-32C.
    /// </summary>
    static uint Crc32C(byte[] data)
    {
        uint crc = 0xFFFFFFFF;
        foreach (var b in data)
        {
            crc ^= b;
            for (int i = 0; i < 8; i++)
                crc = (crc & 1) != 0 ? (crc >> 1) ^ 0x82F63B78 : crc >> 1;
        }
        return ~crc;
    }

    [Fact]
    public void Proxy_header_gives_the_original_addresses_and_tlvs()
    {
        // TLV 0x03 is the PROXY v2 checksum TLV, so its 4 zero bytes are left in place while the
        // CRC is computed over the whole header and then written over them.
        var header = ProxyHeader(1, (0x02, Encoding.ASCII.GetBytes("signal.example")), (0x03, new byte[4]));
        BinaryPrimitives.WriteUInt32BigEndian(header.AsSpan(header.Length - 4), Crc32C(header));
        // The two trailing bytes stand for the payload that follows. Success shows that the parser
        // stops at the declared length and does not consume them.
        var withPayload = header.Concat(new byte[] { 9, 9 }).ToArray();

        Assert.Equal(ParseResult.Success, TcpProxyV2HeaderPacketInfo.TryParse(new(withPayload), out var parsed));

        var proxy = parsed!.Value;
        Assert.Equal(IPAddress.Parse("10.0.0.1"), proxy.SourceAddress);
        Assert.Equal(IPAddress.Parse("10.0.0.2"), proxy.DestinationAddress);
        Assert.Equal((ushort)5000, proxy.SourcePort);
        Assert.Equal((ushort)443, proxy.DestinationPort);
        // Length is the declared value from offset 14, which is the header size minus the 16 fixed
        // bytes.
        Assert.Equal(header.Length - 16, proxy.Length);
        Assert.Equal("signal.example", proxy.Tlvs[0].AsciiValue);
    }

    [Fact]
    public void Proxy_header_faults_are_told_apart()
    {
        // The checksum TLV holds 1,2,3,4 instead of the real CRC, so a complete header is still
        // Invalid.
        var header = ProxyHeader(1, (0x03, new byte[] { 1, 2, 3, 4 }));

        Assert.Equal(ParseResult.Invalid, TcpProxyV2HeaderPacketInfo.TryParse(new(header), out _));
        // Twenty bytes are the 16 fixed ones plus part of the addresses. That is a valid prefix,
        // so the parser waits for more.
        Assert.Equal(ParseResult.InsufficientData, TcpProxyV2HeaderPacketInfo.TryParse(new(header[..20]), out _));
        var badVersion = ProxyHeader(1);
        // Byte 12 is the version/command byte, and 0x11 puts version 1 in the high nibble.
        badVersion[12] = 0x11;
        Assert.Equal(ParseResult.Invalid, TcpProxyV2HeaderPacketInfo.TryParse(new(badVersion), out _));
    }

    [Fact]
    public void Local_proxy_header_keeps_no_addresses()
    {
        // Command 0 is LOCAL. The addresses in the header are still present, but the parser leaves
        // them out.
        Assert.Equal(ParseResult.Success, TcpProxyV2HeaderPacketInfo.TryParse(new(ProxyHeader(0)), out var parsed));

        Assert.Equal(TcpProxyV2HeaderPacketInfo.TcpProxyV2Command.Local, parsed!.Value.Command);
        Assert.Null(parsed.Value.SourceAddress);
        Assert.Null(parsed.Value.SourcePort);
    }
}
