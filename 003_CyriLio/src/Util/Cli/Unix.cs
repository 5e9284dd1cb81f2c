/*
 * Checks for root privileges and for available commands on Linux and macOS by running utilities
 * through StringProcessExtensions.ExecuteProcessAsync, and declares libc user-ID bindings.
 * UnixIsRootAsync reads the effective and real user IDs from id, tries setuid(0) when the real ID
 * is not 0, logs capabilities on Linux, and reports root only when both IDs are 0.
 */
using CyriLio.Extensions;
using Serilog;

namespace CyriLio.Util.Cli;

public static class Unix
{
    private static ILogger _logger = Log.ForContext(typeof(Unix));

    [System.Runtime.Versioning.SupportedOSPlatform("linux")]
    [System.Runtime.Versioning.SupportedOSPlatform("macos")]
    public static async Task<bool> UnixIsRootAsync(CancellationToken cancellationToken = default)
    {
        var resultEffective = await StringProcessExtensions.ExecuteProcessAsync("id", ["-u"], cancellationToken);
        var resultReal = await StringProcessExtensions.ExecuteProcessAsync("id", ["-ru"], cancellationToken);

        _logger.Debug("id -u: {output}", resultEffective.Output);
        _logger.Debug("id -ru: {output}", resultReal.Output);

        // Under POSIX, setuid(0) succeeds only for a privileged process, so a process with
        // effective root but a different real ID can become fully root here.
        if (resultReal.ExitCode == 0 && resultReal.Output.Trim() != "0")
        {
            var setRealResult = NativeUnix.setuid(0);

            if (setRealResult != 0)
            {
                _logger.Warning("Failed to set real user ID to 0. (Result={result})", setRealResult);
            }
            else
            {
                _logger.Information("Real user ID set to 0.");
            }

            // The real ID is read again so that the result reflects a successful setuid.
            resultReal = await StringProcessExtensions.ExecuteProcessAsync("id", ["-ru"], cancellationToken);
            _logger.Debug("id -ru: {output}", resultReal.Output);
        }

        if (OperatingSystem.IsLinux())
        {
            try
            {
                // The capsh output is only logged for diagnostics; any exception from running it
                // is logged and ignored.
                var capshResult =
                    await StringProcessExtensions.ExecuteProcessAsync("capsh", ["--print"], cancellationToken);

                _logger.Debug("capsh --print: ({exitCode}) {output}", capshResult.ExitCode, capshResult.Output);
            }
            catch (Exception e)
            {
                _logger.Debug(e, "capsh --print failed.");
            }
        }

        // True only when both id calls exited with 0 and both printed 0 after trimming.
        return (resultEffective.ExitCode == 0 && resultReal.ExitCode == 0 &&
                resultEffective.Output.Trim() == "0" &&
                resultReal.Output.Trim() == "0");
    }

    [System.Runtime.Versioning.SupportedOSPlatform("linux")]
    [System.Runtime.Versioning.SupportedOSPlatform("macos")]
    public static async Task UnixCommandMustExistAsync(
        string command, string? errorMessage = null)
    {
        // errorMessage, when given, replaces the default message in both the log entry and the
        // exception.
        if (!await UnixCommandExistsAsync(command))
        {
            if (errorMessage != null)
            {
                _logger.Error(errorMessage);
                throw new PlatformNotSupportedException(errorMessage);
            }

            _logger.Error("Command '{command}' not found.", command);
            throw new PlatformNotSupportedException($"A required command '{command}' was not found.");
        }
    }

    [System.Runtime.Versioning.SupportedOSPlatform("linux")]
    [System.Runtime.Versioning.SupportedOSPlatform("macos")]
    public static async Task<bool> UnixCommandExistsAsync(
        string command,
        CancellationToken cancellationToken = default)
    {
        // The command name is passed to sh as positional parameter $1 rather than spliced into the
        // script, so it is not parsed as shell syntax. Any non-blank output from command -v counts
        // as found, and the exit code is not checked.
        var executeResult =
            await StringProcessExtensions.ExecuteProcessAsync("/bin/sh", ["-c", "command -v \"$1\"", "sh", command],
                cancellationToken);

        return !string.IsNullOrWhiteSpace(executeResult.Output);
    }

    [System.Runtime.Versioning.SupportedOSPlatform("linux")]
    [System.Runtime.Versioning.SupportedOSPlatform("macos")]
    public static class NativeUnix
    {
        /// <summary>
        /// Direct libc calls. setuid and seteuid return 0 on success and -1 on failure.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("libc")]
        public static extern int setuid(uint uid);

        [System.Runtime.InteropServices.DllImport("libc")]
        public static extern int seteuid(uint euid);

        [System.Runtime.InteropServices.DllImport("libc")]
        public static extern uint getuid();

        [System.Runtime.InteropServices.DllImport("libc")]
        public static extern uint geteuid();
    }
}
