/*
 * Keeps the computer linked to the cloud account when no token file is involved. It creates and
 * registers the Connect ServiceStatusInfo that AutoConnectService later looks up. At start it
 * sends a Hello for an already-connected computer and then evaluates ConnectInfo.IsConnecting.
 * Check runs again, throttled, on every ConnectInfo change. While connecting is started, a
 * one-shot two-second timer calls PerformConnect, which calls LinkComputer, and the timer re-arms
 * after each attempt. Authorization refusals and other errors are written to ConnectInfo's
 * connecting state and the status object. _isStarted, the timer and the state changes in Start and
 * Stop are guarded by _lock.
 */
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.OmniStore.Accessors;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;
using Serilog;
using System;
using System.Diagnostics;
using System.Net.Http;
using System.Security;
using System.Threading;
using System.Timers;
using System.Linq;

#nullable enable

namespace TeldeTo.Cloud.ClientLibrary.Service
{
    internal class ConnectService : IDisposableSafe
    {
        readonly DisposableSafe _disposableSafe;
        ServiceStatusInfo _serviceStatusInfoSync;
        SingleItem<ConnectInfo> _connectInfo;
        SingleItem<InstallationIdInfo> _installationIdInfo;
        SingleItem<SecretInfo> _secretInfo;
        System.Timers.Timer _timer;
        bool _isStarted;
        RepeatableAction _checkSoon;
        object _lock = new();

        #region Main

        static ILogger _trace = Log.ForContext<ConnectService>();

        /// <summary>
        /// Status flags give outside observers the start-up outcome: IsStarting during
        /// construction, then IsRunning, or IsErrorStarting with the message if anything throws.
        /// The exception is rethrown.
        /// </summary>
        public ConnectService()
        {
            _disposableSafe = new(this);

            _serviceStatusInfoSync = new ServiceStatusInfo
            {
                Service = ServiceStatusInfo.Services.Connect
            };
            Main.Store.Add(_serviceStatusInfoSync);
            _serviceStatusInfoSync.IsStarting = true;
            try
            {
                // Handed to the ConnectInfo Changed handler, so bursts of store changes call Check
                // through this RepeatableAction instead of directly.
                _checkSoon = new RepeatableAction(Check, 100);

                // AutoReset is off; _timer_Elapsed re-arms the timer itself only while started, so
                // attempts never overlap.
                _timer = new System.Timers.Timer(TimeSpan.FromSeconds(2).TotalMilliseconds);
                _timer.Elapsed += _timer_Elapsed;
                _timer.AutoReset = false;

                _connectInfo = new SingleItem<ConnectInfo>(Main.Store);
                _connectInfo.Changed += _connectInfo_Changed;
                // The Changed handler is attached before Reset, so the reset can already queue a
                // Check through _checkSoon.
                _connectInfo.Item.Reset();

                _installationIdInfo = new SingleItem<InstallationIdInfo>(Main.Store);
                _secretInfo = new SingleItem<SecretInfo>(Main.Store);

                // Hello runs before Check, so a stored connection can be confirmed and refreshed
                // before connecting is started or stopped.
                Hello();

                Check();

                _serviceStatusInfoSync.IsRunning = true;
            }
            catch (Exception ex)
            {
                _serviceStatusInfoSync.ErrorMessage = ex.Message;
                _serviceStatusInfoSync.IsErrorStarting = true;
                throw;
            }
            finally
            {
                _serviceStatusInfoSync.IsStarting = false;
            }
        }

        /// <summary>
        /// Runs on a timer thread. PerformConnect's rethrown errors are logged here so the finally
        /// block always runs.
        /// </summary>
        private void _timer_Elapsed(object? sender, ElapsedEventArgs e)
        {
            try
            {
                PerformConnect();
            }
            catch (Exception ex)
            {
                _trace.Warning(ex, "Error connecting to service.");
            }
            finally
            {
                lock (_lock)
                {
                    // While started, the timer fires again about two seconds after each attempt
                    // ends. Once stopped, the connecting state and status are reset to idle.
                    if (_isStarted)
                        _timer.Start();
                    else
                    {
                        _connectInfo.Item.ConnectingState = ConnectInfo.ConnectingStates.None;
                        _connectInfo.Item.ConnectingErrorMessage = null;

                        _serviceStatusInfoSync.SetRunningStatus("Waiting to connect...", true);
                    }
                }
            }
        }

