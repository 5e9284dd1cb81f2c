using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Channels;

namespace CyleNor.Info
{
    /// <summary>
    /// State kept for one connection: identity, login tokens, packet numbering and packet-size
    /// probing. UpdateFrom overloads copy values in, and the two reset methods restart numbering
    /// and probing.
    /// </summary>
    public class PacketKeyInfo
    {
        /// <summary>
        /// Matches the 64 bits of the ulong PastReceivedPacketIndexes.
        /// </summary>
        public const int PastReceivedPacketIndexesBitCount = 64;
        public const int MtuHeader = 28;
        /// <summary>
        /// 60 + 28 = 88 bytes.
        /// </summary>
        public const int MtuHeaderMaximum = 60 + MtuHeader;
        public const int MtuSafe = 576;

        public Guid AppId;
        public string AppName;
        public string AppVersion;
        Guid? _installationId;
        internal Func<Guid> GetInstallationId;
        /// <summary>
        /// Reading this before it is assigned calls GetInstallationId, which has no default. One of
        /// the two must be set before the first read.
        /// </summary>
        public Guid InstallationId { get => _installationId ?? GetInstallationId(); set => _installationId = value; }
        public Guid? AcceptInstanceId;
        /// <summary>
        /// <para>LIFETIME: Assigned from ths signaling server socket connection (often the same as <see cref="Client.Library.SignalUdpClientSettings.ServerEndPoints"/>).</para>
        /// 
        /// <para>This is the server endpoint that the client should be connecting to in UDP.</para>
        /// </summary>
        public System.Net.IPEndPoint? AcceptEndPoint;
        public Guid? DeviceId;
        public Guid? SiteId;
        public Guid? UserId;
        public long? LastFullDbRefreshTs;

        bool? _isMonitor;
        /// <summary>
        /// The default delegate makes IsMonitor read as false when neither a value nor a delegate
        /// is supplied.
        /// </summary>
        internal Func<bool> GetIsMonitor = delegate { return false; };
        public bool IsMonitor { get => _isMonitor ?? GetIsMonitor(); set => _isMonitor = value; }

        /// <summary>
        /// For both tokens, assigning null does not blank the token. It makes the getter fall back
        /// to the delegate again, or to null if there is no delegate.
        /// </summary>
        string? _refreshToken;
        internal Func<string?>? GetRefreshToken;
        public string? RefreshToken { get => _refreshToken ?? GetRefreshToken?.Invoke(); set => _refreshToken = value; }

        string? _accessToken;
        internal Func<string?>? GetAccessToken;
        public string? AccessToken { get => _accessToken ?? GetAccessToken?.Invoke(); set => _accessToken = value; }

        public DateTime AccessTokenExpiresAtUtc;

        /// <summary>
        /// UpdateFrom(PacketKeyInfo) copies this reference, so both instances lock on the same
        /// object.
        /// </summary>
        public object LastSeenWebLock = new object();
        public DateTime? LastSeenWebUtc;
        public DateTime? LastSeenWebDashboardUtc;
        /// <summary>
        /// <para>LIFETIME: When a <see cref="Packets.ClientHelloPacketInfo"/> is received from a client.</para>
        /// 
        /// <para>This controls <see cref="ForceDisconnect"/>. </para>
        /// </summary>
        public DateTime? LastReceivedHelloUtc;

        /// <summary>
        /// Cleared by ServerResetPacketIndex but not by ClientNewConnection.
        /// </summary>
        public bool WasShutDown;

        /// <summary>
        /// To detect session resumption. Stored as 'NextSentPacketIndex' in the storage.
        /// </summary>
        public ulong LastSentPacketIndex;
        /// <summary>
        /// To detect session resumption. We have gaps because we can have large IPs (44+ = 2 data sets).
        /// Stored as 'NextReceivedPacketIndex' in the storage.
        /// </summary>
        public ulong LastReceivedPacketIndex;
        /// <summary>
        /// This is used in conjection with PastReceivedPacketIndexesBitOffset.
        /// </summary>
        public ulong PastReceivedPacketIndexes;
        /// <summary>
        /// <para>The earliest maximum (IP) packet size that we expect to fit through.</para>
        /// <para>This will grow as we get larger packets through.</para>
        /// </summary>
        public int MaximumPacketSize = 508;

