/*
 * Connects to the signal server and keeps the connection alive. RunAsync loops over the configured
 * hosts with a reconnect delay. For each host, TryConnectAsync tries UDP, TLS and WebSocket in
 * turn until a hello sent through _udp is acknowledged. The hello's id and its completion source
 * are shared under _stateLock and completed by Udp_PacketReceived, which also stamps
 * _lastReceivedTicks on every packet. StayConnectedAsync uses that stamp as its liveness measure
 * and, on each keep-alive period, expires the seen-on-web flags that received packets set. Stop
 * cancels the loop, waits for it and then reports the disconnection.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using CyleNor.Extensions;
using CyleNor.Info.Packets;
using CyleNor.Signal.Udp;
using CyleNor.SignalClient.Tcp;
using CyleNor.SignalClient.Tcp.Plumbing;
using CyleNor.SignalClient.Udp;
using Serilog;

namespace CyleNor.SignalClient;

/// <summary>
/// The connection to the signal server: tries each of Client.Settings.SignalServerHosts over UDP, then TLS, then
/// WebSocket until a hello is acknowledged, keeps the connection alive with hellos, probes the packet size on
/// UDP, tracks whether the app is seen on the web, and hands what the server sends to Client.Callbacks and to the
/// events here. Runs on its own task from Start until Stop.
/// </summary>
public class Controller : IDisposable
{
    /// <summary>
    /// None is the value while disconnected; SetDisconnected puts it back.
    /// </summary>
    public enum ConnectionTransport
    {
        None,
        Udp,
        Tls,
        WebSocket,
    }

    /// <summary>
    /// A snapshot of the UDP key's packet size and auto-fragment setting, built anew on each read
    /// of Mtu.
    /// </summary>
    public readonly record struct MtuInfo(int MaximumPacketSize, bool CanFragment);

    public class CommandEventArgs : EventArgs
    {
        public Guid Id { get; }
        public string Name { get; }
        /// <summary>
        /// The command's options read from its BSON, or null when it has none.
        /// </summary>
        public object? Options { get; }

        public CommandEventArgs(Guid id, string name, object? options)
        {
            Id = id;
            Name = name;
            Options = options;
        }
    }

    static readonly ILogger _logging = Log.ForContext<Controller>();
    /// <summary>
    /// Each size is sent as its own probe; a pong only raises the maximum when its size is above
    /// the current one. So the order in which answers arrive does not lower the result.
    /// </summary>
    static readonly int[] MtuProbeSizes = [1472, 1400, 1280, 1024];
    /// <summary>
    /// The answer to this probe only turns on CanAutoFragment; it never changes MaximumPacketSize.
    /// </summary>
    const int MtuFragmentedProbeSize = 4096;
    /// <summary>
    /// Used only for the WebSocket's DnsEndPoint; ServerIpEndPoint keeps the configured host port.
    /// </summary>
    const int WebSocketPort = 443;

    readonly UdpV1SignalClient _udp;
    readonly TlsV1SignalClient _tls;
    readonly WebsocketV1SignalClient _websocket;
    readonly CancellationTokenSource _cts = new();
    /// <summary>
    /// Guards _helloId and _helloAcknowledged together, so an acknowledgement is checked against
    /// the id and completion source of the same hello.
    /// </summary>
    readonly object _stateLock = new();
    Task? _run;
    TaskCompletionSource? _helloAcknowledged;
    Guid _helloId;
    /// <summary>
    /// Created in Stop and completed when an AcknowledgeDisconnected arrives.
    /// </summary>
    TaskCompletionSource? _shutdownAcknowledged;
    /// <summary>
    /// A Stopwatch timestamp written with Interlocked on every received packet and on connect, and
    /// read by the keep-alive loop.
    /// </summary>
    long _lastReceivedTicks;

    public bool NoProbeMtu { get; set; }
    public TimeSpan HelloInterval { get; set; } = TimeSpan.FromSeconds(15);
    public TimeSpan ReconnectDelay { get; set; } = TimeSpan.FromSeconds(5);
    public TimeSpan SeenOnWebTimeout { get; set; } = TimeSpan.FromMinutes(2);
    public TimeSpan SeenOnWebDashboardTimeout { get; set; } = TimeSpan.FromMinutes(1);

    public bool IsConnected { get; private set; }
    public bool IsSeenOnWeb { get; private set; }
    public bool IsSeenOnWebDashboard { get; private set; }
    public ConnectionTransport ActiveTransport { get; private set; }
    public DnsEndPoint? ServerDnsEndPoint { get; private set; }
    public IPEndPoint? ServerIpEndPoint { get; private set; }
    public double? HelloRoundTripMs { get; private set; }

    /// <summary>
    /// The packet size in use over UDP; null on the TCP transports, where it does not apply.
    /// </summary>
    public MtuInfo? Mtu => IsConnected && ActiveTransport == ConnectionTransport.Udp
        ? new MtuInfo(_udp.KeyInfo.MaximumPacketSize, _udp.KeyInfo.CanAutoFragment)
        : null;

    public double SendPacketLoss => _udp.SendPacketLoss;
    public double ReceivePacketLoss => _udp.ReceivePacketLoss;
    public double SendRetransmissionFactor => _udp.SendRetransmissionFactor;

    public event EventHandler? SignalServer_Connected;
    public event EventHandler? SignalServer_Disconnected;
    public event EventHandler? App_SeenOnWeb;
    public event EventHandler? App_NotSeenOnWeb;
    public event EventHandler? App_SeenOnWebDashboard;
    public event EventHandler? App_NotSeenOnWebDashboard;
    public event EventHandler<UdpSignal.Send_ReliableUndeliverableEventArgs>? Send_ReliableUndeliverable;
    public event EventHandler<CommandEventArgs>? Command_Received;

    public Controller(UdpV1SignalClient udp, TlsV1SignalClient tls, WebsocketV1SignalClient websocket)
    {
        _udp = udp;
        _tls = tls;
        _websocket = websocket;
        _udp.PacketReceived += Udp_PacketReceived;
        _udp.Send_ReliableUndeliverable += Udp_Send_ReliableUndeliverable;
    }

    public void Start()
    {
        // Once a run task exists, further calls do nothing, also after Stop.
        _run ??= Task.Run(() => RunAsync(_cts.Token));
    }

    /// <summary>
    /// Sends to the server while connected; false when not connected or the packet could not be sent.
    /// </summary>
    public bool TrySendPacket(PacketInfo packet) => IsConnected && _udp.TrySendPacket(packet);

    /// <summary>
    /// Each pass tries every host in order. Cancellation leaves the loop through the outer catch,
    /// whether it comes during a connect, a keep-alive wait or the reconnect delay.
    /// </summary>
    async Task RunAsync(CancellationToken cancellationToken)
    {
        try
        {
            while (true)
            {
                foreach (var host in Client.Settings.SignalServerHosts)
                {
                    try
                    {
                        // StayConnectedAsync returns when the connection is judged lost, and
                        // control then moves on to the next host.
                        if (await TryConnectAsync(host, cancellationToken))
                            await StayConnectedAsync(cancellationToken);
                    }
                    catch (Exception ex) when (ex is not OperationCanceledException)
                    {
                        _logging.Warning(ex, "Signal server {Host} failed.", host);
                    }
                    // Runs after every host, connected or not, so TCP links left by a failed
                    // attempt are closed too.
                    SetDisconnected();
                }
                // Waits only after all hosts have failed or dropped.
                await Task.Delay(ReconnectDelay, cancellationToken);
            }
        }
        catch (OperationCanceledException)
        {
        }
    }

    async Task<bool> TryConnectAsync(DnsEndPoint host, CancellationToken cancellationToken)
    {
        // Only IPv4 addresses are asked for, and the first is used; a host with none is skipped.
        var address = (await Dns.GetHostAddressesAsync(host.Host, AddressFamily.InterNetwork, cancellationToken)).FirstOrDefault();
        if (address == null)
            return false;

        ServerDnsEndPoint = host;
        ServerIpEndPoint = new IPEndPoint(address, host.Port);

        // A network that needed TCP last time gets only a short try of UDP.
        var udpWait = TimeSpan.FromSeconds(Client.Settings.Persistent.PreferQuickTcpFallback ? 2 : 8);
        foreach (var transport in new[] { ConnectionTransport.Udp, ConnectionTransport.Tls, ConnectionTransport.WebSocket })
        {
            // Both TCP clients are closed before each attempt, so a link from an earlier transport
            // is not left open.
            _tls.Close();
            _websocket.Close();
            try
            {
                // UDP has no connect step here. The TLS and WebSocket connects are blocking calls
                // and run on a pool thread.
                if (transport == ConnectionTransport.Tls)
                    await Task.Run(() => _tls.Connect(ServerIpEndPoint, host, 0, cancellationToken), cancellationToken);
                else if (transport == ConnectionTransport.WebSocket)
                    await Task.Run(() => _websocket.Connect(ServerIpEndPoint, new DnsEndPoint(host.Host, WebSocketPort), 0, cancellationToken), cancellationToken);
            }
            catch (Exception ex) when (ex is not OperationCanceledException)
            {
                _logging.Information(ex, "Signal server {Host} not reachable over {Transport}.", host, transport);
                continue;
            }

            // The hello goes through _udp on every transport, not only on UDP.
            _udp.Connect(ServerIpEndPoint);
            var stopwatch = Stopwatch.StartNew();
            // UDP waits udpWait and the TCP transports wait 8 s. For example, after a previous TCP
            // connection, PreferQuickTcpFallback makes UDP wait only 2 s.
            if (!await SayHelloAsync(true, transport == ConnectionTransport.Udp ? udpWait : TimeSpan.FromSeconds(8), cancellationToken))
                continue;

            // Measured from _udp.Connect to the acknowledgement of the hello.
            HelloRoundTripMs = stopwatch.Elapsed.TotalMilliseconds;
            SetConnected(transport);
            return true;
        }

        _tls.Close();
        _websocket.Close();
        return false;
    }

    /// <summary>
    /// Sends a hello and waits for its acknowledgement (the engine repeats the hello meanwhile).
    /// </summary>
    async Task<bool> SayHelloAsync(bool newConnection, TimeSpan wait, CancellationToken cancellationToken)
    {
        // A new connection's hello carries ResetPacketIndex, so the receiving side clears its
        // replay window before taking the packet's index.
        var hello = new ClientHelloPacketInfo
        {
            Flags = PacketInfo.PacketFlags.RequestAcknowledge | (newConnection ? PacketInfo.PacketFlags.ResetPacketIndex : 0),
            HelloFlags = newConnection ? ClientHelloPacketInfo.HelloFlagValues.None : ClientHelloPacketInfo.HelloFlagValues.Connected,
            PacketId = Guid.NewGuid(),
        };
        // Continuations run asynchronously, so TrySetResult on the receive path does not run the
        // awaiting connect code inline.
        var acknowledged = new TaskCompletionSource(TaskCreationOptions.RunContinuationsAsynchronously);
        lock (_stateLock)
        {
            _helloId = hello.PacketId;
            _helloAcknowledged = acknowledged;
        }

        if (!_udp.TrySendPacket(hello))
            return false;
        // True only when the acknowledgement wins. On cancellation the delay task completes first,
        // so this returns false instead of throwing.
        return await Task.WhenAny(acknowledged.Task, Task.Delay(wait, cancellationToken)) == acknowledged.Task;
    }

    async Task StayConnectedAsync(CancellationToken cancellationToken)
    {
        // Probing happens once per connection and only over UDP.
        if (ActiveTransport == ConnectionTransport.Udp && !NoProbeMtu)
            ProbeMtu();

        while (true)
        {
            await Task.Delay(HelloInterval, cancellationToken);
            ExpireSeenOnWeb();

            // The TCP client for the active transport, or null on UDP.
            var tcp = ActiveTransport switch
            {
                ConnectionTransport.Tls => (StreamSignalClient)_tls,
                ConnectionTransport.WebSocket => _websocket,
                _ => null,
            };
            // The property pattern does not match null, so UDP never leaves here.
            if (tcp is { IsConnected: false })
                return;

            // Three hello periods without a word from the server ends the connection.
            if (Stopwatch.GetElapsedTime(Interlocked.Read(ref _lastReceivedTicks)) > HelloInterval * 3)
                return;

            // Not awaited: liveness is judged by _lastReceivedTicks, which any packet refreshes.
            // With the default 15 s interval, 45 s of silence ends the connection.
            _ = SayHelloAsync(false, HelloInterval, cancellationToken);
        }
    }

    void ProbeMtu()
    {
        var key = _udp.KeyInfo;
        foreach (var size in MtuProbeSizes)
        {
            long probeIndex;
            lock (key)
            {
                // Every probe gets a fresh index, but answers to size probes are checked by size,
                // not by index.
                probeIndex = ++key.MtuProbeIndex;
                (key.MtuProbes ??= new())[size] = false;
            }
            _udp.TrySendPacket(new MtuPingPacketInfo { Size = size, ProbeIndex = probeIndex });
        }

        long fragmentationIndex;
        lock (key)
            fragmentationIndex = ++key.MtuFragmentationProbeIndex;
        _udp.TrySendPacket(new MtuFragmentedPingPacketInfo { Size = MtuFragmentedProbeSize, ProbeIndex = fragmentationIndex });
    }

    /// <summary>
    /// A larger size or fragmenting that got through is taken into use and told to the server.
    /// </summary>
    void MtuProbeAnswered(int size, bool fragmented, long probeIndex)
    {
        var key = _udp.KeyInfo;
        var setMtu = new SetMtuPacketInfo();
        lock (key)
        {
            if (fragmented)
            {
                // A fragmented answer counts only for the latest fragmentation probe, and only
                // once.
                if (probeIndex != key.MtuFragmentationProbeIndex || key.CanAutoFragment)
                    return;
                key.CanAutoFragment = true;
            }
            else
            {
                // The size must have been probed and must exceed the current maximum. For example,
                // with a maximum of 1280, a pong for 1400 raises it to 1400, and a later pong for
                // 1280 is ignored.
                if (key.MtuProbes == null || !key.MtuProbes.ContainsKey(size) || size <= key.MaximumPacketSize)
                    return;
                key.MtuProbes[size] = true;
                key.MaximumPacketSize = size;
            }
            setMtu.Size = key.MaximumPacketSize;
            setMtu.CanAutoFragment = key.CanAutoFragment;
            // Each change gets a higher SetIndex.
            setMtu.SetIndex = ++key.SetMtuIndex;
        }
        // Sent after the lock is released.
        _udp.TrySendPacket(setMtu);
    }

    void Udp_PacketReceived(PacketInfo packet)
    {
        Interlocked.Exchange(ref _lastReceivedTicks, Stopwatch.GetTimestamp());
        var callbacks = Client.Callbacks;

        switch (packet)
        {
            // Matched before the general acknowledge case, so it only completes the shutdown wait.
            case AcknowledgeDisconnectedPacketInfo:
                _shutdownAcknowledged?.TrySetResult();
                break;
            case AcknowledgePacketInfo acknowledge:
                lock (_stateLock)
                    if (acknowledge.PacketId == _helloId)
                        _helloAcknowledged?.TrySetResult();
                // Any acknowledgement, not only the hello's, can carry the seen-on-web flags.
                if (acknowledge.AcknowledgeFlags.HasFlag(AcknowledgePacketInfo.AcknowledgeFlagValues.SeenOnWeb))
                    SeenOnWeb(false);
                if (acknowledge.AcknowledgeFlags.HasFlag(AcknowledgePacketInfo.AcknowledgeFlagValues.SeenOnWebDashboard))
                    SeenOnWeb(true);
                break;
            case SeenOnWebPacketInfo seen:
                SeenOnWeb(seen.Dashboard);
                break;
            case PingPacketInfo ping:
                // The pong echoes the ping's id and data unchanged.
                _udp.TrySendPacket(new PongPacketInfo { Id = ping.Id, Data = ping.Data });
                break;
            case MtuPongPacketInfo pong:
                MtuProbeAnswered(pong.Size, false, pong.ProbeIndex);
                break;
            case MtuFragmentedPongPacketInfo pong:
                MtuProbeAnswered(pong.Size, true, pong.ProbeIndex);
                break;
            case CloudStorableObjectChangedPacketInfo changed:
                // Callbacks go through Invoke, so a throwing handler is logged instead of breaking
                // packet handling.
                Invoke(() => callbacks.CloudStorableObject_Changed?.Invoke(changed.CloudObjectId, changed.CloudRevision));
                break;
            case CloudStorableKeyedObjectChangedPacketInfo changed:
                Invoke(() => callbacks.CloudStorableKeyedObject_Changed?.Invoke(changed.KeyHash!, changed.CloudRevision));
                break;
            case CloudStorableObjectsChangedPacketInfo changed:
                Invoke(() => callbacks.CloudStorableObjects_Changed?.Invoke(changed.ChangeType));
                break;
            case CommandPacketInfo command:
                // Null or empty BSON gives null options.
                var options = command.OptionsBson is { Length: > 0 } bson ? bson.FromBson() : null;
                // A missing name is passed as an empty string.
                Invoke(() => Command_Received?.Invoke(this, new CommandEventArgs(command.Id, command.Name ?? "", options)));
                break;
            case DisconnectedPacketInfo:
                Invoke(() => callbacks.App_Disconnected?.Invoke());
                break;
        }
    }

    void SeenOnWeb(bool dashboard)
    {
        var key = _udp.KeyInfo;
        lock (key.LastSeenWebLock)
        {
            if (dashboard)
                key.LastSeenWebDashboardUtc = DateTime.UtcNow;
            else
                key.LastSeenWebUtc = DateTime.UtcNow;
        }

        // The timestamps are refreshed on every call, but the events fire only when the flag goes
        // from false to true.
        if (dashboard && !IsSeenOnWebDashboard)
        {
            IsSeenOnWebDashboard = true;
            Invoke(() => App_SeenOnWebDashboard?.Invoke(this, EventArgs.Empty), Client.Callbacks.App_SeenOnWebDashboard);
        }
        else if (!dashboard && !IsSeenOnWeb)
        {
            IsSeenOnWeb = true;
            Invoke(() => App_SeenOnWeb?.Invoke(this, EventArgs.Empty), Client.Callbacks.App_SeenOnWeb);
        }
    }

    void ExpireSeenOnWeb()
    {
        var key = _udp.KeyInfo;
        DateTime? web, dashboard;
        lock (key.LastSeenWebLock)
            (web, dashboard) = (key.LastSeenWebUtc, key.LastSeenWebDashboardUtc);

        // A null timestamp makes the difference null, and the comparison false, so the flag does
        // not expire.
        if (IsSeenOnWeb && DateTime.UtcNow - web > SeenOnWebTimeout)
        {
            IsSeenOnWeb = false;
            Invoke(() => App_NotSeenOnWeb?.Invoke(this, EventArgs.Empty), Client.Callbacks.App_NotSeenOnWeb);
        }
        if (IsSeenOnWebDashboard && DateTime.UtcNow - dashboard > SeenOnWebDashboardTimeout)
        {
            IsSeenOnWebDashboard = false;
            Invoke(() => App_NotSeenOnWebDashboard?.Invoke(this, EventArgs.Empty), Client.Callbacks.App_NotSeenOnWebDashboard);
        }
    }

    void SetConnected(ConnectionTransport transport)
    {
        // Restamped so the keep-alive loop does not measure silence from before this connection.
        Interlocked.Exchange(ref _lastReceivedTicks, Stopwatch.GetTimestamp());
        ActiveTransport = transport;
        IsConnected = true;
        // Remembers whether UDP worked, which sets how long UDP is tried on the next connect.
        Client.Settings.Persistent.PreferQuickTcpFallback = transport != ConnectionTransport.Udp;
        _logging.Information("Connected to signal server {Server} ({Address}) over {Transport}.", ServerDnsEndPoint, ServerIpEndPoint, transport);
        Invoke(() => SignalServer_Connected?.Invoke(this, EventArgs.Empty), Client.Callbacks.SignalServer_Connected);
    }

    void SetDisconnected()
    {
        // The clients are closed even when no connection was made.
        _tls.Close();
        _websocket.Close();
        // The Disconnected event and callback fire only on a real change from connected.
        if (!IsConnected)
            return;
        IsConnected = false;
        ActiveTransport = ConnectionTransport.None;
        _logging.Information("Disconnected from signal server {Server}.", ServerDnsEndPoint);
        Invoke(() => SignalServer_Disconnected?.Invoke(this, EventArgs.Empty), Client.Callbacks.SignalServer_Disconnected);
    }

    void Udp_Send_ReliableUndeliverable(object? sender, UdpSignal.Send_ReliableUndeliverableEventArgs e)
    {
        Invoke(() => Send_ReliableUndeliverable?.Invoke(this, e));
        // The callback gets the engine's running total of undeliverable packets.
        Invoke(() => Client.Callbacks.SignalServer_ReliableUndeliverableCountChanged?.Invoke(_udp.ReliableUndeliverableCount));
    }

    /// <summary>
    /// Runs the event and then the callback; a throwing handler is logged and never stops the connection.
    /// </summary>
    static void Invoke(Action raise, Action? callback = null)
    {
        // The callback may be null, in which case only the event runs.
        foreach (var action in new[] { raise, callback })
        {
            try
            {
                action?.Invoke();
            }
            catch (Exception ex)
            {
                _logging.Warning(ex, "Error in a signal client handler.");
            }
        }
    }

    /// <summary>
    /// Ends the connection. With sendShutdown the server is told (ClientShutdown) first, and with
    /// waitForAcknowledge its AcknowledgeDisconnected is awaited for up to two seconds.
    /// </summary>
    public void Stop(bool waitForAcknowledge, bool sendShutdown)
    {
        if (sendShutdown && IsConnected)
        {
            // Created before the send, so an early AcknowledgeDisconnected finds it.
            _shutdownAcknowledged = new TaskCompletionSource(TaskCreationOptions.RunContinuationsAsynchronously);
            // The wait runs only when the send succeeded and waitForAcknowledge is set; on timeout
            // it returns without throwing.
            if (_udp.TrySendPacket(new ClientShutdownPacketInfo { Flags = PacketInfo.PacketFlags.RequestAcknowledge }) && waitForAcknowledge)
                _shutdownAcknowledged.Task.Wait(TimeSpan.FromSeconds(2));
        }

        _cts.Cancel();
        try
        {
            // Cancellation ends RunAsync through its own catch. A run that does not finish within
            // 5 s is left behind.
            _run?.Wait(TimeSpan.FromSeconds(5));
        }
        catch (AggregateException)
        {
        }
        // Runs after the loop has stopped, so the Disconnected event fires once at most.
        SetDisconnected();
    }

    public void Dispose()
    {
        // Stop is called without a shutdown message, so Dispose never waits for the server.
        Stop(false, false);
        _udp.PacketReceived -= Udp_PacketReceived;
        _udp.Send_ReliableUndeliverable -= Udp_Send_ReliableUndeliverable;
        _cts.Dispose();
    }
}
