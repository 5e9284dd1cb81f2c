/*
 * Tests the signal client against a local SignalServer on loopback, both through the static Client
 * with its shared Settings and through a bare UdpV1SignalClient. The constructor points
 * Client.Settings at the server with matching tokens, and Dispose shuts the server down after each
 * test. Client tests start, wait for the Connected callback, send packets and stop. Engine tests
 * drive retransmission, acknowledgement and duplicate handling, either by telling the server to
 * ignore packets or by having it send packets and raw datagrams.
 */
using System.Collections.Concurrent;
using System.Net;
using CyleNor;
using CyleNor.Info;
using CyleNor.Info.Packets;
using CyleNor.SignalClient;
using CyleNor.SignalClient.Settings;
using CyleNor.SignalClient.Udp;
using SignalServerStandIn;

namespace TeldeToCloud.Tests.CyleNorTests;

/// <summary>
/// The signal client against the stand-in signal server on 127.0.0.1 (Client.Settings is shared, so these run in
/// one class, one after another).
/// </summary>
public class SignalClientTests : IDisposable
{
    const string AccessToken = "access-token";
    static readonly string RefreshToken = Convert.ToBase64String(Enumerable.Range(1, 48).Select(i => (byte)i).ToArray());
    /// <summary>
    /// Upper bound for every wait on a connection, a callback or server-side receipt.
    /// </summary>
    static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

    /// <summary>
    /// The server is given the same tokens that the constructor puts into Client.Settings, so the
    /// two sides share keys.
    /// </summary>
    readonly SignalServer _server = new(AccessToken, RefreshToken);

    public SignalClientTests()
    {
        Client.Settings.AccessToken = AccessToken;
        Client.Settings.RefreshToken = RefreshToken;
        Client.Settings.InstallationId = Guid.NewGuid();
        // xUnit creates a new instance, and with it a new server, for each test; the client is
        // pointed at that server's port.
        Client.Settings.SignalServerHosts = [new DnsEndPoint("127.0.0.1", _server.Port)];
    }

    public void Dispose() => _server.Dispose();

    UdpV1SignalClient Engine(int maxSendAttempts = 8)
    {
        // A 100 ms retransmit interval keeps the resend tests short. maxSendAttempts is how many
        // copies of a reliable packet are sent before it is reported undeliverable.
        var udp = new UdpV1SignalClient { RetransmitInterval = TimeSpan.FromMilliseconds(100), MaxSendAttempts = maxSendAttempts };
        udp.Connect(new IPEndPoint(IPAddress.Loopback, _server.Port));
        return udp;
    }

    [Fact]
    public void Start_connects_over_udp_probes_the_packet_size_and_stop_tells_the_server()
    {
        using var connected = new ManualResetEventSlim();
        PersistentInfo? saved = null;
        // Connected fires once the client reaches the server. The saved persistent settings are
        // captured for the TCP-fallback check.
        Client.Start(new Callbacks
        {
            SignalServer_Connected = connected.Set,
            SignalServer_SavePersistentSettings = p => saved = p,
        });
        var controller = Client.Controller!;
        try
        {
            Assert.True(connected.Wait(Wait));
            Assert.True(controller.IsConnected);
            Assert.Equal(Controller.ConnectionTransport.Udp, controller.ActiveTransport);
            Assert.Equal(_server.Port, controller.ServerIpEndPoint!.Port);
            Assert.NotNull(controller.HelloRoundTripMs);
            Assert.True(SpinWait.SpinUntil(() => saved != null, Wait));
            Assert.False(saved!.PreferQuickTcpFallback);
            // With probing on, the MTU settles at 1472 with auto-fragmenting, and the server is
            // told this through a SetMtu packet.
            Assert.True(SpinWait.SpinUntil(() => controller.Mtu == new Controller.MtuInfo(1472, true), Wait));
            Assert.True(controller.TrySendPacket(new SetAppStatePacketInfo { Key = "k", Category = "c" }));
        }
        finally
        {
            // Stop runs even when an assertion fails, so the static Client is not left started for
            // the next test.
            Client.Stop(true, true);
        }

        // After Stop the server must have received the MTU setting, the app state sent above and a
        // shutdown notice.
        Assert.False(Client.IsStarted);
        Assert.False(controller.IsConnected);
        Assert.Contains(_server.Received, p => p is SetMtuPacketInfo { Size: 1472, CanAutoFragment: true });
        Assert.Contains(_server.Received, p => p is SetAppStatePacketInfo { Key: "k" });
        Assert.Contains(_server.Received, p => p is ClientShutdownPacketInfo);
    }

