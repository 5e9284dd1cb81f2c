using System.Net;
using CyleNor.Info;
using CyleNor.Info.Packets;
using CyleNor.Signal.Udp;

namespace CyleNor.SignalClient.Udp;

/// <summary>
/// The client side of <see cref="UdpSignal"/>: one server, one key. The key reads the installation id and the
/// tokens from <see cref="Client.Settings"/> each time, so refreshed tokens take effect on the next packet.
/// </summary>
public class UdpV1SignalClient : UdpSignal
{
    public PacketKeyInfo KeyInfo { get; } = new()
    {
        GetInstallationId = () => Client.Settings.InstallationId,
        GetAccessToken = () => Client.Settings.AccessToken,
        GetRefreshToken = () => Client.Settings.RefreshToken,
        // The client holds no user id or token expiry of its own; the server's packets are proven by the token
        // signature, so the key counts as known and unexpired.
        UserId = Guid.Empty,
        AccessTokenExpiresAtUtc = DateTime.MaxValue,
    };

    public IPEndPoint? ServerEndPoint { get; private set; }

    public double ReceivePacketLoss => ReceivePacketLossFor(KeyInfo);

    /// <summary>
    /// Raised on the receiving thread for each new packet from the server.
    /// </summary>
    public event Action<PacketInfo>? PacketReceived;

    public UdpV1SignalClient()
        : base(new IPEndPoint(IPAddress.Any, 0))
    {
    }

    /// <summary>
    /// Starts numbering, the replay window and size probing over for the server at the endpoint.
    /// </summary>
    public void Connect(IPEndPoint serverEndPoint)
    {
        lock (KeyInfo)
            KeyInfo.ClientNewConnection(serverEndPoint);
        ResetSendState();
        ServerEndPoint = serverEndPoint;
    }

    public bool TrySendPacket(PacketInfo packet)
    {
        var serverEndPoint = ServerEndPoint;
        return serverEndPoint != null && TrySendPacket(packet, serverEndPoint, KeyInfo);
    }

    protected override PacketKeyInfo? GetKeyInfo(IPEndPoint endPoint) => endPoint.Equals(ServerEndPoint) ? KeyInfo : null;

    protected override void OnPacketReceived(PacketInfo packet, IPEndPoint endPoint) => PacketReceived?.Invoke(packet);
}