        /// <summary>
        /// Connection state is checked and moved from None to Connecting inside the store's lock
        /// context. The network call happens after that context is released.
        /// </summary>
        private void PerformConnect()
        {
            _trace.Verbose("Performing connect...");

            try
            {
                using (var ctx = Main.Store.UsingLockContext())
                {
                    if (_connectInfo.Item.IsConnected)
                    {
                        _trace.Verbose("Already connected");
                        return;
                    }

                    if (_connectInfo.Item.ConnectingState == ConnectInfo.ConnectingStates.None)
                    {
                        _connectInfo.Item.ConnectingState = ConnectInfo.ConnectingStates.Connecting;
                        _connectInfo.Item.IsStoreInitialSynchronization = false;

                        _serviceStatusInfoSync.SetRunningStatus("Connecting...", true);
                    }
                }

                var security = new Security();
                var deviceName = Environment.MachineName;
                // No connection token or site id is sent here, unlike AutoConnectService.
                var linkComputerInfo = new LinkComputerInfo
                {
                    InstallationId = _installationIdInfo.Item.InstallationId,
                    AppName = Main.ApplicationAssembly.GetName().Name,
                    AppVersion = Main.ApplicationAssembly.GetName().Version?.ToString(),
                    DeviceName = deviceName,

                    Computer = ComputerInfo.Create()
                };
                var linkComputerReturnInfo = security.LinkComputer(linkComputerInfo);

                _connectInfo.Item.Connected = new(deviceName, linkComputerReturnInfo.UserName, linkComputerReturnInfo.UserId);

                // Same token handling as in AutoConnectService: only the new protected refresh
                // token is kept, and the access token and its timing are cleared before
                // TokenService is told.
                _secretInfo.Item.AccessTokenProtected = null;
                _secretInfo.Item.RefreshTokenProtected = SecretInfo.Protect(linkComputerReturnInfo.RefreshToken);
                _secretInfo.Item.ExpiresIn = TimeSpan.Zero;
                _secretInfo.Item.IssuedAtUtc = default;

                Main.TokenService.Connected();

                _serviceStatusInfoSync.SetRunningStatus(linkComputerReturnInfo.UserName!, $"User name: {linkComputerReturnInfo.UserName}", true);

                _trace.Information("Connected successfully.");
            }
            catch (SecurityException)
            {
                _trace.Information("Connection unauthorized to service. Waiting for user to log in...");

                _connectInfo.Item.ConnectingState = ConnectInfo.ConnectingStates.WaitingForAuthorization;
                _connectInfo.Item.ConnectingErrorMessage = null;

                _serviceStatusInfoSync.SetRunningStatus("Waiting for user to log in...", true);
            }
            catch (Exception ex)
            {
                _connectInfo.Item.ConnectingState = ConnectInfo.ConnectingStates.Error;
                _connectInfo.Item.ConnectingErrorMessage = ex.Message;

                _serviceStatusInfoSync.SetErrorRunning(ex, ServiceStatusInfo.ErrorTypes.Nonspecific);
                throw;
            }
        }

        /// <summary>
        /// ConnectInfo.IsConnecting is the only input deciding whether the retry timer runs. Start
        /// and Stop each return early if already in the requested state.
        /// </summary>
        void Check()
        {
            lock (_lock)
            {
                _trace.Verbose("Checking connection (IsConnecting={isConnecting})", _connectInfo.Item.IsConnecting);
                if (_connectInfo.Item.IsConnecting)
                    Start();
                else
                    Stop();
            }
        }

        /// <summary>
        /// Starts the timer and resets ConnectInfo to a fresh connecting state, clearing
        /// IsConnected and the initial store synchronization flag.
        /// </summary>
        void Start()
        {
            lock (_lock)
            {
                if (_isStarted)
                    return;

                _trace.Information("Starting connecting...");

                _timer.Start();
                _connectInfo.Item.ConnectingState = ConnectInfo.ConnectingStates.Connecting;
                _connectInfo.Item.ConnectingErrorMessage = null;
                _connectInfo.Item.IsConnected = false;
                _connectInfo.Item.IsStoreInitialSynchronization = false;

                _serviceStatusInfoSync.SetRunningStatus("Connecting...", true);

                _isStarted = true;
            }
        }

