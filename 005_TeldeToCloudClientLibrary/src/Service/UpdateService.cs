/*
 * Keeps the application's update process in the shared store. It seeds the update settings, the
 * update state and one update record per release channel, then reruns a check whenever the
 * connection, settings, state or update records change. Each check runs under a lock. It picks the
 * record for the selected channel and compares its latest version with the running assembly's
 * version. It then publishes or clears an update-available tag and honours user cancellation, the
 * retry back-off after errors and the host's request to delay. When an install should go ahead, a
 * per-update job runs an external updater process on a background task, and finishing that job
 * schedules another check.
 */
using CyriLio;
using CyriLio.Extensions;

using BelviRo;
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.OmniStore;
using BelviRo.OmniStore.Accessors;

using Serilog;

using System.Globalization;

using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.Tags;
using TeldeTo.Cloud.ClientLibrary.Info;

namespace TeldeTo.Cloud.ClientLibrary.Service;

/// <summary>
/// Registers a service status record whose IsRunning follows the store synchronization service.
/// Update work starts only after Enable, which seeds the store items and schedules the first check.
/// </summary>
public class UpdateService : IDisposableSafe
{
    /// <summary>
    /// Long back-off, used once LastUpdateErrorCount exceeds RetryInstallationShortRetryCount (see
    /// GetRetryInterval).
    /// </summary>
    static readonly TimeSpan RetryInstallationInterval = TimeSpan.FromMinutes(10);
    /// <summary>
    /// Short back-off after a failed install; on the DEV channel it is 15 seconds instead of 1
    /// minute, so failures are retried faster there.
    /// </summary>
    static readonly TimeSpan RetryInstallationShortInterval = Main.Setup.ReleaseChannel != Setup.ReleaseChannels.DEV ? TimeSpan.FromMinutes(1) : TimeSpan.FromSeconds(15);
    /// <summary>
    /// Errors that still get the short interval. Outside DEV, recorded error counts 1 to 10 wait 1
    /// minute and count 11 onward waits 10 minutes; on DEV, counts up to 40 wait 15 seconds.
    /// </summary>
    static readonly int RetryInstallationShortRetryCount = Main.Setup.ReleaseChannel != Setup.ReleaseChannels.DEV ? 10 : 40;

    static ILogger _logger = Log.ForContext<UpdateService>();

    /// <summary>
    /// Applied to each updater process run through WithTimeout on the cancellation token; a
    /// restarted updater gets its own limit because RunUpdaterAsync applies it again on the
    /// recursive call.
    /// </summary>
    static readonly TimeSpan InstallTimeout = TimeSpan.FromMinutes(15);

    /// <summary>
    /// After the constructor, only IsRunning and RunningStatus change. Check writes RunningStatus
    /// to say why nothing installs or which version was found.
    /// </summary>
    ServiceStatusInfo _serviceStatusInfoSync;

    /// <summary>
    /// Store accessors; Enable subscribes to the Changed events of all of them except the
    /// update-available tag, so a change to the connection, settings, state or update records
    /// reschedules Check.
    /// </summary>
    SingleItem<ConnectInfo> _connectInfo = new SingleItem<ConnectInfo>(Main.Store, false)
    {
    };
    SingleItem<UpdateSettingsInfo> _updateSettingsInfo = new SingleItem<UpdateSettingsInfo>(Main.Store, true)
    {
    };
    SingleItem<UpdateStateInfo> _updateStateInfo = new SingleItem<UpdateStateInfo>(Main.Store, true)
    {
    };
    MultipleItemsEach<UpdateInfo> _updateInfos = new MultipleItemsEach<UpdateInfo>(Main.Store, true, false, null)
    {
    };
    /// <summary>
    /// Exists only while a newer, valid update is known for the selected channel; Check creates or
    /// refreshes it and ClearUpdateAvailable removes it.
    /// </summary>
    SingleItem<UpdateAvailableTag> _updateAvailableTag = new SingleItem<UpdateAvailableTag>(Main.Store, false)
    {
    };

    DisposableSafe _disposableSafe;
    /// <summary>
    /// Both actions run Check: _checkSoon is built with 1000 and _checkLater with 30 * 1000. Check
    /// uses _checkLater when it decides to wait before trying again.
    /// </summary>
    RepeatableAction _checkSoon, _checkLater;

    /// <summary>
    /// _checkLock serializes whole Check runs, while _performUpdateLock only guards swapping
    /// _performUpdateState. Waiting for a cancelled job happens outside that lock.
    /// </summary>
    object _checkLock = new object();
    object _performUpdateLock = new object();

