namespace TeldeTo.Cloud.Troubleshoot;

internal static class Directories
{
    /// <summary>
    /// The name of the directory where logs should be placed under the main logging directory.
    /// </summary>
    public const string LogsDirectoryName = "TeldeTo.Cloud.Logs";

    /// <summary>
    /// Cached after the first read; null means not yet computed, and the instance is kept even if
    /// creating the directory failed.
    /// </summary>
    private static DirectoryInfo? LoggingDirectoryValue = null;
    /// <summary>
    /// The directory where logs should be placed. 
    /// This is 'LogsDirectoryName' under the platform's main logging directory.
    /// 
    /// MacOS:   /Library/Application Support/TeldeTo.Cloud.Logs
    /// Linux:   /var/log/TeldeTo.Cloud.Logs
    /// Windows: [Drive]:\ProgramData\TeldeTo.Cloud.Logs
    /// </summary>
    public static DirectoryInfo LoggingDirectory
    {
        get
        {
            if (LoggingDirectoryValue == null)
            {
                string logsPath = GetLogsPath();

                if (OperatingSystem.IsWindows())
                {
                    LoggingDirectoryValue = new DirectoryInfo(Path.Combine(logsPath, LogsDirectoryName));
                }
                else if (OperatingSystem.IsMacOS())
                {
                    LoggingDirectoryValue = new DirectoryInfo(Path.Combine(logsPath, LogsDirectoryName));
                }
                else if (OperatingSystem.IsLinux())
                {
                    LoggingDirectoryValue = new DirectoryInfo(Path.Combine(logsPath, LogsDirectoryName));
                }
                else
                {
                    // Any other platform fails on first access, before logging exists.
                    throw new PlatformNotSupportedException();
                }

                // A failed create is only printed to the console; the path is still returned, so
                // later writes to it fail instead of this getter.
                if (!LoggingDirectoryValue.Exists)
                {
                    try
                    {
                        LoggingDirectoryValue.Create();
                    }
                    catch (Exception ex)
                    {
                        // Because logging isn't working yet, we'll just write to the console.
                        Console.WriteLine($"Error creating logging directory '{LoggingDirectoryValue.FullName}': {ex}");
                    }
                }
            }

            return LoggingDirectoryValue;
        }
    }

    private static string GetProgramDataPath()
    {
        // Machine-wide locations are used on Linux and macOS instead of the per-user folder .NET
        // would report.
        if (OperatingSystem.IsLinux())
        {
            // Dotnet on Linux has it's own home directory:
            // "~/.local/share/TeldeTo.Cloud"
            // Which is not actually a real location that programs expect/use.
            return "/var/lib";
        }
        
        if (OperatingSystem.IsMacOS())
        {
            // Dotnet on Mac has it's own home directory:
            // "/Users/USERNAME/.local/share/TeldeTo.Cloud"
            // which is also not a real location that programs expect/use.
            // Original path: '/Library/Application\ Support/'
            return "/Library/Application Support";
        }

        if (OperatingSystem.IsWindows())
        {
            // CommonApplicationData is machine-wide, so all users share one log location.
            return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        }

        throw new PlatformNotSupportedException();
    }

    /// <summary>
    /// Linux logs go under /var/log, not the /var/lib data root; macOS and Windows put logs under
    /// their program data root, e.g. C:\ProgramData becomes C:\ProgramData\TeldeTo.Cloud.Logs.
    /// </summary>
    private static string GetLogsPath()
    {
        if (OperatingSystem.IsLinux())
            return "/var/log";
        else if (OperatingSystem.IsMacOS())
            return GetProgramDataPath();
        else if (OperatingSystem.IsWindows())
            return GetProgramDataPath();
        throw new PlatformNotSupportedException();
    }

    /// <summary>
    /// The name of the settings directory.
    /// For the moment this also happens to be the program's name.
    /// </summary>
    public static readonly string SettingsDirectoryName = Program.ProcessName;
}
