/*
 * On macOS, detects that the application bundle has gone from /Applications and then runs the
 * updater launcher to uninstall this service. A one-minute check and a one-second check, the
 * latter triggered by changes in /Applications, both run CheckAsync. CheckAsync reuses a
 * remembered bundle path from the store or searches for one, and uninstalls only when none is
 * found. It re-arms the one-minute check in its finally block, so the loop continues after errors.
 * Enable starts the watching; on other systems both the constructor and Enable return early.
 */
using CyriLio.Extensions;
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.OmniStore.Accessors;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Info;
using System.IO;

namespace TeldeTo.Cloud.ClientLibrary.Service;

class UninstallMacOSService : IDisposableSafe
{
    static private Serilog.ILogger _logger = Serilog.Log.ForContext<UninstallMacOSService>();
    private SingleItem<AppLocationInfo> _appLocationInfo;
    private RepeatableAction _checkAction;
    private RepeatableAction _checkSoonAction;
    private FileSystemWatcher _applicationsWatcher;
    private DisposableSafe _disposable;
    private const string ApplicationsPath = "/Applications";
    // Verify this is our application by checking if a specific file/directory exists within the app
    private const string TargetAppPath = "/Contents/MacOS/TeldeTo.Cloud.App";

    public UninstallMacOSService()
    {
        _appLocationInfo = new SingleItem<AppLocationInfo>(Main.Store);
        // Created before the platform check, so DisposeManaged has actions to dispose on every
        // system.
        _checkAction = new(CheckAsync, TimeSpan.FromMinutes(1));
        _checkSoonAction = new(CheckAsync, TimeSpan.FromSeconds(1));
        _disposable = new(this);

        if (!OperatingSystem.IsMacOS())
            return;

        using (Main.Store.UsingLockContext())
        {
            // Creates the stored location record once, under the store lock, so CheckAsync can
            // read Item.Path without a null check.
            if (_appLocationInfo.Item == null)
                _appLocationInfo.Item = new();
        }
    }

    public void Enable()
    {
        if (!OperatingSystem.IsMacOS())
            return;

        _applicationsWatcher = new(ApplicationsPath)
        {
            IncludeSubdirectories = false
        };
        // Only top-level entries of /Applications are watched. Any create, delete or rename
        // schedules the quick check rather than waiting for the one-minute one.
        _applicationsWatcher.Created += (_, _) => _checkSoonAction.CallDelayed();
        _applicationsWatcher.Deleted += (_, _) => _checkSoonAction.CallDelayed();
        _applicationsWatcher.Renamed += (_, _) => _checkSoonAction.CallDelayed();
        _applicationsWatcher.Error += (s, e) =>
        {
            _logger.Warning(e.GetException(), "Error in applications filesystem watcher.");
        };
        _applicationsWatcher.EnableRaisingEvents = true;

        _checkAction.CallThrottled();
    }

    private async Task CheckAsync()
    {
        try
        {
            var appPath = _appLocationInfo.Item.Path;
            // A remembered path that no longer exists is dropped and triggers a fresh search, for
            // example after the bundle was renamed.
            if (appPath != null && !Path.Exists(appPath))
            {
                _logger.Information("Application not found at path: {Path}", appPath);
                appPath = null;
            }

            if (appPath == null)
            {
                appPath = await FindApplicationPathAsync();
                if (appPath != null)
                {
                    _appLocationInfo.Item.Path = appPath;
                    _logger.Information("Found application path: {Path}", appPath);
                }
            }

            if (appPath == null)
            {
                _logger.Information("Application not found.");
                await UninstallAsync();
            }
        }
        catch (Exception ex)
        {
            _logger.Warning(ex, "Error checking for uninstallation.");
        }
        finally
        {
            _checkAction.CallDelayed();        
        }
    }

    private async Task UninstallAsync()
    {
        _logger.Information("Uninstalling...");

        // The launcher sits in the parent of the base directory. Trimming the trailing separator
        // first makes GetDirectoryName go up one level, e.g. /x/app/service/ becomes /x/app.
        var updaterLauncherPath = Path.Join(Path.GetDirectoryName(Path.TrimEndingDirectorySeparator(AppContext.BaseDirectory)), UpdateService.UpdaterLauncherFileName);

        var processResult = await updaterLauncherPath.ExecuteProcessAsync(["--from-service", "uninstall"]);
        if (processResult.ExitCode != (int)UpdateService.UpdaterExitCodes.Uninstalled)
        {
            _logger.Warning("Uninstallation failed with exit code {ExitCode}.", processResult.ExitCode);
        }
        else
        {
            _logger.Information("Uninstallation successful.");
        }

        // Raised after either outcome, success or failure.
        Main.Setup.OnUpdate_Uninstalled(EventArgs.Empty);        
    }

    private async Task<string> FindApplicationPathAsync()
    {
        _logger.Information("Searching for application path...");

        // Enumerate all directories in /Applications
        _logger.Information("Enumerating /Applications...");
        foreach (string directory in Directory.GetDirectories(ApplicationsPath))
        {
            _logger.Information("Checking {directory}...", directory);

            // Probe for a specific file within the directory
            string potentialPath = Path.Join(directory, TargetAppPath);
            _logger.Information("Probing {potentialPath}...", potentialPath);

            if (File.Exists(potentialPath))
            {
                _logger.Information("Found application at {path}.", directory);
                return directory;
            }
            else
            {
                _logger.Information("Application not found at {directory}.", directory);
            }
        }

        _logger.Information("Search complete. Application not found.");
        return null;
    }

    public void Dispose()
    {
        _disposable?.Dispose();
    }
    public void DisposeManaged()
    {
        _applicationsWatcher?.Dispose();
        _checkAction?.Dispose();
        _checkSoonAction?.Dispose();
    }
    public void DisposeNative()
    {
    }
}
