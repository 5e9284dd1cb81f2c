/*
 * Turns a connection-token file dropped into a platform-specific folder into a linked computer. A
 * FileSystemWatcher on that folder and a first call from the constructor both go through
 * _connectSoon to reach PerformConnect. ProcessConnectionToken reads the file, hands its text to a
 * callback and then deletes it. The callback parses the text, calls Security.LinkComputer and
 * writes the result into the shared ConnectInfo and SecretInfo store items and the Connect
 * ServiceStatusInfo. The constructor depends on ConnectService having already added that status
 * object to Main.Store.
 */
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.OmniStore.Accessors;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;
using Serilog;
using System;
using System.IO;
using System.Linq;
using System.Security;

#nullable enable

namespace TeldeTo.Cloud.ClientLibrary.Service
{
    internal class AutoConnectService : IDisposableSafe
    {
        readonly DisposableSafe _disposableSafe;
        ServiceStatusInfo _serviceStatusInfoSync;
        SingleItem<ConnectInfo> _connectInfo;
        SingleItem<InstallationIdInfo> _installationIdInfo;
        SingleItem<SecretInfo> _secretInfo;
        FileSystemWatcher _fsWatcher;
        RepeatableAction _connectSoon;

        static ILogger _trace = Log.ForContext<AutoConnectService>();

        /// <summary>
        /// The folder is the same one the watcher observes and the one the token path is built
        /// from. Linux and macOS use fixed system paths; any other OS uses the application's base
        /// directory.
        /// </summary>
        private static string MonitorPath
        {
            get
            {
                if (OperatingSystem.IsLinux())
                    return "/var/lib/TeldeTo.Cloud.Service";

                if (OperatingSystem.IsMacOS())
                    return "/Library/Application Support/TeldeTo.Cloud.Service";

                return AppContext.BaseDirectory;
            }
        }

        /// <summary>
        /// The store items are created before the watcher starts, because a watcher event can call
        /// PerformConnect, which reads them.
        /// </summary>
        public AutoConnectService()
        {
            // Single throws if Main.Store holds no Connect status object or more than one.
            // ConnectService's constructor is what adds it, so that constructor must have run
            // first.
            _serviceStatusInfoSync = Main.Store.GetObjects<ServiceStatusInfo>().Single(s => s.Service == ServiceStatusInfo.Services.Connect);
            _connectSoon = new RepeatableAction(PerformConnect, 500);
            _connectInfo = new SingleItem<ConnectInfo>(Main.Store);
            _connectInfo.Item.Reset();
            _installationIdInfo = new SingleItem<InstallationIdInfo>(Main.Store);
            _secretInfo = new SingleItem<SecretInfo>(Main.Store);

            _disposableSafe = new(this);

            // The filter is the exact file name, so only this one file in MonitorPath raises
            // events.
            _fsWatcher = new FileSystemWatcher(MonitorPath, "TeldeToCloudConnectionToken");
            _fsWatcher.Created += _fsWatcher_Created;
            _fsWatcher.Changed += _fsWatcher_Changed;
            _fsWatcher.EnableRaisingEvents = true;

            // Covers a token file that was already present before the watcher started, since no
            // Created or Changed event is raised for it.
            _connectSoon.CallThrottled();
        }

        /// <summary>
        /// Runs processAction on the trimmed-or-not file text only when the file exists and holds
        /// something other than whitespace. A missing file and a blank file both return without
        /// deleting anything, so a blank file stays in place. When the action runs, the file is
        /// deleted afterwards, whether the action returns early or throws.
        /// </summary>
        private void ProcessConnectionToken(Action<string /* connectionToken */> processAction)
        {
            var path = Path.Combine(MonitorPath, "TeldeToCloudConnectionToken");
            if (!File.Exists(path))
            {
                _trace.Verbose("No connection token");
                return;
            }

            var connectionToken = File.ReadAllText(path);
            if (string.IsNullOrWhiteSpace(connectionToken))
            {
                _trace.Verbose("Connection token empty");
                return;
            }

            try
            {
                processAction(connectionToken);
            }
            finally
            {
                _trace.Verbose("Deleting connection token");
                File.Delete(path);
            }
        }