    /// <summary>
    /// The single in-flight update job; it is replaced when a different update starts and cleared
    /// when a check decides no update should run.
    /// </summary>
    PerformUpdateState _performUpdateState;

	/// <summary>
	/// Touches no update items and schedules no checks; that is left to Enable.
	/// </summary>
	internal UpdateService()
	{
        _disposableSafe = new DisposableSafe(this)
        {
        };
        _checkSoon = new RepeatableAction(Check, 1000)
        {
        };
        _checkLater = new RepeatableAction(Check, 30 * 1000)
        {
        };

        _serviceStatusInfoSync = new ServiceStatusInfo()
        {
            Service = ServiceStatusInfo.Services.Update,
        };
        Main.Store.Add(_serviceStatusInfoSync);
        Main.StoreSynchronizationService.Started += StoreSynchronizationService_Started;
        Main.StoreSynchronizationService.Stopped += StoreSynchronizationService_Stopped;
        // Starts as idle and error-free, with IsRunning copied from the synchronization service.
        _serviceStatusInfoSync.IsStarting = false;
        _serviceStatusInfoSync.IsRunning = Main.StoreSynchronizationService.IsStarted;
        _serviceStatusInfoSync.IsErrorStarting = false;
        _serviceStatusInfoSync.IsErrorRunning = false;
        _serviceStatusInfoSync.IsWorking = false;
        _serviceStatusInfoSync.ErrorMessage = null;
        _serviceStatusInfoSync.RunningStatus = null;
    }

    /// <summary>
    /// Both handlers copy the current IsStarted instead of assuming which state the event implies.
    /// </summary>
    void StoreSynchronizationService_Stopped(object sender, EventArgs e)
    {
        _serviceStatusInfoSync.IsRunning = Main.StoreSynchronizationService.IsStarted;
    }
    void StoreSynchronizationService_Started(object sender, EventArgs e)
    {
        _serviceStatusInfoSync.IsRunning = Main.StoreSynchronizationService.IsStarted;
    }

    /// <summary>
    /// Runs under one store lock so seeding, resets and duplicate removal happen together.
    /// Transient state is reset on every Enable, so an in-progress or error state left from an
    /// earlier run cannot hold back installation.
    /// </summary>
    void InitializeStorables()
    {
        using (var store_context = Main.Store.UsingLockContext())
        {
            if (_updateSettingsInfo.Item == null)
            {
                _updateSettingsInfo.Item = new UpdateSettingsInfo()
                {
                    UpdateBehavior = UpdateSettingsInfo.UpdateBehaviors.DownloadAndInstall,
                    ReleaseChannel = Main.Setup.ReleaseChannel.ToString(),
                    AutoTransitionReleaseChannels = false,
                };
            }
            if (_updateStateInfo.Item == null)
            {
                _updateStateInfo.Item = new UpdateStateInfo()
                {
                };
            }
            var updateSettings = _updateSettingsInfo.Item;
            var updateState = _updateStateInfo.Item;
        
            // Clearing the error count and error time means the retry back-off in Check starts
            // fresh after each Enable.
            updateState.UpdatingState = UpdateStateInfo.UpdatingStates.None;
            updateState.DownloadPercent = 0;
            updateState.LastUpdateError = null;
            updateState.LastUpdateErrorTimeUtc = null;
            updateState.LastUpdateErrorCount = 0;
        
            // Stored channel choices are overwritten with the channel the application was set up
            // for, and automatic installations are re-enabled.
            updateSettings.DefaultReleaseChannel = Main.Setup.ReleaseChannel.ToString();
            updateSettings.ReleaseChannel = Main.Setup.ReleaseChannel.ToString();        
            updateSettings.AutoTransitionReleaseChannels = false;
            updateSettings.AllowAutomaticUpdateInstallations = true;
            if (updateSettings.AutoTransitionReleaseChannels && updateSettings.ReleaseChannel != null)
            {
                var compare = UpdateSettingsInfo.ReleaseChannelComparer.Instance.Compare(updateSettings.DefaultReleaseChannel, updateSettings.ReleaseChannel);
                if (compare < 0)
                {
                    updateSettings.ReleaseChannel = updateSettings.DefaultReleaseChannel;
                }
            }
            // Keeps exactly one UpdateInfo per ReleaseChannels value. For example, with two DEV
            // records the second is removed and the first is kept and refreshed; a missing channel
            // gets a new persistent record.
            foreach (UpdateSettingsInfo.ReleaseChannels releaseChannel in Enum.GetValues(typeof(UpdateSettingsInfo.ReleaseChannels)))
            {
                var matching = _updateInfos.Items.Where(ui => ui.ReleaseChannel == releaseChannel.ToString()).ToArray();
                foreach (var remove in matching.Skip(1))
                {
                    Main.Store.Remove(remove);
                }
                var updateInfo = matching.FirstOrDefault();
                if (updateInfo == null)
                {
                    updateInfo = new UpdateInfo()
                    {
                        CurrentVersion = Main.ApplicationAssembly.GetName().Version.ToString(),
                        ReleaseChannel = releaseChannel.ToString(),
                    };
                    Main.Store.AddPersistent(updateInfo);
                }
                // Refreshed on every Enable, so a record kept from earlier reports the version now
                // running.
                updateInfo.CurrentVersion = Main.ApplicationAssembly.GetName().Version.ToString();
                updateInfo.CpuArchitecture = (string)ArchitectureRidInfo.Current;
                updateInfo.CloudHost = "update-server.example";
                // True only for the DEV record, and only when the application itself is set up on
                // the DEV channel.
                updateInfo.IsDev = releaseChannel == UpdateSettingsInfo.ReleaseChannels.DEV && Main.Setup.ReleaseChannel == Setup.ReleaseChannels.DEV;
            }            
            // Removes records whose channel string no longer parses as a ReleaseChannels value;
            // ToArray copies the list first so removals do not disturb the enumeration.
            foreach (var updateInfo in _updateInfos.Items.ToArray())
            {
                if (!Enum.TryParse<UpdateSettingsInfo.ReleaseChannels>(updateInfo.ReleaseChannel, out _))
                {
                    Main.Store.Remove(updateInfo);
                }
            }
        }
    }

