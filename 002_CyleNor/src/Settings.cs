using System.Net;
using CyleNor.SignalClient.Settings;

namespace CyleNor;

/// <summary>
/// What the signal client reads when it starts and connects (the <see cref="Client.Settings"/> field). The
/// application fills the tokens and the installation id before <see cref="Client.Start"/>; the tokens are read
/// again on each packet, so a refreshed token is used at once.
/// </summary>
public class Settings
{
    /// <summary>
    /// Loaded through Callbacks.SignalServer_LoadPersistentSettings on start, saved on each connection.
    /// </summary>
    public PersistentInfo Persistent = new();

    /// <summary>
    /// Skips the probing of larger packet sizes once connected over UDP; packets then keep the safe size.
    /// </summary>
    public bool NoProbeMtu;

    public string? AccessToken;
    public string? RefreshToken;
    public Guid InstallationId;

    /// <summary>
    /// Tried in order until one answers. The release channel setup replaces these.
    /// </summary>
    public DnsEndPoint[] SignalServerHosts = [new DnsEndPoint("live.signal.example", 34160)];
}