        private void PerformConnect()
        {
            _trace.Verbose("Performing connect...");

            try
            {
                ProcessConnectionToken(connectionString =>
                {
                    // An existing connection wins over a new token, but the token file is still
                    // deleted by ProcessConnectionToken.
                    if (_connectInfo.Item.IsConnected)
                    {
                        _trace.Verbose("Already connected");
                        return;
                    }

                    string connectionToken;
                    string? siteId;

                    // Check if the string starts with '~'
                    if (connectionString.StartsWith("~"))
                    {
                        // Remove the '~' and split by '|'
                        var encodedString = connectionString.Substring(1);
                        // For "~1|abc|site7" the parts are "1", "abc" and "site7", giving token
                        // "abc" and site id "site7". Parts after the third are ignored.
                        var parts = encodedString.Split('|');

                        // Fewer than three parts, or a version other than 1, abandons the attempt
                        // silently; the file is still deleted.
                        if (parts.Length < 3)
                            return;

                        if (!int.TryParse(parts[0], out int connectionVersion) || connectionVersion != 1)
                            return;

                        connectionToken = parts[1];
                        siteId = parts[2];
                    }
                    else
                    {
                        // Text without the leading '~' is used whole as the token, with no site
                        // id.
                        connectionToken = connectionString;
                        siteId = null;
                    }

                    // Marks the attempt in the shared ConnectInfo; the finally block below clears
                    // it on every path, including the early returns.
                    _connectInfo.Item.IsAutoConnecting = true;

                    var security = new Security();
                    var deviceName = Environment.MachineName;
                    var linkComputerInfo = new LinkComputerInfo
                    {
                        InstallationId = _installationIdInfo.Item.InstallationId,
                        AppName = Main.ApplicationAssembly.GetName().Name,
                        AppVersion = Main.ApplicationAssembly.GetName().Version?.ToString(),
                        DeviceName = deviceName,

                        ConnectionToken = connectionToken,

                        SiteId = siteId,

                        Computer = ComputerInfo.Create()
                    };
                    // Unlike ConnectService, this request carries the connection token and
                    // optional site id from the file.
                    var linkComputerReturnInfo = security.LinkComputer(linkComputerInfo);

                    _connectInfo.Item.Connected = new(deviceName, linkComputerReturnInfo.UserName, linkComputerReturnInfo.UserId);

                    // Only the protected refresh token from the link result is kept. The access
                    // token and its expiry and issue time are cleared before Main.TokenService is
                    // told about the new connection.
                    _secretInfo.Item.AccessTokenProtected = null;
                    _secretInfo.Item.RefreshTokenProtected = SecretInfo.Protect(linkComputerReturnInfo.RefreshToken);
                    _secretInfo.Item.ExpiresIn = TimeSpan.Zero;
                    _secretInfo.Item.IssuedAtUtc = default;

                    Main.TokenService.Connected();

                    _serviceStatusInfoSync.SetRunningStatus(linkComputerReturnInfo.UserName!, $"User name: {linkComputerReturnInfo.UserName}", true);

                    _trace.Information("Connected successfully.");
                });
            }
            catch (SecurityException)
            {
                _trace.Information("Connection unauthorized to service.");
                return;
            }
            catch (Exception ex)
            {
                _trace.Warning(ex, "Error connecting.");
                // Any other failure is rethrown to _connectSoon's caller after logging.
                throw;
            }
            finally
            {
                _connectInfo.Item.IsAutoConnecting = false;
            }

        }

        /// <summary>
        /// A rewrite of the file and a new file both lead to the same delayed PerformConnect call.
        /// </summary>
        private void _fsWatcher_Changed(object sender, FileSystemEventArgs e)
        {
            _connectSoon.CallDelayed();
        }

        private void _fsWatcher_Created(object sender, FileSystemEventArgs e)
        {
            _connectSoon.CallDelayed();
        }

        #region Protected methods and overrides

        public void Dispose()
        {
            _disposableSafe.Dispose();
        }

        /// <summary>
        /// Unhooks the handlers before disposing the watcher so no further events reach this
        /// instance.
        /// </summary>
        public void DisposeManaged()
        {
            _fsWatcher.Created -= _fsWatcher_Created;
            _fsWatcher.Changed -= _fsWatcher_Changed;
            _fsWatcher.Dispose();
        }

        public void DisposeNative()
        {
        }

        #endregion
    }
}