    /// <summary>
    /// Returns the record of the selected channel, or null when the settings are missing or no
    /// record matches; it is read under the store lock.
    /// </summary>
    internal UpdateInfo CurrentUpdateInfo
    {
        get
        {
            using (var store_context = Main.Store.UsingLockContext())
            {
                var updateSettings = _updateSettingsInfo.Item;
                if (updateSettings == null)
                {
                    return null;
                }
                return _updateInfos.Items.FirstOrDefault(ui => ui.ReleaseChannel == updateSettings.ReleaseChannel);
            }
        }
    }

    /// <summary>
    /// Can be called repeatedly: each handler is removed before it is added, so it is never
    /// subscribed twice, and the store items are re-seeded every time.
    /// </summary>
    public void Enable()
    {
        InitializeStorables();

        _connectInfo.Changed -= _connectInfo_Changed;
        _connectInfo.Changed += _connectInfo_Changed;

        _updateSettingsInfo.Changed -= _updateSettingsInfo_Changed;
        _updateSettingsInfo.Changed += _updateSettingsInfo_Changed;
        
        _updateStateInfo.Changed -= _updateStateInfo_Changed;
        _updateStateInfo.Changed += _updateStateInfo_Changed;

        _updateInfos.Changed -= _updateInfos_Changed;
        _updateInfos.Changed += _updateInfos_Changed;

        _checkSoon.CallDelayed();
    }

    /// <summary>
    /// The change handlers pass no data; Check reads the current store state itself when it runs.
    /// </summary>
    void _updateInfos_Changed(MultipleItemsEach<UpdateInfo> TheSender, ChangedEventArgs ea)
    {
        _checkSoon.CallDelayed();
    }
    void _updateSettingsInfo_Changed(SingleItem<UpdateSettingsInfo> TheSender, ChangedEventArgs ea)
    {
        _checkSoon.CallDelayed();
    }
    void _updateStateInfo_Changed(SingleItem<UpdateStateInfo> TheSender, ChangedEventArgs ea)
    {
        _checkSoon.CallDelayed();
    }

    void _connectInfo_Changed(SingleItem<ConnectInfo> TheSender, ChangedEventArgs ea)
    {
        _checkSoon.CallDelayed();
    }

