/*
 * Checks that the host can run the tool and throws on the first unmet requirement. Windows needs
 * build 10.0.14393 or later. Linux and macOS need root, /bin/sh plus a second listed shell, the id
 * command and their service-manager command, and a few system directories. The root check runs id
 * and, when the real user ID is not 0, calls setuid(0) through libc. The static ProcessAsync
 * creates an instance only to carry the cancellation token into the process calls.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using CyriLio.Extensions;
using Serilog;

namespace TeldeTo.Cloud.Troubleshoot.Services;

internal class CheckPrerequisites
{
    static readonly ILogger _logger = Log.ForContext<CheckPrerequisites>();

    /// <summary>
    /// Passed to every external process run, so cancelling stops the id, capsh and shell probes.
    /// </summary>
    readonly CancellationToken _cancellationToken;

    CheckPrerequisites(CancellationToken cancellationToken)
    {
        _cancellationToken = cancellationToken;
    }

    public static async Task ProcessAsync(CancellationToken cancellationToken)
    {
        var instance = new CheckPrerequisites(cancellationToken);
        await instance.StartAsync();
    }

    async Task StartAsync()
    {
        _logger.Information("Checking prerequisites...");
        // Exactly one branch runs; any other system fails with PlatformNotSupportedException.
        if (OperatingSystem.IsWindows())
        {
            await StartWindowsAsync();
        }
        else if (OperatingSystem.IsLinux())
        {
            await StartLinuxAsync();
        }
        else if (OperatingSystem.IsMacOS())
        {
            await StartMacOSAsync();
        }
        else
        {
            throw new PlatformNotSupportedException("Unsupported operating system.");
        }
    }

    async Task StartWindowsAsync()
    {
        // Only the OS build is checked on Windows; the root, file, command and directory checks
        // apply to Linux and macOS only.
        if (!OperatingSystem.IsWindowsVersionAtLeast(10, 0, 14393, 0))
        {
            var version = Environment.OSVersion.Version;
            _logger.Warning("Windows version is {version} (MinimumRequired=10.0.14393).", version);
            throw new PlatformNotSupportedException($"Windows version ({version}) is not supported. Minimum required version is Windows Server 2016 or Windows 10 version 1607 (10.0.14393).");
        }
    }

    [SupportedOSPlatform("linux")]
    async Task StartLinuxAsync()
    {
        // Root is checked before the file checks. Failing it throws a plain Exception rather than
        // PlatformNotSupportedException, so callers can see either type.
        if (!await UnixIsRootAsync())
        {
            _logger.Error("Must be run as root.");
            throw new Exception("Must be run as root. Try again with 'sudo'.");
        }

        await FileMustExistAsync("/bin/sh", "Shell (/bin/sh) not found.");
        await FileMustExistAsync("/sbin/nologin", "Shell (/sbin/nologin) not found.");

        // Commands are resolved by running /bin/sh, which is why the /bin/sh file check has to
        // come first.
        string[] commands = ["id", "systemctl"];
        foreach (var command in commands)
        {
            await UnixCommandMustExistAsync(command);
        }

        string[] requiredDirectories = ["/etc/systemd/system", "/var/lib", "/var/log"];
        foreach (var dir in requiredDirectories)
        {
            await DirectoryMustExistAsync(dir);
        }
    }

    [SupportedOSPlatform("macos")]
    async Task StartMacOSAsync()
    {
        if (!await UnixIsRootAsync())
        {
            _logger.Error("Must be run as root.");
            throw new Exception("Must be run as root. Try again with 'sudo'.");
        }

        await FileMustExistAsync("/bin/sh", "Shell (/bin/sh) not found.");
        await FileMustExistAsync("/usr/bin/false", "Shell (/usr/bin/false) not found.");

        string[] commands = ["id", "launchctl"];
        foreach (var command in commands)
        {
            await UnixCommandMustExistAsync(command);
        }

        string[] requiredDirectories = ["/Library/Application Support", "/Library/Logs"];
        foreach (var dir in requiredDirectories)
        {
            await DirectoryMustExistAsync(dir);
        }
    }

    /// <summary>
    /// A supplied message is used for both the log entry and the exception. Without one, a generic
    /// message naming the file is built; directories and commands follow the same pattern.
    /// </summary>
    async Task FileMustExistAsync(string file, string? errorMessage = null)
    {
        if (!File.Exists(file))
        {
            if (errorMessage is not null)
            {
                _logger.Error(errorMessage);
                throw new PlatformNotSupportedException(errorMessage);
            }

            _logger.Error("File '{file}' was not found.", file);
            throw new PlatformNotSupportedException($"A required file '{file}' was not found.");
        }
    }

    async Task DirectoryMustExistAsync(string directory, string? errorMessage = null)
    {
        if (!Directory.Exists(directory))
        {
            if (errorMessage is not null)
            {
                _logger.Error(errorMessage);
                throw new PlatformNotSupportedException(errorMessage);
            }

            _logger.Error("Directory '{directory}' not found.", directory);
            throw new PlatformNotSupportedException($"A required directory '{directory}' was not found.");
        }
    }

    [SupportedOSPlatform("linux")]
    [SupportedOSPlatform("macos")]
    async Task<bool> UnixIsRootAsync()
    {
        // id -u prints the effective user ID and id -ru prints the real one; both must read 0 for
        // the method to return true.
        var resultEffective = await "id".ExecuteProcessAsync(["-u"], _cancellationToken);
        var resultReal = await "id".ExecuteProcessAsync(["-ru"], _cancellationToken);
        _logger.Debug("id -u: {output}", resultEffective.Output);
        _logger.Debug("id -ru: {output}", resultReal.Output);

        // If the effective UID is 0 but the real UID is not 0, then set the real UID to 0.
        // This is needed for NAS devices that use sudo capabilities.
        if (
            resultReal.ExitCode == 0 &&
            resultReal.Output.Trim() != "0"
        )
        {
            // libc setuid returns 0 on success and -1 on failure. A failure is only logged, and
            // the real ID read again below decides the outcome.
            var result = NativeUnix.setuid(0);
            if (result != 0)
            {
                _logger.Warning("Failed to set real user ID to 0. (Result={result})", result);
            }
            else
            {
                _logger.Information("Real user ID set to 0.");
            }

            // Check again for it to take effect.
            resultReal = await "id".ExecuteProcessAsync(["-ru"], _cancellationToken);
            _logger.Debug("id -ru: {output}", resultReal.Output);
        }

        // Check capabilities, if applicable.
        if (OperatingSystem.IsLinux())
        {
            // capsh output is logged for diagnostics only. Any exception from running it is logged
            // at Debug and swallowed, so it never changes the result.
            try
            {
                var resultCapabilities = await "capsh".ExecuteProcessAsync(["--print"], _cancellationToken);
                _logger.Debug("capsh --print: ({exitCode}) {output}", resultCapabilities.ExitCode, resultCapabilities.Output);
            }
            catch (Exception ex)
            {
                _logger.Debug(ex, "capsh --print failed.");
            }
        }

        // Output is trimmed to drop the trailing newline. Example: id -u prints "0", id -ru prints
        // "1000" and setuid fails, so the re-read still gives 1000 and the result is false.
        return resultEffective.ExitCode == 0 && resultReal.ExitCode == 0 &&
                resultEffective.Output.Trim() == "0" && resultReal.Output.Trim() == "0";
    }

    [SupportedOSPlatform("linux")]
    [SupportedOSPlatform("macos")]
    async Task UnixCommandMustExistAsync(string command, string? errorMessage = null)
    {
        if (!await UnixCommandExistsAsync(command))
        {
            if (errorMessage is not null)
            {
                _logger.Error(errorMessage);
                throw new PlatformNotSupportedException(errorMessage);
            }

            _logger.Error("Command '{command}' not found.", command);
            throw new PlatformNotSupportedException($"A required command '{command}' was not found.");
        }
    }

    [SupportedOSPlatform("linux")]
    [SupportedOSPlatform("macos")]
    async Task<bool> UnixCommandExistsAsync(string command)
    {
        // The command name is passed as positional parameter $1 instead of being spliced into the
        // script, so the shell does not interpret spaces or quotes in it. command -v prints a path
        // or name only when the command resolves.
        var commandResult = await "/bin/sh".ExecuteProcessAsync(["-c", "command -v \"$1\"", "sh", command], _cancellationToken);
        // Only the output is judged and the exit code is ignored; empty or whitespace output means
        // not found.
        return !string.IsNullOrWhiteSpace(commandResult.Output);
    }

    [SupportedOSPlatform("linux")]
    [SupportedOSPlatform("macos")]
    public static class NativeUnix
    {
        [DllImport("libc")]
        public static extern int setuid(uint uid);

        [DllImport("libc")]
        public static extern int seteuid(uint euid);

        [DllImport("libc")]
        public static extern uint getuid();

        [DllImport("libc")]
        public static extern uint geteuid();
    }
}
