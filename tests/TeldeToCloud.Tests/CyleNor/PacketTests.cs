/*
 * Tests the packet layer: securing a command in each protocol version and reading it back;
 * refusing tampered, mis-keyed, expired or truncated input; reading from a slice of a larger
 * buffer; splitting an oversized packet into signed parts; and batching metrics. Wrap secures a
 * packet with a key and serializes it. Unwrap parses a datagram from a fixed peer, keeps it only
 * if it is a SecurePacketInfo, and returns the inner packet, or null at any failure.
 */
using System.Net;
using CyleNor.Info;
using CyleNor.Info.Packets;

namespace TeldeToCloud.Tests.CyleNorTests;

public class PacketTests
{
    static readonly IPEndPoint Peer = new(IPAddress.Loopback, 34160);

    /// <summary>
    /// Each call makes a new installation, user and set of tokens: a 48-byte refresh token in
    /// Base64 and an access token valid for one hour. The protocol version stays null unless one is
    /// given.
    /// </summary>
    static PacketKeyInfo Key(ulong? protocolVersion = null) => new()
    {
        InstallationId = Guid.NewGuid(),
        RefreshToken = Convert.ToBase64String(Enumerable.Range(1, 48).Select(i => (byte)i).ToArray()),
        AccessToken = "access-token",
        UserId = Guid.NewGuid(),
        AccessTokenExpiresAtUtc = DateTime.UtcNow.AddHours(1),
        ProtocolVersion = protocolVersion,
    };

    static CommandPacketInfo Command() => new() { Id = Guid.NewGuid(), Name = "scan", OptionsBson = [1, 2, 3] };

    static byte[] Wrap(PacketKeyInfo key, PacketInfo packet)
    {
        // Fails the test if the packet cannot be secured.
        Assert.True(SecurePacketInfo.TryCreateFrom(key, packet, out var secure));
        return secure!.ToBytes();
    }

    static PacketInfo? Unwrap(PacketKeyInfo key, byte[] datagram)
    {
        // A parse failure, or a wrap of another kind such as a split part, gives null.
        if (!WrapPacketInfo.TryCreateFrom(Peer, datagram, out var wrap) || wrap is not SecurePacketInfo secure)
            return null;
        return secure.TryGetPacket(Peer, key, out var packet) ? packet : null;
    }

    [Theory]
    [InlineData(8ul)]
    [InlineData(9ul)]
    [InlineData(10ul)]
    [InlineData(11ul)]
    public void Command_survives_encrypt_sign_and_decrypt_in_every_protocol_version(ulong version)
    {
        var key = Key(version);
        var sent = Command();

        // Every listed version must round-trip the command's id, name, options and packet id, with
        // the acknowledge request set.
        var received = Assert.IsType<CommandPacketInfo>(Unwrap(key, Wrap(key, sent)));

        Assert.Equal(sent.Id, received.Id);
        Assert.Equal("scan", received.Name);
        Assert.Equal(sent.OptionsBson, received.OptionsBson);
        Assert.Equal(sent.PacketId, received.PacketId);
        Assert.True(received.Flags.HasFlag(PacketInfo.PacketFlags.RequestAcknowledge));
    }

    [Fact]
    public void Tampered_datagram_is_rejected()
    {
        var key = Key();
        var datagram = Wrap(key, Command());
        // Flipping one bit in the middle must break verification, so Unwrap returns null.
        datagram[datagram.Length / 2] ^= 0x40;

        Assert.Null(Unwrap(key, datagram));
    }

    [Fact]
    public void Datagram_is_rejected_with_other_tokens_or_an_expired_access_token()
    {
        var key = Key();
        var datagram = Wrap(key, Command());

        var otherToken = Key();
        // Same installation but a different access token: the datagram does not verify.
        otherToken.InstallationId = key.InstallationId;
        otherToken.AccessToken = "another-access-token";
        Assert.Null(Unwrap(otherToken, datagram));

        // The original key is refused too once its access token has expired.
        key.AccessTokenExpiresAtUtc = DateTime.UtcNow.AddMinutes(-1);
        Assert.Null(Unwrap(key, datagram));
    }

    [Fact]
    public void Short_packet_is_refused_without_throwing()
    {
        var bytes = new PingPacketInfo().ToBytes(Key());

        Assert.True(PacketInfo.TryCreateFrom(11, bytes, out var ping));
        Assert.IsType<PingPacketInfo>(ping);
        // A ping serialized with a key parses at protocol version 11, but its first 30 bytes alone
        // are refused with false rather than an exception.
        Assert.False(PacketInfo.TryCreateFrom(11, new ArraySegment<byte>(bytes, 0, 30), out _));
    }

