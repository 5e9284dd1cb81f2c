using System.Collections.Concurrent;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using BelviRo.Messaging;
using BelviRo.Messaging.Args;
using CyleNor.Info;
using CyleNor.Info.Packets;
using CyleNor.Signal.Udp.Plumbing;
using Serilog;

namespace CyleNor.Signal.Udp;

/// <summary>
/// The UDP signal engine: one socket, secured (and split) packets, the packet-index replay window, acknowledgement
/// and retransmission of packets that ask for it, and reassembly of split packets. A send goes first through the
/// registered senders (a TCP link that owns the endpoint carries the datagram) and over the socket otherwise; what
/// those links receive comes back through <see cref="ReceivedPacket"/>.
/// </summary>
public abstract class UdpSignal : ISignalListener, IDisposable
{
    public class ReceiveSocketErrorMessageArgs : MessageArgs<UdpSignal>
    {
        public SocketError SocketError { get; }

        public ReceiveSocketErrorMessageArgs(UdpSignal sender, SocketError socketError) : base(sender)
        {
            SocketError = socketError;
        }
    }

    public class Send_ReliableUndeliverableEventArgs : EventArgs
    {
        /// <summary>
        /// The packet that was given up on after its last retransmission.
        /// </summary>
        public PacketInfo Packet { get; }

        public Send_ReliableUndeliverableEventArgs(PacketInfo packet)
        {
            Packet = packet;
        }
    }

    /// <summary>
    /// Sent with the engine as sender when a receive on the socket fails; the socket is kept and receiving goes on.
    /// </summary>
    public static readonly MessageSender<UdpSignal, ReceiveSocketErrorMessageArgs> OnReceiveSocketError = new(nameof(OnReceiveSocketError));

    sealed class Pending
    {
        public required PacketInfo Packet;
        public required byte[][] Datagrams;
        public required IPEndPoint EndPoint;
        public long LastSentTicks;
        public int Attempts = 1;
    }

    static readonly ILogger _logging = Log.ForContext<UdpSignal>();

    readonly Socket _socket;
    readonly CancellationTokenSource _cts = new();
    readonly ConcurrentDictionary<Guid, Pending> _pending = new();
    readonly SplitJoiner _splits = new();
    readonly Timer _timer;
    ISignalSender[] _senders = [];
    volatile bool _disposed;

    long _reliableSent, _reliableRetransmitted, _retransmissions, _received;
    ulong _undeliverableCount;

    /// <summary>
    /// Time without an acknowledgement before a reliable packet is sent again.
    /// </summary>
    public TimeSpan RetransmitInterval { get; set; } = TimeSpan.FromSeconds(1);

    /// <summary>
    /// Sends of one reliable packet (the first one included) before it is reported undeliverable.
    /// </summary>
    public int MaxSendAttempts { get; set; } = 8;

    public int LocalPort => ((IPEndPoint)_socket.LocalEndPoint!).Port;
    public ulong ReliableUndeliverableCount => Interlocked.Read(ref _undeliverableCount);

    /// <summary>
    /// Share of reliable packets sent more than once.
    /// </summary>
    public double SendPacketLoss => Ratio(Interlocked.Read(ref _reliableRetransmitted), Interlocked.Read(ref _reliableSent));

    /// <summary>
    /// Retransmissions per reliable packet sent.
    /// </summary>
    public double SendRetransmissionFactor => Ratio(Interlocked.Read(ref _retransmissions), Interlocked.Read(ref _reliableSent));

    public event EventHandler<Send_ReliableUndeliverableEventArgs>? Send_ReliableUndeliverable;

    protected UdpSignal(IPEndPoint localEndPoint)
    {
        _socket = new Socket(localEndPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp);
        _socket.Bind(localEndPoint);
        _timer = new Timer(_ => Tick(), null, 100, 100);
        _ = ReceiveLoopAsync();
    }