    /// <summary>
    /// Walks a chain of conditions under the store lock, and each early return records a status
    /// message. Only when all of them pass does it ask the host whether it is busy, then start or
    /// keep the update job.
    /// </summary>
    void Check()
    {
        lock (_checkLock)
        {
            // Set on every early return so the finally block cancels a running job. It stays false
            // when StartPerformUpdate is reached or an exception escapes, so an in-progress job is
            // then kept.
            bool clear = false;
            var currentVersion = Main.ApplicationAssembly.GetName().Version;
            try
            {
                var nowUtc = DateTime.UtcNow;
                UpdateStateInfo updateState;
                UpdateInfo updateInfo;
                // First, let's see if everything is available.
                using (Main.Store.UsingLockContext())
                {                 
                    // The comparison with false means a missing ConnectInfo does not count as
                    // disconnected; only an explicit IsConnected of false stops here.
                    if (_connectInfo.Item?.IsConnected == false)
                    {
                        ClearUpdateAvailable();
                        clear = true;
                        _serviceStatusInfoSync.RunningStatus = null;
                        return;
                    }
                    var updateSettings = _updateSettingsInfo.Item;
                    if (updateSettings == null)
                    {
                        _logger.Warning("UpdateSettingsInfo not found.");
                        ClearUpdateAvailable();
                        clear = true;
                        _serviceStatusInfoSync.RunningStatus = null;
                        return;
                    }
                    updateState = _updateStateInfo.Item;
                    if (updateState == null)
                    {
                        _logger.Warning("UpdateStateInfo not found.");
                        ClearUpdateAvailable();
                        clear = true;
                        _serviceStatusInfoSync.RunningStatus = null;
                        return;
                    }

                    var selectedReleaseChannel = updateSettings.ReleaseChannel;
                    // A null channel means the user is not subscribed: pending force and cancel
                    // requests are dropped and any running job is stopped.
                    if (selectedReleaseChannel == null)
                    {
                        updateState.ForceDownloadVersion = null;
                        updateState.CancelDownloadVersion = null;
                        clear = true;
                        _serviceStatusInfoSync.RunningStatus = $"Not subscribed to receive updates." + Environment.NewLine + "Automatic updates are disabled.";
                        return;
                    }

                    updateInfo = _updateInfos.Items.FirstOrDefault(u => u.ReleaseChannel == selectedReleaseChannel);
                    if (updateInfo == null)
                    {
                        _logger.Warning("UpdateInfo not found for release channel '{selectedReleaseChannel}'.", selectedReleaseChannel);
                        ClearUpdateAvailable();
                        clear = true;
                        _serviceStatusInfoSync.RunningStatus = null;
                        return;
                    }

                    // Copies the what's-new link into the settings before any version test, so it
                    // is refreshed even when no update follows.
                    updateSettings.WhatsNewUrl = updateInfo.WhatsNewUrl;
                    if (string.IsNullOrWhiteSpace(updateInfo.LatestVersion))
                    {
                        ClearUpdateAvailable();
                        clear = true;
                        _serviceStatusInfoSync.RunningStatus = $"Subscribed to receive updates from \"{updateInfo.CloudHost}\" in the \"{updateInfo.ReleaseChannel}\" channel.";
                        return;
                    }
                    // Version.TryParse needs two to four numeric parts: "2.1" parses, while
                    // "2.1-beta" fails and is logged.
                    if (!Version.TryParse(updateInfo.LatestVersion, out var latestVersion))
                    {
                        _logger.Warning("UpdateInfo LatestVersion is not valid '{latestVersion}'.", updateInfo.LatestVersion);
                        ClearUpdateAvailable();
                        clear = true;
                        _serviceStatusInfoSync.RunningStatus = null;
                        return;
                    }
                    if (latestVersion <= currentVersion)
                    {
                        ClearUpdateAvailable();
                        clear = true;
                        _serviceStatusInfoSync.RunningStatus = $"Subscribed to receive updates from \"{updateInfo.CloudHost}\" in the \"{updateInfo.ReleaseChannel}\" channel.{Environment.NewLine}You have the latest version installed.";
                        return;
                    }
                    _serviceStatusInfoSync.RunningStatus = $"Subscribed to receive updates from \"{updateInfo.CloudHost}\" in the \"{updateInfo.ReleaseChannel}\" channel.{Environment.NewLine}An update was found to version {updateInfo.LatestVersion}.";
                    // An update without a download URL or signature is treated as unusable: the
                    // tag is cleared and any running job is stopped.
                    if (string.IsNullOrEmpty(updateInfo.DownloadUrl) ||
                        string.IsNullOrEmpty(updateInfo.UpdateSignature))
                    {
                        _logger.Warning("UpdateInfo is not valid.");
                        ClearUpdateAvailable();
                        clear = true;
                        return;
                    }

                    // The existing tag is updated in place, so the information log fires only when
                    // the tag first appears.
                    var updateAvailableTag = _updateAvailableTag.Item;
                    if (updateAvailableTag != null)
                    {
                        updateAvailableTag.LatestVersion = updateInfo.LatestVersion;
                        updateAvailableTag.WhatsNewUrl = updateInfo.WhatsNewUrl;
                        updateAvailableTag.RebootRequired = updateInfo.RebootRequired;
                    }
                    else
                    {
                        updateAvailableTag = new UpdateAvailableTag()
                        {
                            LatestVersion = updateInfo.LatestVersion,
                            WhatsNewUrl = updateInfo.WhatsNewUrl,
                            RebootRequired = updateInfo.RebootRequired,
                        };
                        _updateAvailableTag.Item = updateAvailableTag;
                        _logger.Information("Set update available tag. (LatestVersion: {latestVersion}, DownloadUrl: {downloadUrl})", updateInfo.LatestVersion, updateInfo.DownloadUrl);
                    }

                    // The cancel request matches the exact version string. A later LatestVersion
                    // no longer matches it, so cancelling one version does not block newer ones.
                    if (updateState.CancelDownloadVersion == updateInfo.LatestVersion)
                    {
                        _logger.Warning("User canceled update.");
                        clear = true;
                        return;
                    }

                    // Back-off applies only after a recorded UpdateError whose time is in the past
                    // and still within the retry interval. For example, an error at 12:00 with
                    // count 3 outside DEV gives a 1-minute interval: a check at 12:00:30 waits via
                    // _checkLater, while one at 12:01:10 proceeds.
                    if (updateState.UpdatingState == UpdateStateInfo.UpdatingStates.UpdateError &&
                        updateState.LastUpdateErrorTimeUtc != null &&
                        updateState.LastUpdateErrorTimeUtc < nowUtc &&
                        updateState.LastUpdateErrorTimeUtc + GetRetryInterval(updateState) > nowUtc)
                    {
                        _logger.Verbose("Delay install, previous error. (RetryAt={time})", updateState.LastUpdateErrorTimeUtc + GetRetryInterval(updateState));
                        clear = true;
                        _checkLater.CallDelayed();
                        return;
                    }
                }
                // The host callback runs outside the store lock. If it asks to delay, AppBusy is
                // set, any running job is stopped and the check repeats via _checkLater.
                var installingUpdateEventArgs = new Setup.InstallingUpdateEventArgs();                
                Main.Setup.OnUpdate_Installing(installingUpdateEventArgs);
                if (installingUpdateEventArgs.DelayInstallation)
                {
                    _logger.Verbose("Delay install, app busy.");
                    updateState.AppBusy = true;
                    clear = true;
                    _checkLater.CallDelayed();
                    return;
                }
                updateState.AppBusy = false;

                _logger.Verbose("Start update. (DownloadUrl={downloadUrl})", updateInfo.DownloadUrl);
                // If the same update is already running, StartPerformUpdate returns at once, so
                // repeated checks do not restart it.
                StartPerformUpdate(updateInfo);                
            }
            catch (Exception ex)
            {
                // An exception leaves clear false, so an update job that is already running
                // continues.
                _logger.Warning(ex, "Error checking for update.");
            }
            finally
            {
                if (clear)
                {
                    try
                    {
                        _logger.Verbose("Stop download. (DeleteExisting=True, ClearUpdateAvailable=True)");
                        StopPerformUpdate();
                    }
                    catch (Exception ex)
                    {
                        _logger.Warning(ex, "Error stopping download.");
                    }
                }
            }
        }
    }