        /// <summary>
        /// This is set to true once we've gotten to a certain limit. Afterward, we just stop sending packets
        /// for what we know won't get through.
        /// </summary>
        public bool CanAutoFragment;

        /// <summary>
        /// This is used to quickly validate <see cref="Packets.SetMtuPacketInfo"/> packets, and make sure that
        /// the client and server are on the same page.
        /// </summary>
        public long SetMtuIndex;

        /// <summary>
        /// This is used to quickly validate <see cref="Packets.MtuProbePacketInfo"/> packets, and make sure that
        /// the client and server are on the same page.
        /// </summary>
        public long MtuProbeIndex;
        /// <summary>
        /// Null until probing fills it, and reset to null by both reset methods. UpdateFrom copies
        /// the reference, so both instances share one dictionary.
        /// </summary>
        public Dictionary<int, bool>? MtuProbes;
        /// <summary>
        /// This is used to quickly validate <see cref="Packets.MtuFragmentationProbePacketInfo"/> packets, and make sure that
        /// the client and server are on the same page.
        /// </summary>
        public long MtuFragmentationProbeIndex;

        /// <summary>
        /// Null means not yet known. ClientNewConnection clears it; ServerResetPacketIndex keeps
        /// it.
        /// </summary>
        public ulong? ProtocolVersion;

        /// <summary>
        /// LIFETIME: Not maintained, used for cache management.
        /// </summary>
        public long LastLookupAtTickCount;
        public LinkedListNode<PacketKeyInfo>? LastLookupNode;
        public bool UserSubscribedOrInTrial;
        /// <summary>
        /// <para>LIFETIME: Cleared by <see cref="ConnectionEstablisherBase.PostProcessNetworkPhase(Info.PacketKeyInfo)">ConnectionEstablisherBase.PostProcessNetworkPhase(PacketKeyInfo)</see>.</para>
        /// 
        /// <para>This is normally set to false until we receive a <see cref="Packets.ClientHelloPacketInfo"/> packet,
        /// in which case we check to see if the <see cref="LastReceivedHelloUtc"/> is extremely late, in which case
        /// we set the <see cref="ForceDisconnect"/> until an even later hello is received from the client.</para>
        /// </summary>
        public bool ForceDisconnect;
        /// <summary>
        /// LIFETIME: Cleared when the next <see cref="ForceDisconnect"/> is set.
        /// </summary>
        public DateTime? ForceDisconnectHelloAfter;

        /// <summary>
        /// Assigning InstallationId here stops GetInstallationId from being consulted. Null tokens
        /// from the app leave the token delegates as the fallback. SiteId and all packet state are
        /// left untouched.
        /// </summary>
        public void UpdateFrom(AppInfo app)
        {
            AppId = app.AppId;
            AppName = app.AppName;
            AppVersion = app.AppVersion;
            InstallationId = app.InstallationId;
            DeviceId = app.DeviceId;
            UserId = app.UserId;
            RefreshToken = app.RefreshToken;
            AccessToken = app.AccessToken;
            AccessTokenExpiresAtUtc = app.AccessTokenExpiresAtUtc;
            LastSeenWebUtc = app.LastSeenWebUtc;
        }

        public record AppInfo(Guid AppId, string AppName, string AppVersion, Guid InstallationId, Guid? DeviceId, Guid? UserId,
            DateTime AccessTokenExpiresAtUtc, DateTime? LastSeenWebUtc, string? AccessToken, string? RefreshToken);

        public void UpdateFrom(UserInfo user)
        {
            UserSubscribedOrInTrial = user.UserSubscribedOrInTrial;
            LastSeenWebDashboardUtc = user.LastSeenWebDashboardUtc;
        }

        public record UserInfo(bool UserSubscribedOrInTrial, DateTime? LastSeenWebDashboardUtc);

        public void UpdateFrom(DeviceInfo device)
        {
            SiteId = device.SiteId;
        }

        public record DeviceInfo(Guid? SiteId);