    /// <summary>
    /// The senders are asked in order; the first that does not answer NotOwned takes the datagram.
    /// </summary>
    public void RegisterSignalSenders(ISignalSender[] senders)
    {
        _senders = senders;
    }

    /// <summary>
    /// The key of the peer at the endpoint, or null to ignore what it sends.
    /// </summary>
    protected abstract PacketKeyInfo? GetKeyInfo(IPEndPoint endPoint);

    /// <summary>
    /// Called once per packet index (repeats are acknowledged again but not passed on).
    /// </summary>
    protected abstract void OnPacketReceived(PacketInfo packet, IPEndPoint endPoint);

    /// <summary>
    /// Numbers, secures and sends the packet (split when larger than the key's packet size). A packet flagged
    /// RequestAcknowledge is kept and sent again until acknowledged; MTU probes (ExpandToSize) are not, as their
    /// loss is the answer.
    /// </summary>
    public bool TrySendPacket(PacketInfo packet, IPEndPoint endPoint, PacketKeyInfo keyInfo)
    {
        if (_disposed)
            return false;

        if (packet.PacketId == Guid.Empty)
            packet.PacketId = Guid.NewGuid();
        lock (keyInfo)
            packet.PacketIndex = ++keyInfo.LastSentPacketIndex;

        byte[][] datagrams;
        try
        {
            if (!SecurePacketInfo.TryCreateFrom(keyInfo, packet, out var secure))
                return false;
            datagrams = secure!.TrySplit(keyInfo, out var parts) ? parts!.Select(p => p.ToBytes()).ToArray() : [secure.ToBytes()];
        }
        catch (Exception ex) when (ex is FormatException or ArgumentException)
        {
            // A token that is no Base64 key of 32 bytes or more cannot secure anything.
            _logging.Warning(ex, "Packet {PacketType} could not be secured.", packet.PacketType);
            return false;
        }

        if (packet.Flags.HasFlag(PacketInfo.PacketFlags.RequestAcknowledge) &&
            !packet.SendFlags.HasFlag(PacketInfo.PacketSendFlags.ExpandToSize))
        {
            Interlocked.Increment(ref _reliableSent);
            _pending[packet.PacketId] = new Pending { Packet = packet, Datagrams = datagrams, EndPoint = endPoint, LastSentTicks = Stopwatch.GetTimestamp() };
        }

        return SendDatagrams(endPoint, datagrams);
    }

    bool SendDatagrams(IPEndPoint endPoint, byte[][] datagrams)
    {
        var ok = true;
        foreach (var datagram in datagrams)
            ok &= SendDatagram(endPoint, datagram);
        return ok;
    }

    bool SendDatagram(IPEndPoint endPoint, byte[] datagram)
    {
        foreach (var sender in _senders)
        {
            var result = sender.TrySendData(endPoint, datagram);
            if (result != ISignalSender.SendResult.NotOwned)
                return result == ISignalSender.SendResult.Success;
        }

        try
        {
            _socket.SendTo(datagram, endPoint);
            return true;
        }
        catch (Exception ex) when (ex is SocketException or ObjectDisposedException)
        {
            _logging.Debug(ex, "UDP send to {EndPoint} failed.", endPoint);
            return false;
        }
    }

    /// <summary>
    /// Forgets what waits for an acknowledgement and the statistics, for a new connection.
    /// </summary>
    protected void ResetSendState()
    {
        _pending.Clear();
        _splits.Clear();
        Interlocked.Exchange(ref _reliableSent, 0);
        Interlocked.Exchange(ref _reliableRetransmitted, 0);
        Interlocked.Exchange(ref _retransmissions, 0);
        Interlocked.Exchange(ref _received, 0);
    }

    /// <summary>
    /// Share of packet indexes up to the last one received that never arrived.
    /// </summary>
    protected double ReceivePacketLossFor(PacketKeyInfo keyInfo)
    {
        ulong last;
        lock (keyInfo)
            last = keyInfo.LastReceivedPacketIndex;
        return last == 0 ? 0 : Math.Max(0, 1 - Interlocked.Read(ref _received) / (double)last);
    }

