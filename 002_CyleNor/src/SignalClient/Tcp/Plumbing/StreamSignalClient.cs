/*
 * Wraps a byte stream opened by a subclass into a framed link for UDP signal datagrams.
 * ConnectAsync drops any earlier link, opens the stream, sends the hello frame and reads bytes
 * until the server's hello parses. It then publishes the link, registers its route and starts one
 * send loop and one read loop. The send loop drains the connection's send queue into the stream.
 * The read loop cuts the stream into data frames and hands each payload to the listener. Either
 * loop ending, or a public Close, closes that connection and unregisters its route; the
 * PendingBytes buffer used for the hello is passed on to the read loop.
 */
using System.Buffers;
using System.Net;
using System.Net.Sockets;
using CyleNor.Signal.Tcp;
using CyleNor.Signal.Tcp.Plumbing.Packets;
using CyleNor.Signal.Tcp.Plumbing.Packets.Plumbing;
using CyleNor.Signal.Udp.Plumbing;
using Serilog;

namespace CyleNor.SignalClient.Tcp.Plumbing;

/// <summary>
/// A TCP signal client over one byte stream (TLS or WebSocket): both sides greet with TcpHelloPacketInfo, then
/// each UDP datagram travels as one TcpUdpDataPacketInfo frame. While connected the link owns the routed endpoint,
/// so the UDP engine's sends to it go here, and the frames read come back to the listener as from that endpoint.
/// </summary>
public abstract class StreamSignalClient : TcpSignal, ISignalClient, IDisposable
{
    static readonly ILogger _logging = Log.ForContext<StreamSignalClient>();
    /// <summary>
    /// Shared by all instances and advanced with Interlocked.Increment, so each link gets a
    /// distinct id for the log, starting at 1.
    /// </summary>
    static long _lastConnectionId;

    ConnectionState? _connection;

    protected StreamSignalClient(ISignalListener signalListener, int maxUndecodableBufferSize)
        : base(signalListener, maxUndecodableBufferSize)
    {
    }

    public bool IsConnected => _connection is { IsClosingOrClosed: false };

    /// <summary>
    /// Opens the stream to the server (TCP connect plus TLS or WebSocket handshake); the TcpClient, if any, is
    /// disposed with the link.
    /// </summary>
    protected abstract Task<(Stream Stream, TcpClient? TcpClient)> OpenAsync(DnsEndPoint signalServerEndPoint, int sourcePort, CancellationToken cancellationToken);

    public void Connect(IPEndPoint routedEndPoint, DnsEndPoint signalServerEndPoint, int sourcePort = 0, CancellationToken cancellationToken = default)
    {
        // Blocks the calling thread until the handshake has finished or failed; exceptions from
        // ConnectAsync reach the caller unwrapped.
        ConnectAsync(routedEndPoint, signalServerEndPoint, sourcePort, cancellationToken).GetAwaiter().GetResult();
    }

    async Task ConnectAsync(IPEndPoint routedEndPoint, DnsEndPoint signalServerEndPoint, int sourcePort, CancellationToken cancellationToken)
    {
        // Closes and unregisters any previous link before a new one is opened.
        Close();

        var (stream, tcpClient) = await OpenAsync(signalServerEndPoint, sourcePort, cancellationToken);
        var id = Interlocked.Increment(ref _lastConnectionId);
        var connection = tcpClient != null ? new ConnectionState(id, tcpClient, cancellationToken) : new ConnectionState(id, cancellationToken);
        // Once ConnectionToken is cancelled, the stream is disposed, which also ends any read or
        // write pending on it.
        connection.ConnectionToken.Register(stream.Dispose);

        var buffer = new PendingBytes(_maxUndecodableBufferSize);
        try
        {
            await stream.WriteAsync(TcpHelloPacketInfo.CreateFrame(), connection.ConnectionToken);
            await stream.FlushAsync(connection.ConnectionToken);
            while (true)
            {
                // A result that is neither Success nor Invalid means more bytes are needed, so the
                // loop reads again; FillAsync returns false when the stream has ended or the
                // buffer is full at its limit.
                var result = TcpHelloPacketInfo.TryParse(buffer.Sequence, out _);
                if (result == ParseResult.Success)
                    break;
                if (result == ParseResult.Invalid || !await buffer.FillAsync(stream, connection.ConnectionToken))
                    throw new IOException("The signal server did not greet.");
            }
            // Bytes after the hello stay in the buffer, which is why the same buffer is handed to
            // ReadLoopAsync.
            buffer.Consume(TcpHelloPacketInfo.PacketLength);
        }
        catch
        {
            // On failure the connection is never published or routed; _connection is still null
            // from the Close above.
            connection.Dispose();
            throw;
        }

        _connection = connection;
        RegisterConnectionRoute(connection, routedEndPoint);
        // The route is registered before the loops start.
        connection.SendTask = SendLoopAsync(connection, stream);
        // Is 0 when OpenAsync returned no TcpClient, as the WebSocket client does.
        var localPort = (tcpClient?.Client.LocalEndPoint as IPEndPoint)?.Port ?? 0;
        _ = ReadLoopAsync(connection, stream, buffer, localPort);
        _logging.Information("TCP signal link {ConnectionId} to {Server} connected.", id, signalServerEndPoint);
    }