    [Fact]
    public void Packet_split_at_the_safe_size_reaches_the_server_whole_and_is_acknowledged()
    {
        using var connected = new ManualResetEventSlim();
        // With probing off, the client keeps a 508-byte MTU without auto-fragmenting, so the
        // 1024-byte app state has to go out in split parts.
        Client.Settings.NoProbeMtu = true;
        Client.Start(new Callbacks { SignalServer_Connected = connected.Set });
        var controller = Client.Controller!;
        try
        {
            Assert.True(connected.Wait(Wait));
            Assert.Equal(new Controller.MtuInfo(508, false), controller.Mtu);
            var packet = new SetAppStatePacketInfo { Key = "k", Category = "c", AppStateBson = new byte[1024] };
            Assert.True(controller.TrySendPacket(packet));

            // The server reassembles the parts and records one packet carrying all 1024 bytes.
            Assert.True(SpinWait.SpinUntil(() => _server.Received.Any(p => p is SetAppStatePacketInfo { AppStateBson.Length: 1024 }), Wait));
            // Acknowledged: nothing is sent again once the retransmit interval (one second) has passed.
            Thread.Sleep(1500);
            Assert.Single(_server.Received, p => p.PacketId == packet.PacketId);
            Assert.Equal(0d, controller.SendRetransmissionFactor);
        }
        finally
        {
            Client.Stop(true, true);
            // Reset in finally because Settings is shared with the other tests.
            Client.Settings.NoProbeMtu = false;
        }
    }

    [Fact]
    public void Unacknowledged_reliable_packet_is_resent_unchanged_then_reported_undeliverable()
    {
        using var udp = Engine(maxSendAttempts: 3);
        PacketInfo? undeliverable = null;
        udp.Send_ReliableUndeliverable += (_, e) => undeliverable = e.Packet;
        // The server ignores every packet, so all three permitted sends go unanswered.
        _server.IgnoreNext = int.MaxValue;

        var packet = new SeenOnWebPacketInfo();
        Assert.True(udp.TrySendPacket(packet));

        Assert.True(SpinWait.SpinUntil(() => undeliverable != null, Wait));
        // The event hands back the same packet object, every copy carries the same packet index,
        // and the undeliverable count is one.
        Assert.Same(packet, undeliverable);
        var copies = _server.Received.Where(p => p.PacketId == packet.PacketId).ToList();
        Assert.Equal(3, copies.Count);
        Assert.All(copies, p => Assert.Equal(packet.PacketIndex, p.PacketIndex));
        Assert.Equal(1UL, udp.ReliableUndeliverableCount);
    }

    [Fact]
    public void Acknowledgement_of_a_resent_packet_stops_the_resending()
    {
        using var udp = Engine();
        var undeliverable = false;
        udp.Send_ReliableUndeliverable += (_, _) => undeliverable = true;
        // Only the first send is ignored. The resend is acknowledged, so the server sees two
        // copies and no undeliverable event fires.
        _server.IgnoreNext = 1;

        var packet = new SeenOnWebPacketInfo();
        Assert.True(udp.TrySendPacket(packet));

        // Waits for a retransmission, then leaves time for any further resends.
        Assert.True(SpinWait.SpinUntil(() => udp.SendRetransmissionFactor > 0, Wait));
        Thread.Sleep(500);
        Assert.Equal(2, _server.Received.Count(p => p.PacketId == packet.PacketId));
        Assert.Equal(1d, udp.SendPacketLoss);
        Assert.False(undeliverable);
    }

    [Fact]
    public void Repeated_or_too_old_packets_are_acknowledged_but_delivered_once()
    {
        using var udp = Engine();
        var delivered = new ConcurrentQueue<PacketInfo>();
        udp.PacketReceived += delivered.Enqueue;
        // The stand-in answers the client it last heard from.
        Assert.True(udp.TrySendPacket(new PingPacketInfo { Id = Guid.NewGuid() }));
        // The pong confirms that the server now sends to this client.
        Assert.True(SpinWait.SpinUntil(() => delivered.Any(p => p is PongPacketInfo), Wait));

        var seen = new SeenOnWebPacketInfo();
        // Send returns the datagram it sent, which is then replayed raw as a duplicate; the client
        // must acknowledge both copies.
        var datagram = _server.Send(seen);
        _server.SendRaw(datagram);
        Assert.True(SpinWait.SpinUntil(() => _server.Received.Count(p => p is AcknowledgePacketInfo && p.PacketId == seen.PacketId) == 2, Wait));

        // A window of newer packets moves it past the first one.
        for (var i = 0; i < PacketKeyInfo.PastReceivedPacketIndexesBitCount; i++)
            _server.Send(new PongPacketInfo { Id = Guid.NewGuid() });
        Assert.True(SpinWait.SpinUntil(() => delivered.Count(p => p is PongPacketInfo) == PacketKeyInfo.PastReceivedPacketIndexesBitCount + 1, Wait));
        _server.SendRaw(datagram);
        Assert.True(SpinWait.SpinUntil(() => _server.Received.Count(p => p is AcknowledgePacketInfo && p.PacketId == seen.PacketId) == 3, Wait));

        // Across both replays, the SeenOnWeb packet reaches PacketReceived only once.
        Assert.Single(delivered, p => p is SeenOnWebPacketInfo);
    }
}