    async Task ReceiveLoopAsync()
    {
        var buffer = new byte[65536];
        var any = new IPEndPoint(_socket.AddressFamily == AddressFamily.InterNetworkV6 ? IPAddress.IPv6Any : IPAddress.Any, 0);
        while (!_disposed)
        {
            try
            {
                var result = await _socket.ReceiveFromAsync(buffer, SocketFlags.None, any, _cts.Token);
                // Each datagram gets its own array, as parsed packets keep segments of it.
                ReceivedPacket(new ArraySegment<byte>(buffer.AsSpan(0, result.ReceivedBytes).ToArray()), (IPEndPoint)result.RemoteEndPoint, LocalPort);
            }
            catch (Exception ex) when (ex is OperationCanceledException or ObjectDisposedException)
            {
                return;
            }
            catch (SocketException ex)
            {
                if (_disposed)
                    return;
                _logging.Debug(ex, "UDP receive failed ({SocketError}).", ex.SocketErrorCode);
                OnReceiveSocketError.SendMessage(new ReceiveSocketErrorMessageArgs(this, ex.SocketErrorCode));
                // An ICMP answer to an earlier send (ConnectionReset) leaves the socket fine; anything else waits a
                // little so a broken network does not spin.
                if (ex.SocketErrorCode != SocketError.ConnectionReset)
                    await Task.Delay(250);
            }
        }
    }

    public void ReceivedPacket(ArraySegment<byte> data, IPEndPoint ipEndPoint, int onPort)
    {
        try
        {
            var keyInfo = GetKeyInfo(ipEndPoint);
            if (keyInfo == null || !WrapPacketInfo.TryCreateFrom(ipEndPoint, data, out var wrap))
                return;

            if (wrap is SplitPacketInfo split)
            {
                if (!split.VerifySignature(keyInfo) || !_splits.TryJoin(split, out var joined) ||
                    !WrapPacketInfo.TryCreateFrom(ipEndPoint, joined, out wrap))
                    return;
            }

            if (wrap is not SecurePacketInfo secure || !secure.TryGetPacket(ipEndPoint, keyInfo, out var packet) || packet == null)
                return;

            bool isNew;
            lock (keyInfo)
            {
                if (packet.Flags.HasFlag(PacketInfo.PacketFlags.ResetPacketIndex))
                {
                    keyInfo.LastReceivedPacketIndex = 0;
                    keyInfo.PastReceivedPacketIndexes = 0;
                }
                isNew = AcceptPacketIndex(keyInfo, packet.PacketIndex);
            }

            // A repeat is acknowledged again: the first acknowledgement may be the one that was lost.
            if (packet.Flags.HasFlag(PacketInfo.PacketFlags.RequestAcknowledge))
                TrySendPacket(new AcknowledgePacketInfo { PacketId = packet.PacketId }, ipEndPoint, keyInfo);

            if (!isNew)
                return;
            Interlocked.Increment(ref _received);

            if (packet is AcknowledgePacketInfo)
                _pending.TryRemove(packet.PacketId, out _);

            OnPacketReceived(packet, ipEndPoint);
        }
        catch (Exception ex)
        {
            _logging.Warning(ex, "Error handling a packet from {EndPoint}.", ipEndPoint);
        }
    }

    /// <summary>
    /// The replay window: an index above the last one moves the window up; one of the 64 below it is taken once;
    /// older ones are refused. Bit n of PastReceivedPacketIndexes stands for LastReceivedPacketIndex - n.
    /// </summary>
    static bool AcceptPacketIndex(PacketKeyInfo keyInfo, ulong index)
    {
        if (index > keyInfo.LastReceivedPacketIndex)
        {
            var shift = index - keyInfo.LastReceivedPacketIndex;
            keyInfo.PastReceivedPacketIndexes = (shift >= PacketKeyInfo.PastReceivedPacketIndexesBitCount
                ? 0
                : keyInfo.PastReceivedPacketIndexes << (int)shift) | 1;
            keyInfo.LastReceivedPacketIndex = index;
            return true;
        }

        var back = keyInfo.LastReceivedPacketIndex - index;
        if (back >= PacketKeyInfo.PastReceivedPacketIndexesBitCount)
            return false;

        var bit = 1UL << (int)back;
        if ((keyInfo.PastReceivedPacketIndexes & bit) != 0)
            return false;

        keyInfo.PastReceivedPacketIndexes |= bit;
        return true;
    }

