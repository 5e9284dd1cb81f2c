using Serilog;

namespace TeldeTo.Cloud.TroubleshootCommands.Services;

/// <summary>
/// A private folder (owner only) for one run's collected data, deleted on Dispose.
/// </summary>
internal sealed class Temp : IDisposable
{
    private static readonly ILogger _logger = Log.ForContext<Temp>();

    public Temp(Main.TemporaryWorkspaceHost workspaceHost)
    {
        CreatePrivateDirectory(workspaceHost.RootPath);
        DirectoryPath = Path.Join(workspaceHost.RootPath, $"{Environment.ProcessId}-{Guid.NewGuid():N}");
        CreatePrivateDirectory(DirectoryPath);
    }

    public string DirectoryPath { get; }

    /// <summary>
    /// A path inside the folder; nothing is created there.
    /// </summary>
    public string GetTempPath(string name) => Path.Join(DirectoryPath, name);

    public void Dispose()
    {
        try
        {
            if (Directory.Exists(DirectoryPath))
                Directory.Delete(DirectoryPath, recursive: true);
        }
        catch (Exception ex)
        {
            _logger.Warning(ex, "Unable to delete the temporary folder {Path}.", DirectoryPath);
        }
    }

    private static void CreatePrivateDirectory(string path)
    {
        if (OperatingSystem.IsWindows())
            Directory.CreateDirectory(path);
        else
            Directory.CreateDirectory(path, UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
    }
}
