namespace CyleNor.SignalClient.Settings;

/// <summary>
/// Signal-client settings the application stores between runs (see Callbacks.SignalServer_SavePersistentSettings
/// and SignalServer_LoadPersistentSettings).
/// </summary>
public class PersistentInfo
{
    /// <summary>
    /// Fall back to TCP quickly instead of first waiting on UDP.
    /// </summary>
    public bool PreferQuickTcpFallback { get; set; }
}
