/*
 * Provides fixed timeouts, build flags and two values resolved anew on each read from layered
 * sources. The update channel comes from the global command-line option first, then a dot-file
 * under a per-OS root directory, then an environment variable, then the beta and debug flags. The
 * log level uses the same file, environment and flag order without the command-line step. Nothing
 * is cached, so changes to files or environment take effect on the next read.
 */
using Serilog.Events;

namespace TeldeTo.Cloud.Troubleshoot;

internal static class Settings
{
    public enum UpdateChannels
    {
        RELEASE,
        BETA,
        DEV
    }

    public static bool IsBeta { get; set; } = false;

    public static bool IsDebug { get; set; } = false;

    public static TimeSpan HttpDownloadTimeout { get; } = TimeSpan.FromMinutes(15);

    public static TimeSpan HttpRequestTimeout { get; } = TimeSpan.FromSeconds(65);

    public static TimeSpan TerminateAlreadyRunningProcessAfter { get; } = TimeSpan.Zero; // disabled

    public static TimeSpan WaitForAlreadyRunningTimeout { get; } = TimeSpan.Zero; // disabled

    public static TimeSpan WaitForAlreadyRunningTimeoutVariance { get; } = TimeSpan.Zero; // disabled

    /// <summary>
    /// Adds a whole-second random offset in [-v, +v] to the wait timeout, where v is the variance
    /// rounded to seconds. Example: 60 s with a 10 s variance gives 50 to 70 s; with both at zero,
    /// as here, the result is zero.
    /// </summary>
    public static TimeSpan GetWaitForAlreadyRunningTimeoutWithVariance()
    {
        var timeout = WaitForAlreadyRunningTimeout;
        var varianceSeconds = (int)Math.Round(WaitForAlreadyRunningTimeoutVariance.TotalSeconds);
        // Next excludes its upper bound, hence the +1 so that +v itself can be drawn.
        var delta = Random.Shared.Next(-varianceSeconds, varianceSeconds + 1);
        timeout = timeout.Add(TimeSpan.FromSeconds(delta));
        return timeout;
    }

    private static string RootSettingsDirectory
    {
        get
        {
            // The dot-files are looked up under this directory: the filesystem root on Linux and
            // C:\ on Windows. Any other system throws, which propagates out of both properties
            // below.
            if (OperatingSystem.IsLinux()) return "/";
            if (OperatingSystem.IsMacOS()) return "/Library/Application Support";
            if (OperatingSystem.IsWindows()) return "C:\\";
            throw new PlatformNotSupportedException();
        }
    }

    public static UpdateChannels UpdateChannel
    {
        get
        {
            // Global option has highest priority.
            if (Program.GlobalOptions.UpdateChannel is { } updateChannel)
            {
                return updateChannel;
            }

            // 1. Check the file first, this is ideal as it is machine-wide
            var updateChannelFilePath = Path.Join(RootSettingsDirectory, ".teldeto-cloud-update-channel");
            if (File.Exists(updateChannelFilePath)
                && Enum.TryParse(File.ReadAllText(updateChannelFilePath).Trim(), out UpdateChannels fileUpdateChannel))
            {
                return fileUpdateChannel;
            }

            // 2. Default to env
            var envString = Environment.GetEnvironmentVariable("TELDETO_CLOUD_UPDATE_CHANNEL");
            if (Enum.TryParse(envString, out UpdateChannels envUpdateChannel))
            {
                return envUpdateChannel;
            }

            // 3. Use preconditions
            return IsBeta ? (IsDebug ? UpdateChannels.DEV : UpdateChannels.BETA) : (IsDebug ? UpdateChannels.DEV : UpdateChannels.RELEASE);
        }
    }

    public static LogEventLevel LogEventLevel
    {
        get
        {
            var logLevelFilePath = Path.Join(RootSettingsDirectory, ".teldeto-cloud-log-level");
            if (File.Exists(logLevelFilePath)
                && Enum.TryParse(File.ReadAllText(logLevelFilePath).Trim(), out LogEventLevel fileLogEvent))
            {
                return fileLogEvent;
            }

            var envString = Environment.GetEnvironmentVariable("TELDETO_LOG_LEVEL");
            if (Enum.TryParse(envString, out LogEventLevel envLogEvent))
            {
                return envLogEvent;
            }

            // Same fallback shape as the channel: debug builds default to Debug, all others to
            // Information.
            return IsDebug ? LogEventLevel.Debug : LogEventLevel.Information;
        }
    }
}