        /// <summary>
        /// The getters of the source are read here, so values produced by its delegates are stored
        /// as fixed values. Later changes behind those delegates are not seen through the stored
        /// values. AcceptEndPoint, MtuProbes, LastLookupNode and LastSeenWebLock are shared by
        /// reference, not duplicated.
        /// </summary>
        public void UpdateFrom(PacketKeyInfo existing)
        {
            AppId = existing.AppId;
            AppName = existing.AppName;
            AppVersion = existing.AppVersion;
            GetInstallationId = existing.GetInstallationId;
            InstallationId = existing.InstallationId;
            AcceptInstanceId = existing.AcceptInstanceId;
            AcceptEndPoint = existing.AcceptEndPoint;
            DeviceId = existing.DeviceId;
            SiteId = existing.SiteId;
            UserId = existing.UserId;
            LastFullDbRefreshTs = existing.LastFullDbRefreshTs;
            GetIsMonitor = existing.GetIsMonitor;
            IsMonitor = existing.IsMonitor;
            RefreshToken = existing.RefreshToken;
            AccessToken = existing.AccessToken;
            GetAccessToken = existing.GetAccessToken;
            GetRefreshToken = existing.GetRefreshToken;
            AccessTokenExpiresAtUtc = existing.AccessTokenExpiresAtUtc;
            LastSeenWebLock = existing.LastSeenWebLock;
            LastSeenWebUtc = existing.LastSeenWebUtc;
            LastSeenWebDashboardUtc = existing.LastSeenWebDashboardUtc;
            LastReceivedHelloUtc = existing.LastReceivedHelloUtc;
            WasShutDown = existing.WasShutDown;
            LastSentPacketIndex = existing.LastSentPacketIndex;
            LastReceivedPacketIndex = existing.LastReceivedPacketIndex;
            PastReceivedPacketIndexes = existing.PastReceivedPacketIndexes;
            MaximumPacketSize = existing.MaximumPacketSize;
            CanAutoFragment = existing.CanAutoFragment;
            SetMtuIndex = existing.SetMtuIndex;
            MtuProbeIndex = existing.MtuProbeIndex;
            MtuProbes = existing.MtuProbes;
            MtuFragmentationProbeIndex = existing.MtuFragmentationProbeIndex;
            ProtocolVersion = existing.ProtocolVersion;
            LastLookupAtTickCount = existing.LastLookupAtTickCount;
            LastLookupNode = existing.LastLookupNode;
            UserSubscribedOrInTrial = existing.UserSubscribedOrInTrial;
            ForceDisconnect = existing.ForceDisconnect;
            ForceDisconnectHelloAfter = existing.ForceDisconnectHelloAfter;
        }

        /// <summary>
        /// Starts numbering and size probing over for a new server connection and forgets the
        /// protocol version. Identity, tokens and WasShutDown are kept.
        /// </summary>
        public void ClientNewConnection(System.Net.IPEndPoint serverEndPoint)
        {
            LastReceivedPacketIndex = 0;
            PastReceivedPacketIndexes = 0;
            LastSentPacketIndex = 0;
            // Keep this default in step with the field initializer and ServerResetPacketIndex.
            MaximumPacketSize = 508;
            CanAutoFragment = false;
            SetMtuIndex = 0;
            MtuProbeIndex = 0;
            MtuFragmentationProbeIndex = 0;
            MtuProbes = null;
            ProtocolVersion = null;
            AcceptEndPoint = serverEndPoint;
        }

        /// <summary>
        /// Like ClientNewConnection, but it also clears WasShutDown, and it keeps ProtocolVersion
        /// and AcceptEndPoint.
        /// </summary>
        public void ServerResetPacketIndex()
        {
            LastReceivedPacketIndex = 0;
            PastReceivedPacketIndexes = 0;
            LastSentPacketIndex = 0;
            WasShutDown = false;
            MaximumPacketSize = 508;
            CanAutoFragment = false;
            SetMtuIndex = 0;
            MtuProbeIndex = 0;
            MtuFragmentationProbeIndex = 0;
            MtuProbes = null;
        }

    }
}
