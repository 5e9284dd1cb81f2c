/*
 * Downloads a signed update descriptor for the current update channel and runtime identifier,
 * verifies its signature, parses it and compares its version with the running assembly's version.
 * A newer remote version logs warning lines with the download location and yields UpdateAvailable;
 * otherwise the result is LatestInstalled. Network errors, HTTP status, signature and parse
 * failures propagate as exceptions rather than mapping to a result.
 */
using System.Net.Http.Headers;
using System.Runtime.InteropServices;
using CyriLio.Extensions;
using Serilog;
using TeldeTo.Cloud.Troubleshoot.Extensions;
using TeldeTo.Cloud.Troubleshoot.Info;

namespace TeldeTo.Cloud.Troubleshoot.Services;

internal static class CheckForUpdate
{
    public enum Results
    {
        LatestInstalled,
        UpdateAvailable,
    }

    static readonly ILogger _logger = Log.ForContext(typeof(CheckForUpdate));

    public static async Task<Results> StartAsync(CancellationToken cancellationToken)
    {
        _logger.Information("Checking for updates...");
        var updateInfo = await GetUpdateInfoAsync(cancellationToken);
        var currentVersion = typeof(CheckForUpdate).Assembly.GetName().Version;
        // Equal or older remote versions count as the latest being installed. If the assembly
        // carries no version, currentVersion is null and any parsed version counts as newer.
        if (updateInfo.Version > currentVersion)
        {
            _logger.Warning("");
            _logger.Warning("A newer version of this tool is available ({Version}).", updateInfo.Version);
            _logger.Warning("Download it from: {DownloadUrl}", updateInfo.DownloadUrl);
            _logger.Warning("");
            return Results.UpdateAvailable;
        }

        _logger.Verbose("No update found. (LatestVersion={Version}, CurrentVersion={CurrentVersion})", updateInfo.Version, currentVersion);
        return Results.LatestInstalled;
    }

    static async Task<UpdateInfo> GetUpdateInfoAsync(CancellationToken cancellationToken)
    {
        using var client = new HttpClient();
        var url = $"https://evtanix.download/TeldeToCloud/Troubleshoot/{Settings.UpdateChannel}/TeldeTo.Cloud.Troubleshoot-{Settings.UpdateChannel}-{RuntimeInformation.RuntimeIdentifier}-updateinfo.s.xml";
        // NoCache asks intermediaries for a fresh copy, so a newly published descriptor is seen at
        // once.
        client.DefaultRequestHeaders.CacheControl = new CacheControlHeaderValue { NoCache = true };
        var response = await client.GetAsync(url, cancellationToken.WithTimeout(Settings.HttpDownloadTimeout));
        // Any non-success status throws here, before the body is read or verified.
        response.EnsureSuccessStatusCode();
        var updateInfoStream = await response.Content.ReadAsStreamAsync(cancellationToken.WithTimeout(Settings.HttpDownloadTimeout));
        await using var _ = updateInfoStream;

        // Only the payload between the version header and the signature reaches the XML parser,
        // and only after the signature matches.
        var updateInfoStr = await updateInfoStream.VerifySignatureAndGetTextAsync(cancellationToken: cancellationToken);
        return UpdateInfo.Parse(updateInfoStr);
    }
}
