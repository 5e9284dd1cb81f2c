/*
 * Chooses the web host, which serves as the OAuth issuer and the base of the terms links, and the
 * API host from an environment override or the configured update channel. Both properties evaluate
 * the switch again on every access.
 */
using System;
using Settings = TeldeTo.Cloud.TroubleshootCommands.Main.Settings;

namespace TeldeTo.Cloud.TroubleshootCommands.Api.Plumbing;

internal static class Naming
{
    /// <summary>
    /// The TELDETO_CLOUD_HOST variable overrides the update channel, case-insensitively and
    /// ignoring spaces; an unknown value falls back to the channel.
    /// </summary>
    public static string Host => (Environment.GetEnvironmentVariable("TELDETO_CLOUD_HOST") ?? "").Trim().ToLowerInvariant() switch
    {
        "local" => "local.service.example",
        "beta" => "beta.service.example",
        "dev" => "dev.service.example",
        _ => Settings.UpdateChannel switch
        {
            Settings.UpdateChannels.BETA => "beta.service.example",
            Settings.UpdateChannels.DEV => "dev.service.example",
            _ => "service.example"
        }
    };

    /// <summary>
    /// Follows Host case for case but returns API host names, and only the local case adds an
    /// explicit port. OAuth2 reads Host once in its static constructor, so a later change to the
    /// variable moves ApiHost but not the issuer.
    /// </summary>
    public static string ApiHost => (Environment.GetEnvironmentVariable("TELDETO_CLOUD_HOST") ?? "").Trim().ToLowerInvariant() switch
    {
        "local" => "local.service.example:4443",
        "beta" => "api-beta.service.example",
        "dev" => "api-dev.service.example",
        _ => Settings.UpdateChannel switch
        {
            Settings.UpdateChannels.BETA => "api-beta.service.example",
            Settings.UpdateChannels.DEV => "api-dev.service.example",
            _ => "api.service.example"
        }
    };
}
