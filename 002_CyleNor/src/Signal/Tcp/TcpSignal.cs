/*
 * Keeps a table from remote IP endpoint to live TCP connection, and turns outbound sends into
 * framed byte arrays queued on that connection's bounded channel. Route registration and removal
 * are protected, for derived classes. TrySendData reads the table under a reader lock and never
 * blocks on a full queue. A newer connection claiming an endpoint displaces and closes the older
 * one, and removal only touches an entry the caller still owns.
 */
using CyleNor.Signal.Tcp.Plumbing.Packets;
using CyleNor.Signal.Udp.Plumbing;
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;

namespace CyleNor.Signal.Tcp
{
    public abstract class TcpSignal : ISignalSender
    {
        /// <summary>
        /// Per-connection state: a cancellation source linked to the caller's token, a bounded
        /// outbound queue, and a one-shot close flag shared by senders and the closer.
        /// </summary>
        protected sealed class ConnectionState : IDisposable
        {
            /// <summary>
            /// Because writers use TryWrite, Wait mode never blocks here: an 11th pending frame is
            /// refused and TrySendData reports Dropped.
            /// </summary>
            private const int MaxQueuedSendPacketsPerConnection = 10;

            /// <summary>
            /// 0 while open and 1 once Close has run; it is changed only through Interlocked, so
            /// Close acts once.
            /// </summary>
            private int _closeRequested;

            public long ConnectionId { get; }
            public TcpClient TcpClient { get; }
            public CancellationTokenSource Cancellation { get; }
            public Channel<byte[]> SendQueue { get; }
            public Task SendTask { get; set; } = null!;
            public IPEndPoint? RoutedEndPoint { get; set; }
            public ConnectionState(long connectionId, TcpClient tcpClient, CancellationToken cancellationToken)
                : this(connectionId, cancellationToken)
            {
                TcpClient = tcpClient;
            }

            /// <summary>
            /// This overload leaves TcpClient null, which is why Close disposes it with a
            /// null-conditional call.
            /// </summary>
            public ConnectionState(long connectionId, CancellationToken cancellationToken)
            {
                ConnectionId = connectionId;
                // Linked, so cancelling the outer token also cancels this connection, while Close
                // cancels only this one.
                Cancellation = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
                SendQueue = Channel.CreateBounded<byte[]>(
                    new BoundedChannelOptions(MaxQueuedSendPacketsPerConnection)
                    {
                        SingleReader = true,
                        SingleWriter = false,
                        AllowSynchronousContinuations = false,
                        FullMode = BoundedChannelFullMode.Wait
                    });
            }

            public CancellationToken ConnectionToken => Cancellation.Token;
            public bool IsClosingOrClosed => Volatile.Read(ref _closeRequested) != 0;

            public bool TryQueue(byte[] frame)
            {
                // Returns false instead of waiting when the queue is full or has already been
                // completed by Close.
                return SendQueue.Writer.TryWrite(frame);
            }

            public void CompleteQueue()
            {
                SendQueue.Writer.TryComplete();
            }

            public void Close()
            {
                // The first caller flips the flag and does the teardown; later or concurrent
                // callers return at once.
                if (Interlocked.Exchange(ref _closeRequested, 1) != 0)
                    return;

                try { Cancellation.Cancel(); }
                catch (ObjectDisposedException) { }

                SendQueue.Writer.TryComplete();

                try { TcpClient?.Dispose(); }
                catch (ObjectDisposedException) { }
            }

            public void Dispose()
            {
                Close();
                // Disposed after Close, so the cancel inside Close still runs on a live source.
                Cancellation.Dispose();
            }
        }

        private static readonly Serilog.ILogger _logging = Serilog.Log.ForContext<TcpSignal>();
        protected readonly ISignalListener _listener;
        protected readonly int _maxUndecodableBufferSize;
        /// <summary>
        /// Keyed by cloned endpoints, so lookups match by address and port and no caller holds a
        /// reference to a stored key.
        /// </summary>
        private readonly Dictionary<IPEndPoint, ConnectionState> _connectionsByEndPoint = new();
        private readonly ReaderWriterLockSlim _connectionRoutingLock = new();

        protected TcpSignal(ISignalListener signalListener, int maxUndecodableBufferSize)
        {
            ArgumentNullException.ThrowIfNull(signalListener);
            if (maxUndecodableBufferSize <= 0)
                throw new ArgumentOutOfRangeException(nameof(maxUndecodableBufferSize));

            _maxUndecodableBufferSize = maxUndecodableBufferSize;
            _listener = signalListener;
        }

