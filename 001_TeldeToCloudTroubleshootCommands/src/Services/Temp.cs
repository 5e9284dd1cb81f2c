using System.Runtime.InteropServices;
using Serilog;

namespace TeldeTo.Cloud.TroubleshootCommands.Services;

/// <summary>
/// A private folder (owner only) for one run's collected data, and where asked one beside it for another user, deleted on Dispose.
/// </summary>
internal sealed partial class Temp : IDisposable
{
    private static readonly ILogger _logger = Log.ForContext<Temp>();

    private readonly string _userDirectoryPath;

    public Temp(Main.TemporaryWorkspaceHost workspaceHost)
    {
        CreatePrivateDirectory(workspaceHost.RootPath);
        DirectoryPath = Path.Join(workspaceHost.RootPath, $"{Environment.ProcessId}-{Guid.NewGuid():N}");
        CreatePrivateDirectory(DirectoryPath);
        _userDirectoryPath = workspaceHost.RootPath.TrimEnd('/') + "-" + Path.GetFileName(DirectoryPath);
    }

    public string DirectoryPath { get; }

    /// <summary>
    /// A path inside the folder; nothing is created there.
    /// </summary>
    public string GetTempPath(string name) => Path.Join(DirectoryPath, name);

    /// <summary>
    /// Makes the folder for files that a process running as the given user writes itself: beside the workspace root
    /// (which is the owner's only), owned by that user with owner-only access, so that only it (and root) may write there.
    /// </summary>
    public string CreateDirectoryFor(uint userId)
    {
        CreatePrivateDirectory(_userDirectoryPath);
        if (chown(_userDirectoryPath, userId, uint.MaxValue /* group unchanged */) != 0)
            throw new IOException($"Unable to give {_userDirectoryPath} to user {userId}: {Marshal.GetPInvokeErrorMessage(Marshal.GetLastPInvokeError())}");
        return _userDirectoryPath;
    }

    public void Dispose()
    {
        try
        {
            foreach (var path in new[] { DirectoryPath, _userDirectoryPath })
                if (Directory.Exists(path))
                    Directory.Delete(path, recursive: true);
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

    [LibraryImport("libc", SetLastError = true, StringMarshalling = StringMarshalling.Utf8)]
    private static partial int chown(string path, uint owner, uint group);
}
