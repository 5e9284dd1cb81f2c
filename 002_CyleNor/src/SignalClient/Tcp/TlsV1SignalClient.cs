/*
 * Opens the TLS stream for StreamSignalClient: an IPv4 TCP connection, optionally from a fixed
 * local port, then a TLS client handshake.
 */
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using CyleNor.Signal.Udp.Plumbing;
using CyleNor.SignalClient.Tcp.Plumbing;

namespace CyleNor.SignalClient.Tcp;

/// <summary>
/// Carries the signal datagrams over TLS on TCP, for networks that block UDP. The server certificate is checked
/// against the server's host name.
/// </summary>
public class TlsV1SignalClient : StreamSignalClient
{
    public TlsV1SignalClient(ISignalListener udp, int maxUndecodableBufferSize)
        : base(udp, maxUndecodableBufferSize)
    {
    }

    protected override async Task<(Stream Stream, TcpClient? TcpClient)> OpenAsync(DnsEndPoint signalServerEndPoint, int sourcePort, CancellationToken cancellationToken)
    {
        // NoDelay sends small frames at once instead of holding them for coalescing.
        var tcpClient = new TcpClient(AddressFamily.InterNetwork) { NoDelay = true };
        try
        {
            // A source port of 0 leaves the choice of local port to the system.
            if (sourcePort != 0)
                tcpClient.Client.Bind(new IPEndPoint(IPAddress.Any, sourcePort));
            await tcpClient.ConnectAsync(signalServerEndPoint.Host, signalServerEndPoint.Port, cancellationToken);
            var ssl = new SslStream(tcpClient.GetStream());
            // TargetHost is both the name sent to the server and the name the certificate must
            // match.
            await ssl.AuthenticateAsClientAsync(new SslClientAuthenticationOptions { TargetHost = signalServerEndPoint.Host }, cancellationToken);
            return (ssl, tcpClient);
        }
        catch
        {
            // Releases the socket when connect or handshake fails, then rethrows to the caller.
            tcpClient.Dispose();
            throw;
        }
    }
}