    /// <summary>
    /// Besides removing the tag, it resets the error count, so the short retry interval applies
    /// again when an update reappears.
    /// </summary>
    void ClearUpdateAvailable()
    {
        using (var store_context = Main.Store.UsingLockContext())
        {
            if (_updateAvailableTag.Item != null)
            {
                _updateAvailableTag.Item = null;
            }
            var updateState = _updateStateInfo.Item;
            if (updateState != null)
            {
                updateState.LastUpdateErrorCount = 0;
            }
        }
    }

    /// <summary>
    /// Swaps the job under _performUpdateLock and cancels the previous one outside it, waiting up
    /// to 60 seconds; if that wait times out, the new job starts anyway. Throws when the state
    /// record is missing, and Check's catch logs that.
    /// </summary>
    private void StartPerformUpdate(UpdateInfo updateInfo)
    {
        var updateState = _updateStateInfo.Item;
        if (updateState == null)
        {
            throw new Exception("UpdateStateInfo not found.");
        }
        PerformUpdateState performUpdateAbort = null;
        PerformUpdateState performUpdate = null;
        lock (_performUpdateLock)
        {
            // Equality comes from UpdateInfoEqualityComparer; an equal record leaves the current
            // job untouched.
            if (_performUpdateState?.IsAlreadyPerformingUpdate(updateInfo) == true)
            {
                return;
            }
            if (_performUpdateState != null)
            {
                performUpdateAbort = _performUpdateState;
                _performUpdateState = null;
            }
            _performUpdateState = performUpdate = new PerformUpdateState(this, updateState, updateInfo);
        }
        if (performUpdateAbort != null && !performUpdateAbort.Cancel(true, TimeSpan.FromSeconds(60)))
        {
            _logger.Warning("Timeout waiting for update to abort. Continuing with update.");
        }
        // Clears the error text and error time so Check's back-off no longer applies to this job;
        // the error count is kept.
        performUpdate.SetState(UpdateStateInfo.UpdatingStates.None, null);
        performUpdate.Start(PerformUpdateAsync);
    }

