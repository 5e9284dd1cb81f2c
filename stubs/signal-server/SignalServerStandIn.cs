// Stands in for the signal server host, which is not on this machine: a plain UDP peer on 127.0.0.1 that lets the
// signal client connect. It is no rebuilt server. It keeps one key for whoever talks to it (the tokens it is given,
// the installation id each packet names), joins split packets as the client does, acknowledges every packet that
// asks for it (a hello thereby), answers Ping with Pong, the MTU probes with their pongs and ClientShutdown with
// AcknowledgeDisconnected. Tests can make it ignore packets (IgnoreNext) and send or repeat packets to the client.
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using CyleNor.Info;
using CyleNor.Info.Packets;
using CyleNor.Signal.Udp;

namespace SignalServerStandIn;

public sealed class SignalServer : IDisposable
{
    readonly UdpClient _udp;
    readonly PacketKeyInfo _key;
    readonly UdpSignal.SplitJoiner _splits = new();
    readonly CancellationTokenSource _cts = new();
    IPEndPoint? _client;
    bool _resetNext;

    public int Port => ((IPEndPoint)_udp.Client.LocalEndPoint!).Port;

    /// <summary>
    /// Every packet that arrived, ignored ones included, in order.
    /// </summary>
    public ConcurrentQueue<PacketInfo> Received { get; } = new();

    /// <summary>
    /// This many packets to come are taken as lost: recorded, but neither acknowledged nor answered.
    /// </summary>
    public int IgnoreNext;

    public event Action<PacketInfo>? PacketReceived;

    public SignalServer(string accessToken, string refreshToken, int port = 0)
    {
        _key = new PacketKeyInfo
        {
            AccessToken = accessToken,
            RefreshToken = refreshToken,
            UserId = Guid.NewGuid(),
            AccessTokenExpiresAtUtc = DateTime.MaxValue,
        };
        _udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
        _ = Task.Run(ReceiveLoopAsync);
    }

    async Task ReceiveLoopAsync()
    {
        while (!_cts.IsCancellationRequested)
        {
            UdpReceiveResult result;
            try
            {
                result = await _udp.ReceiveAsync(_cts.Token);
            }
            catch (OperationCanceledException) { return; }
            catch (ObjectDisposedException) { return; }
            catch (SocketException) { continue; }

            if (!WrapPacketInfo.TryCreateFrom(result.RemoteEndPoint, result.Buffer, out var wrap))
                continue;
            lock (_key)
                _key.InstallationId = wrap.InstallationId;
            if (wrap is SplitPacketInfo split && (!split.VerifySignature(_key) || !_splits.TryJoin(split, out var joined) ||
                !WrapPacketInfo.TryCreateFrom(result.RemoteEndPoint, joined, out wrap)))
                continue;
            if (wrap is not SecurePacketInfo secure || !secure.TryGetPacket(result.RemoteEndPoint, _key, out var packet) || packet == null)
                continue;

            Received.Enqueue(packet);
            PacketReceived?.Invoke(packet);
            if (Interlocked.Decrement(ref IgnoreNext) >= 0)
                continue;
            Interlocked.Exchange(ref IgnoreNext, 0);
            Answer(packet, result.RemoteEndPoint);
        }
    }

    void Answer(PacketInfo packet, IPEndPoint from)
    {
        _client = from;
        if (packet.Flags.HasFlag(PacketInfo.PacketFlags.ResetPacketIndex))
            lock (_key)
            {
                _key.ServerResetPacketIndex();
                // The first packet after the reset tells the client to restart its window too.
                _resetNext = true;
            }

        if (packet is ClientShutdownPacketInfo)
            Send(new AcknowledgeDisconnectedPacketInfo { PacketId = packet.PacketId });
        else if (packet.Flags.HasFlag(PacketInfo.PacketFlags.RequestAcknowledge))
            Send(new AcknowledgePacketInfo { PacketId = packet.PacketId });

        switch (packet)
        {
            case PingPacketInfo ping:
                Send(new PongPacketInfo { Id = ping.Id, Data = ping.Data });
                break;
            case MtuPingPacketInfo probe:
                Send(new MtuPongPacketInfo { Size = probe.Size, ProbeIndex = probe.ProbeIndex });
                break;
            case MtuFragmentedPingPacketInfo probe:
                Send(new MtuFragmentedPongPacketInfo { Size = probe.Size, ProbeIndex = probe.ProbeIndex });
                break;
        }
    }

    /// <summary>
    /// Takes the tokens the cloud issued since (the key it shares with the cloud).
    /// </summary>
    public void SetTokens(string accessToken, string refreshToken)
    {
        lock (_key)
            (_key.AccessToken, _key.RefreshToken) = (accessToken, refreshToken);
    }

    /// <summary>
    /// Numbers, secures and sends a packet to the last client heard from; returns the datagram sent.
    /// </summary>
    public byte[] Send(PacketInfo packet)
    {
        if (packet.PacketId == Guid.Empty)
            packet.PacketId = Guid.NewGuid();
        SecurePacketInfo? secure;
        lock (_key)
        {
            packet.PacketIndex = ++_key.LastSentPacketIndex;
            if (_resetNext)
                packet.Flags |= PacketInfo.PacketFlags.ResetPacketIndex;
            _resetNext = false;
            if (!SecurePacketInfo.TryCreateFrom(_key, packet, out secure))
                throw new InvalidOperationException("No client has spoken yet, so there is no installation id to send to.");
        }
        var datagram = secure!.ToBytes();
        SendRaw(datagram);
        return datagram;
    }

    /// <summary>
    /// Sends a datagram as it is, for example one sent before.
    /// </summary>
    public void SendRaw(byte[] datagram)
    {
        if (_client != null)
            _udp.Send(datagram, datagram.Length, _client);
    }

    public void Dispose()
    {
        _cts.Cancel();
        _udp.Dispose();
    }
}