    [Fact]
    public void Metrics_packet_cut_before_its_timestamp_ends_is_refused_without_throwing()
    {
        var metrics = MetricsPacketInfo.CreateMetrics(Guid.NewGuid(), DateTime.UtcNow, [new MetricsPacketInfo.Metric(false, 1, true, null)]);
        var bytes = metrics.Single().ToBytes(Key());

        // The 45-byte header leaves 24 bytes, two short of revision, object id and timestamp.
        Assert.False(PacketInfo.TryCreateFrom(11, bytes[..69], out _));
    }

    [Fact]
    public void Datagram_read_from_inside_a_larger_buffer_gives_back_only_its_own_bytes()
    {
        var key = Key();
        var datagram = Wrap(key, Command());
        var buffer = new byte[datagram.Length + 10];
        // The datagram sits at offset 5 of a buffer 10 bytes longer than it.
        datagram.CopyTo(buffer, 5);

        Assert.True(WrapPacketInfo.TryCreateFrom(Peer, new ArraySegment<byte>(buffer, 5, datagram.Length), out var wrap));
        // Serializing the parsed wrap must give back exactly the datagram, not the bytes around
        // it.
        Assert.Equal(datagram, wrap.ToBytes());
    }

    [Fact]
    public void Oversized_packet_is_split_into_signed_parts_that_rebuild_it()
    {
        var key = Key();
        var sent = Command();
        // 3000 bytes of options are enough that TrySplit returns more than one part.
        sent.OptionsBson = Enumerable.Range(0, 3000).Select(i => (byte)i).ToArray();
        Assert.True(SecurePacketInfo.TryCreateFrom(key, sent, out var secure));

        Assert.True(secure!.TrySplit(key, out var parts));

        Assert.True(parts!.Length > 1);
        var received = parts.Select(p => Assert.IsType<SplitPacketInfo>(
            WrapPacketInfo.TryCreateFrom(Peer, p.ToBytes(), out var w) ? w : null)).ToArray();
        // Each part carries its own signature, which must verify with the key.
        Assert.All(received, p => Assert.True(p.VerifySignature(key)));
        // Ordering the parts by PartIndex and joining their payloads rebuilds the secured
        // datagram, which Unwrap then reads.
        var whole = received.OrderBy(p => p.PartIndex).SelectMany(p => p.Packet).ToArray();
        Assert.Equal(sent.OptionsBson, Assert.IsType<CommandPacketInfo>(Unwrap(key, whole)).OptionsBson);
    }

    [Fact]
    public void Split_part_read_back_serializes_to_the_bytes_it_was_read_from()
    {
        var key = Key();
        var sent = Command();
        sent.OptionsBson = new byte[1000];
        Assert.True(SecurePacketInfo.TryCreateFrom(key, sent, out var secure));
        Assert.True(secure!.TrySplit(key, out var parts));
        var part = parts![0].ToBytes();
        // 1000 bytes of options force a split, and the first part is 508 bytes long.
        Assert.Equal(508, part.Length);

        Assert.True(WrapPacketInfo.TryCreateFrom(Peer, part, out var received));
        // Reading that part and writing it out again must reproduce the same bytes.
        Assert.Equal(part, Assert.IsType<SplitPacketInfo>(received).ToBytes());
    }

    [Fact]
    public void Metrics_are_batched_under_the_packet_limit_and_parse_back()
    {
        var metrics = Enumerable.Range(0, 30)
            .Select(i => new MetricsPacketInfo.Metric(false, i, (double)i, new byte[100])).ToList();

        var packets = MetricsPacketInfo.CreateMetrics(Guid.NewGuid(), DateTime.UtcNow, metrics).ToList();

        // Each metric takes 6 + 8 + 4 + 100 = 118 bytes, so ten fit under the 1200-byte limit.
        Assert.Equal([10, 10, 10], packets.Select(p => p.Metrics.Count()));
        Assert.Equal(Enumerable.Range(0, 30), packets.SelectMany(p => p.Metrics).Select(m => m.Category));
        // Only the first batch is parsed back; its last metric keeps its double value and its 100
        // bytes of data.
        Assert.True(PacketInfo.TryCreateFrom(11, packets[0].ToBytes(Key()), out var parsed));
        var metric = Assert.IsType<MetricsPacketInfo>(parsed).Metrics.Last();
        Assert.Equal(packets[0].Metrics.Last().ValueDouble, metric.ValueDouble);
        Assert.Equal(100, metric.DataBson!.Length);
    }
}