        protected void RegisterConnectionRoute(ConnectionState connection, IPEndPoint effectiveRemoteEndPoint)
        {
            ConnectionState? replacedConnection = null;

            _connectionRoutingLock.EnterUpgradeableReadLock();
            try
            {
                // IPEndPoint is mutable; cloning stops a caller from changing the address or port
                // of a stored key and breaking later lookups.
                connection.RoutedEndPoint = CloneEndPoint(effectiveRemoteEndPoint);

                // An entry held by the same connection id is simply overwritten and not treated as
                // a replacement.
                if (_connectionsByEndPoint.TryGetValue(connection.RoutedEndPoint, out ConnectionState? existingConnection)
                    && existingConnection.ConnectionId != connection.ConnectionId)
                {
                    replacedConnection = existingConnection;
                }

                _connectionRoutingLock.EnterWriteLock();
                try
                {
                    _connectionsByEndPoint[connection.RoutedEndPoint] = connection;
                }
                finally
                {
                    _connectionRoutingLock.ExitWriteLock();
                }
            }
            finally
            {
                _connectionRoutingLock.ExitUpgradeableReadLock();
            }

            // The displaced connection is closed after both locks are released, so socket disposal
            // never runs under the routing lock.
            if (replacedConnection != null)
            {
                _logging.Information(
                    "TCP connection {ConnectionId} replaced TCP connection {ExistingConnectionId} for endpoint {RemoteEndPoint}.",
                    connection.ConnectionId,
                    replacedConnection.ConnectionId,
                    connection.RoutedEndPoint);
                replacedConnection.Close();
            }
            else
            {
                _logging.Debug(
                    "TCP connection {ConnectionId} registered routed endpoint {RemoteEndPoint}.",
                    connection.ConnectionId,
                    connection.RoutedEndPoint);
            }
        }

        protected void UnregisterConnectionRoute(ConnectionState connection)
        {
            if (connection.RoutedEndPoint == null)
                return;

            _connectionRoutingLock.EnterUpgradeableReadLock();
            try
            {
                // The reference check stops a connection that was replaced from removing the route
                // now owned by its replacement.
                if (_connectionsByEndPoint.TryGetValue(connection.RoutedEndPoint, out ConnectionState? existingConnection)
                    && ReferenceEquals(existingConnection, connection))
                {
                    _connectionRoutingLock.EnterWriteLock();
                    try
                    {
                        _connectionsByEndPoint.Remove(connection.RoutedEndPoint);
                    }
                    finally
                    {
                        _connectionRoutingLock.ExitWriteLock();
                    }
                }
            }
            finally
            {
                _connectionRoutingLock.ExitUpgradeableReadLock();
            }
        }

        protected IPEndPoint CloneEndPoint(IPEndPoint endPoint)
        {
            return new IPEndPoint(endPoint.Address, endPoint.Port);
        }

        public ISignalSender.SendResult TrySendData(
            IPEndPoint endPoint,
            Memory<byte> data)
        {
            ArgumentNullException.ThrowIfNull(endPoint);

            // The read lock stays held through framing and enqueueing, so the connection found
            // here cannot be removed from the table mid-send, while concurrent sends can still
            // share the lock.
            _connectionRoutingLock.EnterReadLock();
            try
            {
                // NotOwned means no connection claims this endpoint, as opposed to a known
                // connection that failed.
                if (!_connectionsByEndPoint.TryGetValue(endPoint, out ConnectionState? connection))
                    return ISignalSender.SendResult.NotOwned;

                byte[] frame;
                try
                {
                    frame = TcpUdpDataPacketInfo.CreateFrame(data.Span);
                }
                catch (ArgumentOutOfRangeException ex)
                {
                    // An ArgumentOutOfRangeException from framing is logged as an oversize packet
                    // and reported as Failed instead of propagating.
                    _logging.Warning(
                        ex,
                        "TCP routed packet for {RemoteEndPoint} exceeded the maximum supported size.",
                        endPoint);
                    return ISignalSender.SendResult.Failed;
                }

                if (!connection.TryQueue(frame))
                {
                    // A refused write is logged at debug level when Close has completed the queue,
                    // and as a warning when the queue is merely full; both cases return Dropped.
                    if (connection.IsClosingOrClosed)
                        _logging.Debug("TCP routed packet for {RemoteEndPoint} could not be queued because the connection is closing.", endPoint);
                    else
                        _logging.Warning("TCP routed packet for {RemoteEndPoint} dropped because the connection send queue is full.", endPoint);

                    return ISignalSender.SendResult.Dropped;
                }

                return ISignalSender.SendResult.Success;
            }
            finally
            {
                _connectionRoutingLock.ExitReadLock();
            }
        }
    }
}