    private void StopPerformUpdate()
    {
        PerformUpdateState performUpdateState = null;
        lock (_performUpdateLock)
        {
            if (_performUpdateState != null)
            {
                performUpdateState = _performUpdateState;
                _performUpdateState = null;
            }
        }
        if (performUpdateState != null && !performUpdateState.Cancel(true, TimeSpan.FromSeconds(60)))
        {
            _logger.Warning("Timeout waiting for update to abort. Continuing with update.");
        }
    }

    /// <summary>
    /// Runs on the background task, and await using disposes the state on every path, which
    /// schedules another check. Failures become UpdateError through SetState. A cancelled job
    /// records nothing, because SetState ignores writes once cancellation is requested.
    /// </summary>
    async Task PerformUpdateAsync(PerformUpdateState state)
    {
        await using (state)
        {
            try
            {                 
                var cancellationToken = state.PerformUpdateCancellation;

                // Each read draws a new random delay up to the record's DownloadDelay; it is
                // skipped when the user forced this version.
                var delay = state.RandomDownloadDelay;
                if (!state.ForceDownload && delay > TimeSpan.Zero)
                {
                    state.SetState(UpdateStateInfo.UpdatingStates.WaitingToDownload);
                    _logger.Information("Waiting {delay}...", delay);
                    await Task.Delay(delay, cancellationToken);
                }

                // Catches a cancellation that arrived when no delay was awaited.
                cancellationToken.ThrowIfCancellationRequested();

                state.SetState(UpdateStateInfo.UpdatingStates.Installing);
                await RunUpdaterAsync(state, cancellationToken);
                // Success clears the error text and time, and OnUpdate_Installed is raised only
                // after the updater reported Updated.
                state.SetState(UpdateStateInfo.UpdatingStates.None, null);

                Main.Setup.OnUpdate_Installed(EventArgs.Empty);
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Error updating.");
                state.SetState(UpdateStateInfo.UpdatingStates.UpdateError, ex.Message);
            }
        }
    }

    /// <summary>
    /// RunUpdaterAsync looks for this file in the parent of the application base directory: for a
    /// base of "/opt/app/bin/", that is "/opt/app".
    /// </summary>
    internal static string UpdaterLauncherFileName
    {
        get
        {
            if (OperatingSystem.IsWindows())
            {
                return "TeldeTo.Cloud.Updater.exe";
            }
            else
            {
                return "TeldeTo.Cloud.Updater.Elevator";
            }
        }
    }
    /// <summary>
    /// Cast from the updater's exit code: Updated counts as success, UpdaterUpdatedRestart triggers
    /// one more run, and every other value throws.
    /// </summary>
    internal enum UpdaterExitCodes
    {
        /// <summary>
        /// No actions where taken because an update was not found or there is already a new version.
        /// </summary>
        NoActionTaken = 0,
        /// <summary>
        /// An installation completed successfully.
        /// </summary>
        Installed = 1,
        /// <summary>
        /// An update completed successfully.
        /// </summary>
        Updated = 2,
        /// <summary>
        /// An uninstallation completed successfully.
        /// </summary>
        Uninstalled = 3,
        /// <summary>
        /// The updater restarted itself.
        /// </summary>
        UpdaterUpdated = 4,
        /// <summary>
        /// To finish updating, the updater should be restarted.
        /// </summary>
        UpdaterUpdatedRestart = 5,
        /// <summary>
        /// A request was seen to cancel the install or update.
        /// </summary>
        Cancelled = -1,
        /// <summary>
        /// An error occurred while installing or updating.
        /// </summary>
        Error = -2,
        /// <summary>
        /// Another instance is already running.
        /// </summary>
        AlreadyRunning = -3,
    }
    /// <summary>
    /// Example: the first run returns 5, so it runs again with isRestart set. If that run returns 2
    /// the update succeeded, but a second 5 throws, and any code such as 0 or -2 throws too.
    /// </summary>
    async Task RunUpdaterAsync(PerformUpdateState state, CancellationToken cancellationToken, bool isRestart = false)
    {
        var result = await StringProcessExtensions.ExecuteProcessAsync(
            Path.Join(Path.GetDirectoryName(Path.TrimEndingDirectorySeparator(AppContext.BaseDirectory)), UpdaterLauncherFileName),
            [
                "--from-service", "install",
                "--update-updater",
                "--expected-version", state.LatestVersion,
            ],
            cancellationToken.WithTimeout(InstallTimeout));
        if ((UpdaterExitCodes)result.ExitCode == UpdaterExitCodes.UpdaterUpdatedRestart)
        {
            if (isRestart)
            {
                _logger.Warning("Cannot restart updater. Already restarted once.");
                throw new Exception("Cannot restart updater again.");
            }
            _logger.Information("Restarting updater.");
            await RunUpdaterAsync(state, cancellationToken, isRestart: true);
        }
        else if ((UpdaterExitCodes)result.ExitCode != UpdaterExitCodes.Updated)
        {
            _logger.Warning("Updater failed to update. (ExitCode={exitCode})", (UpdaterExitCodes)result.ExitCode);
            throw new Exception("Updater failed to update.");
        }
    }