    async Task SendLoopAsync(ConnectionState connection, Stream stream)
    {
        try
        {
            await foreach (var frame in connection.SendQueue.Reader.ReadAllAsync(connection.ConnectionToken))
            {
                await stream.WriteAsync(frame, connection.ConnectionToken);
                // Flushes only when the queue is empty, so a burst of queued frames goes out in
                // one flush.
                if (connection.SendQueue.Reader.Count == 0)
                    await stream.FlushAsync(connection.ConnectionToken);
            }
        }
        catch (Exception ex) when (ex is not OperationCanceledException)
        {
            _logging.Debug(ex, "TCP signal link {ConnectionId} send failed.", connection.ConnectionId);
        }
        catch (OperationCanceledException)
        {
        }
        finally
        {
            // Whichever way the loop ends, the link is closed, and the read loop then stops as its
            // stream goes away.
            Close(connection);
        }
    }

    async Task ReadLoopAsync(ConnectionState connection, Stream stream, PendingBytes buffer, int localPort)
    {
        try
        {
            while (true)
            {
                var result = TcpUdpDataPacketInfo.TryParse(buffer.Sequence, out var frame);
                if (result == ParseResult.Success)
                {
                    // Removes exactly one frame, header plus payload, and keeps any following
                    // bytes for the next pass.
                    buffer.Consume(TcpUdpDataPacketInfo.HeaderLength + (int)frame!.Value.Length);
                    _listener.ReceivedPacket(frame.Value.Data, connection.RoutedEndPoint!, localPort);
                    continue;
                }
                // A frame that cannot be read, or more bytes than the limit without one, resets the link.
                if (result == ParseResult.Invalid || !await buffer.FillAsync(stream, connection.ConnectionToken))
                    break;
            }
        }
        catch (Exception ex) when (ex is not OperationCanceledException)
        {
            _logging.Debug(ex, "TCP signal link {ConnectionId} read failed.", connection.ConnectionId);
        }
        catch (OperationCanceledException)
        {
        }
        finally
        {
            Close(connection);
        }
    }

    void Close(ConnectionState connection)
    {
        // Returns early when the state already reports closing or closed, since both loops and the
        // public Close end up here.
        if (connection.IsClosingOrClosed)
            return;
        UnregisterConnectionRoute(connection);
        connection.Close();
        _logging.Information("TCP signal link {ConnectionId} closed.", connection.ConnectionId);
    }

    /// <summary>
    /// Drops the link, if any.
    /// </summary>
    public void Close()
    {
        // Takes and clears the field in one atomic step, so of two concurrent callers only one
        // gets the connection.
        var connection = Interlocked.Exchange(ref _connection, null);
        if (connection != null)
            Close(connection);
    }

    public void Dispose() => Close();

    /// <summary>
    /// Bytes read but not yet taken, up to the undecodable limit.
    /// </summary>
    sealed class PendingBytes(int limit)
    {
        /// <summary>
        /// Starts at no more than 64 KiB; FillAsync grows it up to the limit.
        /// </summary>
        byte[] _data = new byte[Math.Min(limit, 65536)];
        int _count;

        public ReadOnlySequence<byte> Sequence => new(_data, 0, _count);

        public async Task<bool> FillAsync(Stream stream, CancellationToken cancellationToken)
        {
            if (_count == _data.Length)
            {
                if (_data.Length >= limit)
                    return false;
                // Doubles when full, capped at the limit: with a limit of 200000 the sizes go
                // 65536, 131072, 200000, and the next fill while full returns false.
                Array.Resize(ref _data, Math.Min(limit, _data.Length * 2));
            }
            var read = await stream.ReadAsync(_data.AsMemory(_count), cancellationToken);
            _count += read;
            return read > 0;
        }

        public void Consume(int count)
        {
            // Moves the unread tail to the front, so Sequence always starts at the next unparsed
            // byte.
            _count -= count;
            Buffer.BlockCopy(_data, count, _data, 0, _count);
        }
    }
}
