using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using CyleNor.Signal.Udp.Plumbing;
using CyleNor.SignalClient.Tcp.Plumbing;

namespace CyleNor.SignalClient.Tcp;

/// <summary>
/// Carries the signal datagrams in binary WebSocket messages over HTTPS, for networks that only let web traffic
/// out. The frames form one byte stream across messages. The source port is chosen by the system.
/// </summary>
public class WebsocketV1SignalClient : StreamSignalClient
{
    public WebsocketV1SignalClient(ISignalListener udp, int maxUndecodableBufferSize)
        : base(udp, maxUndecodableBufferSize)
    {
    }

    protected override async Task<(Stream Stream, TcpClient? TcpClient)> OpenAsync(DnsEndPoint signalServerEndPoint, int sourcePort, CancellationToken cancellationToken)
    {
        var webSocket = new ClientWebSocket();
        try
        {
            await webSocket.ConnectAsync(new Uri($"wss://{signalServerEndPoint.Host}:{signalServerEndPoint.Port}/"), cancellationToken);
            return (WebSocketStream.Create(webSocket, WebSocketMessageType.Binary, ownsWebSocket: true), null);
        }
        catch
        {
            webSocket.Dispose();
            throw;
        }
    }
}