    /// <summary>
    /// One update job: it owns the cancellation source, the random generator and the background
    /// task, and writes into the UpdateStateInfo shared with other jobs. Writes are skipped once
    /// cancellation is requested, so a cancelled job cannot overwrite its successor's state.
    /// </summary>
    class PerformUpdateState : IAsyncDisposable
    {
        readonly CancellationTokenSource _toUpdateCancellationSource;
        BelviRo.SecureRandom _sRand = new BelviRo.SecureRandom()
        {
        };
        UpdateStateInfo _updateState;
        /// <summary>
        /// Starts as a completed task, so waiting in Cancel returns at once if Start was never
        /// called.
        /// </summary>
        Task _performUpdateTask = Task.CompletedTask;
        UpdateInfo _updateInfo;
        /// <summary>
        /// Null when the record has no DownloadDelay or it does not parse; there is then no
        /// waiting.
        /// </summary>
        TimeSpan? _downloadDelay;
        UpdateService _service;

        public bool ForceDownload
        {
            get
            {
                return _updateState.ForceDownloadVersion == _updateInfo.LatestVersion;
            }
        }
        public string LatestVersion
        {
            get
            {
                return _updateInfo.LatestVersion;
            }
        }
        public TimeSpan RandomDownloadDelay
        {
            get
            {
                if (_downloadDelay == null)
                {
                    return TimeSpan.Zero;
                }
                // Scales the configured delay by _sRand.NextDouble(), drawing a fresh value on
                // each read.
                return TimeSpan.FromMilliseconds(_sRand.NextDouble() * _downloadDelay.Value.TotalMilliseconds);
            }
        }
        public CancellationToken PerformUpdateCancellation
        {
            get
            {
                return _toUpdateCancellationSource.Token;
            }
        }

        /// <summary>
        /// Writes into the shared state immediately and gives it a new temp directory path named by
        /// a GUID. DownloadDelay is parsed with the invariant culture: "01:30:00" gives 90 minutes
        /// and "1.00:00:00" one day.
        /// </summary>
        public PerformUpdateState(UpdateService service, UpdateStateInfo updateState, UpdateInfo toUpdate)
        {
            _toUpdateCancellationSource = new CancellationTokenSource();
            _service = service;
            _updateInfo = toUpdate;
            _updateState = updateState;
            updateState.LastUpdateError = null;
            updateState.DownloadPercent = 0;
            updateState.UpdatingState = UpdateStateInfo.UpdatingStates.WaitingToDownload;
            updateState.TempDirectory = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            if (toUpdate.DownloadDelay != null && TimeSpan.TryParse(toUpdate.DownloadDelay, CultureInfo.InvariantCulture, out var downloadDelay))
            {
                _downloadDelay = downloadDelay;
            }
        }

        public void Start(Func<PerformUpdateState, Task> work)
        {
            // Because the token goes to Task.Run, a job cancelled before it starts never runs its
            // work, and the task ends canceled; Cancel's wait handles that through its
            // AggregateException catch.
            _performUpdateTask = Task.Run(() => work(this), PerformUpdateCancellation);
        }