        /// <summary>
        /// Stops only the timer and the connecting state; IsConnected is left unchanged.
        /// </summary>
        void Stop()
        {
            lock (_lock)
            {
                if (!_isStarted)
                    return;

                _trace.Information("Stopping connecting");

                _timer.Stop();
                _connectInfo.Item.ConnectingState = ConnectInfo.ConnectingStates.None;
                _connectInfo.Item.ConnectingErrorMessage = null;
                _isStarted = false;
            }
        }

        /// <summary>
        /// Every ConnectInfo change, including those made by this class, leads to a throttled
        /// Check.
        /// </summary>
        private void _connectInfo_Changed(SingleItem<ConnectInfo> TheSender, ChangedEventArgs ea)
        {
            _checkSoon.CallThrottled();
        }

        /// <summary>
        /// Does nothing unless ConnectInfo already says connected. With a positive WaitForInternet
        /// it keeps retrying once a second until that time has passed. An authorization or HTTP
        /// protocol error ends the loop at once, since those show the service was reached.
        /// </summary>
        private void Hello()
        {
            if (!_connectInfo.Item.IsConnected)
                return;

            if (Main.Setup.WaitForInternet > TimeSpan.Zero)
            {
                var sw = Stopwatch.StartNew();
                while (sw.Elapsed < Main.Setup.WaitForInternet)
                {
                    try
                    {
                        _trace.Verbose("Sending hello...");
                        SendHello();
                    }
                    catch (SecurityException)
                    {
                        // Do nothing - we may not be logged in at this time...
                    }
                    catch (HttpProtocolException ex)
                    {
                        _trace.Warning(ex, "Unable to send Hello. ({message})");
                    }
                    catch (Exception ex)
                    {
                        _trace.Information("Waiting for Internet connection... ({message})", ex.Message);
                        Thread.Sleep(1000);
                        continue;
                    }
                    // Reached after a successful Hello or after an authorization or HTTP protocol
                    // error; only other exceptions continue the loop.
                    break;
                }
            }
            else
            {
                // Without a wait period, one attempt is made and any failure is only logged.
                try
                {
                    _trace.Verbose("Sending hello...");
                    SendHello();
                }
                catch (Exception ex)
                {
                    _trace.Warning(ex, "Unable to send Hello.");
                }
            }
        }

        /// <summary>
        /// Reads everything it needs from Main.Store, so it can be called without an instance. It
        /// throws if no InstallationIdInfo exists, before any request is sent.
        /// </summary>
        public static void SendHello()
        {
            var app = new App();

            _trace.Verbose("Getting OS version...");

            var installationIdInfo = Main.Store.GetFirstObject<InstallationIdInfo>();
            if (installationIdInfo == null)
                throw new Exception("Cannot send Hello, Installation ID not found.");

            var deviceName = Environment.MachineName;

            _trace.Verbose("Sending Hello API...");

            var helloReturnInfo = app.Hello(new Api.Info.App.HelloInfo
            {
                InstallationId = installationIdInfo.InstallationId,
                AppName = Main.ApplicationAssembly.GetName().Name,
                AppVersion = Main.ApplicationAssembly.GetName().Version?.ToString(),
                DeviceName = deviceName,
                Computer = ComputerInfo.Create()
            });

            var connectInfo = Main.Store.GetFirstObject<ConnectInfo>();

            // Each of these writes is skipped when the store has no ConnectInfo or no Connect
            // status object. The features list is set regardless.
            connectInfo?.Connected = new(deviceName, helloReturnInfo.UserName, helloReturnInfo.UserId);

            Api.Naming.Features = helloReturnInfo.Features;

            var serviceStatusInfoSync = Main.Store.GetObjects<ServiceStatusInfo>().FirstOrDefault(s => s.Service == ServiceStatusInfo.Services.Connect);
            serviceStatusInfoSync?.SetRunningStatus(helloReturnInfo.UserName!, $"User name: {helloReturnInfo.UserName}", true);
        }

        #endregion

        #region Protected methods and overrides

        public void Dispose()
        {
            _disposableSafe.Dispose();
        }

        /// <summary>
        /// Done under _lock so the timer cannot be re-armed by _timer_Elapsed while it is being
        /// disposed.
        /// </summary>
        public void DisposeManaged()
        {
            lock (_lock)
            {
                _timer.Elapsed -= _timer_Elapsed;
                _timer.Dispose();

                _connectInfo.Changed -= _connectInfo_Changed;
            }
        }

        public void DisposeNative()
        {
        }

        #endregion
    }
}