    /// <summary>
    /// Reassembly of split packets: the parts of each are kept by its id until all have come; sets still
    /// incomplete after 30 seconds are dropped by <see cref="RemoveExpired"/>.
    /// </summary>
    public sealed class SplitJoiner
    {
        sealed class SplitSet(ushort partCount)
        {
            public readonly SplitPacketInfo?[] Parts = new SplitPacketInfo?[partCount];
            public readonly long CreatedTicks = Stopwatch.GetTimestamp();
        }

        static readonly TimeSpan SplitTimeout = TimeSpan.FromSeconds(30);

        readonly ConcurrentDictionary<Guid, SplitSet> _splits = new();

        /// <summary>
        /// Keeps the part; once it completes its set, gives the joined bytes of the packet that was split.
        /// </summary>
        public bool TryJoin(SplitPacketInfo part, out ArraySegment<byte> joined)
        {
            joined = default;
            if (part.PartCount == 0 || part.PartIndex >= part.PartCount)
                return false;

            var set = _splits.GetOrAdd(part.Id, _ => new SplitSet(part.PartCount));
            lock (set)
            {
                if (set.Parts.Length != part.PartCount)
                    return false;
                set.Parts[part.PartIndex] = part;
                if (set.Parts.Any(p => p == null))
                    return false;
            }

            _splits.TryRemove(part.Id, out _);
            joined = new ArraySegment<byte>(set.Parts.SelectMany(p => p!.Packet).ToArray());
            return true;
        }

        public void RemoveExpired(long now)
        {
            foreach (var (id, set) in _splits)
                if (Stopwatch.GetElapsedTime(set.CreatedTicks, now) > SplitTimeout)
                    _splits.TryRemove(id, out _);
        }

        public void Clear() => _splits.Clear();
    }

    void Tick()
    {
        if (_disposed)
            return;

        var now = Stopwatch.GetTimestamp();
        foreach (var (id, pending) in _pending)
        {
            if (Stopwatch.GetElapsedTime(pending.LastSentTicks, now) < RetransmitInterval)
                continue;

            if (pending.Attempts >= MaxSendAttempts)
            {
                if (!_pending.TryRemove(id, out _))
                    continue;
                Interlocked.Increment(ref _undeliverableCount);
                _logging.Debug("Reliable packet {PacketType} {PacketId} undeliverable.", pending.Packet.PacketType, id);
                try
                {
                    Send_ReliableUndeliverable?.Invoke(this, new Send_ReliableUndeliverableEventArgs(pending.Packet));
                }
                catch (Exception ex)
                {
                    _logging.Warning(ex, "Error in a Send_ReliableUndeliverable handler.");
                }
                continue;
            }

            // The same datagrams go again (same index), so a late original and its repeat count once.
            if (pending.Attempts++ == 1)
                Interlocked.Increment(ref _reliableRetransmitted);
            Interlocked.Increment(ref _retransmissions);
            pending.LastSentTicks = now;
            SendDatagrams(pending.EndPoint, pending.Datagrams);
        }

        _splits.RemoveExpired(now);
    }

    static double Ratio(long part, long whole) => whole == 0 ? 0 : part / (double)whole;

    public virtual void Dispose()
    {
        if (_disposed)
            return;
        _disposed = true;
        _timer.Dispose();
        _cts.Cancel();
        _socket.Dispose();
        _pending.Clear();
    }
}