        /// <summary>
        /// This overload leaves the error text, time and count unchanged.
        /// </summary>
        public void SetState(UpdateStateInfo.UpdatingStates state)
        {
            if (PerformUpdateCancellation.IsCancellationRequested)
            {
                return;
            }
            using (Main.Store.UsingLockContext())
            {
                _updateState.DownloadPercent = 0;
                _updateState.UpdatingState = state;
            }
        }
        /// <summary>
        /// A non-null error stamps the time and increments the count, so a third failure gives a
        /// count of 3; a null error clears the time but keeps the count.
        /// </summary>
        public void SetState(UpdateStateInfo.UpdatingStates state, string lastUpdateError)
        {
            if (PerformUpdateCancellation.IsCancellationRequested)
            {
                return;
            }
            using (Main.Store.UsingLockContext())
            {
                _updateState.DownloadPercent = 0;
                _updateState.UpdatingState = state;
                _updateState.LastUpdateError = lastUpdateError;
                if (lastUpdateError != null)
                {
                    _updateState.LastUpdateErrorTimeUtc = DateTime.UtcNow;
                    _updateState.LastUpdateErrorCount++;
                }
                else
                {
                    _updateState.LastUpdateErrorTimeUtc = null;
                }
            }
        }
        public void SetProgress(double percent)
        {
            if (PerformUpdateCancellation.IsCancellationRequested)
            {
                return;
            }
            _updateState.DownloadPercent = percent;
        }

        /// <summary>
        /// Returns false only when a timed wait expires; every other outcome, including errors
        /// while cancelling or waiting, returns true.
        /// </summary>
        public bool Cancel(bool wait, TimeSpan? waitTimeout = null)
        {
            try
            {
                _toUpdateCancellationSource.Cancel();
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Unable to cancel update.");
                return true;
            }
            if (wait)
            {
                try
                {
                    if (waitTimeout != null)
                    {
                        return _performUpdateTask.Wait(waitTimeout.Value);
                    }
                    else
                    {
                        _performUpdateTask.Wait();
                    }
                }
                catch (AggregateException ex) when (ex.InnerException is TaskCanceledException)
                {
                    _logger.Information("Unable to wait for update to cancel. Already canceled.");
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Unable to wait for update to cancel.");
                }
            }
            return true;
        }

        public bool IsAlreadyPerformingUpdate(UpdateInfo updateInfo)
        {
            return UpdateInfo.UpdateInfoEqualityComparer.Instance.Equals(_updateInfo, updateInfo);
        }

        /// <summary>
        /// UpdateError is kept so Check's back-off can see it, and any other state is reset to
        /// None. The reset does not check cancellation, and a check is requested afterwards.
        /// </summary>
        public async ValueTask DisposeAsync()
        {
            using (Main.Store.UsingLockContext())
            {
                if (_updateState.UpdatingState != UpdateStateInfo.UpdatingStates.UpdateError)
                {
                    _updateState.UpdatingState = UpdateStateInfo.UpdatingStates.None;
                    _updateState.DownloadPercent = 0;
                }
            }
            await DisposeResourceAsync(_sRand);
            _service._checkSoon.CallThrottled();
        }

        /// <summary>
        /// Prefers asynchronous disposal when the resource supports it.
        /// </summary>
        internal static async ValueTask DisposeResourceAsync(IDisposable resource)
        {
            if (resource is IAsyncDisposable asyncDisposable)
            {
                await asyncDisposable.DisposeAsync();
            }
            else
            {
                resource.Dispose();
            }
        }
    }

    /// <summary>
    /// For example, outside DEV an error count of 10 gives 1 minute and 11 gives 10 minutes.
    /// </summary>
    private TimeSpan GetRetryInterval(UpdateStateInfo updateStateInfo)
    {
        if (updateStateInfo.LastUpdateErrorCount <= RetryInstallationShortRetryCount)
        {
            return RetryInstallationShortInterval;
        }
        return RetryInstallationInterval;
    }

    #region IDisposable Support
    /// <summary>
    /// Unhooks the synchronization events and disposes both check actions so no further checks are
    /// scheduled.
    /// </summary>
    public void DisposeManaged()
    {
        Main.StoreSynchronizationService.Started -= StoreSynchronizationService_Started;
        Main.StoreSynchronizationService.Stopped -= StoreSynchronizationService_Stopped;

        _checkLater.Dispose();
        _checkSoon.Dispose();
    }
    public void DisposeNative()
    {

    }
    /// <summary>
    /// Disposal goes through the DisposableSafe built with this instance in the constructor.
    /// </summary>
    public void Dispose()
    {
        _disposableSafe.Dispose();
    }
    #endregion
}
