/*
 * Keeps the local Main.Store in step with the cloud and the signal connection, and starts or stops
 * that work as the connect info's IsConnected flag changes. Enable, connect info changes (unless
 * the last start failed) and the retry actions all lead to Check, which holds _lock and either
 * stops the service and clears the cloud lookup or starts it. Start hooks the store's synchronous
 * item events through PreStartService. StartService then runs the initial sync, creates the
 * change-tracking actions, arms the valid-for timer and starts the signal client, and StopService
 * undoes these steps. Two ServiceStatusInfo items in the store report the starting, running and
 * error states, and two counters feed the running status text.
 */
using CyriLio.Util.Threading;
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.Extensions;
using BelviRo.Messaging;
using BelviRo.OmniStore;
using BelviRo.OmniStore.Accessors;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Timers;
using Timer = System.Timers.Timer;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
    public partial class StoreSynchronizationService : IDisposableSafe
    {
        private DisposableSafe _disposableSafe;

        #region Variables

        /// <summary>
        /// Store item whose IsConnected flag tells Check whether the service should run. A
        /// successful Start also clears its IsStoreInitialSynchronization flag.
        /// </summary>
        private SingleItem<Comm.Info.ConnectInfo> _connectInfo = new SingleItem<Comm.Info.ConnectInfo>(Main.Store, false);
        /// <summary>
        /// Supplies the installation id given to the signal client in StartService. Guid.Empty is
        /// used when there is no item.
        /// </summary>
        private SingleItem<Comm.Info.InstallationIdInfo> _installationIdInfo = new SingleItem<Comm.Info.InstallationIdInfo>(Main.Store, false);

        // Sync
        private Comm.Info.ServiceStatusInfo _serviceStatusInfoSync;
        // Signal
        private Comm.Info.ServiceStatusInfo _serviceStatusInfoSignal;
        /// <summary>
        /// Cleared in the constructor and in Check whenever the connection is found to be down.
        /// </summary>
        private CloudStoreSynchronizationLookup _cloudStoreSync;
        private bool _isEnabled;
        private RepeatableAction _checkSoon;
        /// <summary>
        /// When set, the next Check in the connected state clears it, stops the running service and
        /// starts it again.
        /// </summary>
        private bool _restart;
        private bool _isStarted;
        /// <summary>
        /// Set when the last Start failed. While it is true, connect info changes are ignored and
        /// only the retry actions call Check. A successful Start or a Stop resets it.
        /// </summary>
        private bool _isStartError;
        /// <summary>
        /// True once the store event handlers are hooked, so Start skips PreStartService when the
        /// constructor already ran it.
        /// </summary>
        private bool _isPreStarted;
        /// <summary>
        /// Calls Check two minutes after a failed start. _startRetryNow does the same after two
        /// seconds.
        /// </summary>
        private RepeatableAction _startRetry;
        private RepeatableAction _startRetryNow;
        private object _statisticsLock = new object();

        /// <summary>
        /// Start's catch block compares against this time to choose fast retries soon after
        /// construction.
        /// </summary>
        private DateTime _createdAtUtc = DateTime.UtcNow;

        private Settings Settings => (Settings)Main.Setup.StoreSynchronization;

        /// <summary>
        /// Builds a new settings object on each read. TypeNameHandling.All writes .NET type names
        /// into the JSON, so objects can be read back as their concrete types; the two custom
        /// converters are also applied.
        /// </summary>
        private JsonSerializerSettings JsonSerializerSettings => new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.All,
            Converters = { new BinaryStringToUInt64Converter(), new UInt32Converter() }
        };

        /// <summary>
        /// Guards _isEnabled, _isStarted, _isStartError, _isPreStarted and _restart, and makes
        /// Check, Start and Stop run one at a time.
        /// </summary>
        private object _lock = new object();

        #region Change Tracking

        /// <summary>
        /// Guards the pending change collections, which StopService clears together while holding
        /// it.
        /// </summary>
        private object _changeTrackingLock = new object();
        private LinkedList<StoreChange> _sortedStoreChanges = new LinkedList<StoreChange>();
        private Dictionary<Guid, StoreChange> _storeChanges = new Dictionary<Guid, StoreChange>();
        private Dictionary<Guid, DateTime> _storeChangeLastSyncUtc = new Dictionary<Guid, DateTime>();
        private Queue<Guid> _parentStoreChanges = new Queue<Guid>();
        readonly ThreadState<bool> _changeTrackingSuspendedState = new ThreadState<bool>();
        readonly ThreadState<bool> _forceRemoveFromCloudState = new ThreadState<bool>();
        RepeatableAction _changeTracking;
        RepeatableAction _changeTrackingSlow;
        bool _forceValidFor;
        HashAlgorithm _addedOrChangedHash = SHA1.Create();
        ConcurrentDictionary<string, string> _addedOrChangedSet = new ConcurrentDictionary<string, string>();
        /// <summary>
        /// Becomes one-shot once StartService sets AutoReset to false, and is started again on each
        /// StartService.
        /// </summary>
        Timer _validForTimer = new Timer(ValidForCheckIntervalMs);

        #endregion

        #region Fully Started

        object _cloudSyncLock = new object();
        private bool _isFullyStarted;

        #endregion

        #region Signal/SeenOnWeb

        private object _signalConnectedLock = new object();
        private bool _signalConnected;
        /// <summary>
        /// 1 * 1000 * 60 ms is 60,000 ms, which is one minute.
        /// </summary>
        private const int SeenOnWebAfterStartMS = 1 * 1000 * 60;
        private object _seenOnWebLock = new object();
        private bool _lastSeenOnWeb;

        #endregion

        #region Error tracking

        Exception _errorRunningValidFor;
        Exception _errorRunningChangeTracking;

        #endregion

        /// <summary>
        /// Keys are held weakly: an entry does not keep its storable alive and goes away when the
        /// storable is collected.
        /// </summary>
        private ConditionalWeakTable<IStorable, object> _ignoredLocalStorables = new ConditionalWeakTable<IStorable, object>();

        #endregion

        #region Constructor

        public StoreSynchronizationService()
        {
            _disposableSafe = new DisposableSafe(this);

            // Runs Check with a 100 ms setting. Enable and connect info changes trigger it through
            // CallThrottled.
            _checkSoon = new RepeatableAction(Check, 100);

            _startRetry = new RepeatableAction(Check, 2 * 60 * 1000, 2 * 60 * 1000);
            _startRetryNow = new RepeatableAction(Check, 2 * 1000, 2 * 1000);

            _cloudStoreSync = new CloudStoreSynchronizationLookup(Main.Store);

            //
            // Sync
            //

            // Add status info
            _serviceStatusInfoSync = new Comm.Info.ServiceStatusInfo { Service = Comm.Info.ServiceStatusInfo.Services.SettingsSynchronization };

            // Both status items are added to the store before their flags are reset, so the values
            // below are written to the stored instances.
            Main.Store.Add(_serviceStatusInfoSync);

            _serviceStatusInfoSync.IsStarting = false;
            _serviceStatusInfoSync.IsRunning = false;
            _serviceStatusInfoSync.IsErrorStarting = false;
            _serviceStatusInfoSync.IsErrorRunning = false;
            _serviceStatusInfoSync.IsWorking = false;
            _serviceStatusInfoSync.ErrorMessage = null;
            _serviceStatusInfoSync.RunningStatus = null;

            //
            // Signal
            //

            // Add status info.
            _serviceStatusInfoSignal = new Comm.Info.ServiceStatusInfo { Service = Comm.Info.ServiceStatusInfo.Services.Signal };

            Main.Store.Add(_serviceStatusInfoSignal);

            _serviceStatusInfoSignal.IsStarting = false;
            _serviceStatusInfoSignal.IsRunning = false;
            _serviceStatusInfoSignal.IsErrorStarting = false;
            _serviceStatusInfoSignal.IsErrorRunning = false;
            _serviceStatusInfoSignal.IsWorking = false;
            _serviceStatusInfoSignal.ErrorMessage = null;
            _serviceStatusInfoSignal.RunningStatus = null;

            // Attempt early initialization.
            lock (_lock)
            {
                // When already connected, the store events are hooked during construction and the
                // flag is recorded so Start does not hook them again. When not connected, the
                // cloud lookup is cleared instead. A failure is only logged and leaves
                // _isPreStarted false, so Start tries again.
                try
                {
                    if (_connectInfo.Item?.IsConnected ?? false)
                    {
                        PreStartService();
                        _isPreStarted = true;
                    }
                    else
                        _cloudStoreSync.ClearAll();
                }
                catch (Exception e)
                {
                    _trace.Warning(e, "Error pre-starting service.");
                }
            }
        }

        #endregion

        #region Enable/Disable

        /// <summary>
        /// A second call returns at once, so the Changed handler is subscribed only once. With
        /// isSynchronous the first Check runs on the caller's thread inside _lock; otherwise it is
        /// queued through _checkSoon.
        /// </summary>
        public void Enable(bool isSynchronous)
        {
            lock (_lock)
            {
                if (_isEnabled)
                    return;

                // SingleItem is already thread safe here, so we just use the _lock for this method.
                _connectInfo.Changed += _connectInfo_Changed;

                _isEnabled = true;

                if (isSynchronous)
                    Check(true);
                else
                    _checkSoon.CallThrottled();
            }
        }

        public event EventHandler Started;
        /// <summary>
        /// Fires on stop service.
        /// </summary>
        public event EventHandler Stopped;

        /// <summary>
        /// Reads IsConnected from the current connect info, not the _isEnabled flag that Enable
        /// sets.
        /// </summary>
        public bool IsEnabled
        {
            get
            {
                return _connectInfo.Item.IsConnected;
            }
        }

        /// <summary>
        /// Set when IsFullyStarted becomes true and set to null by Start and Stop, so it measures
        /// the time since the service last became fully started.
        /// </summary>
        public Stopwatch StartedAt { get; private set; }

        #endregion

        #region Start/Stop

        public bool IsStarted
        {
            get
            {
                lock (_lock)
                    return _isStarted;
            }
        }

        /// <summary>
        /// Used by the RepeatableAction instances, so these calls are always asynchronous.
        /// </summary>
        void Check()
        {
            Check(false);
        }

        /// <summary>
        /// When disconnected, stops the service and clears the cloud lookup. When connected with a
        /// restart pending, stops the service and then starts it. Otherwise calls Start, which
        /// returns at once if the service is already started.
        /// </summary>
        void Check(bool isSynchronous)
        {
            lock (_lock)
            {
                if (!(_connectInfo.Item?.IsConnected ?? false))
                {
                    Stop();

                    _cloudStoreSync.ClearAll();
                }
                else
                {
                    if (_restart)
                    {
                        _restart = false;

                        Stop();
                    }

                    Start(isSynchronous);
                }
            }
        }

        /// <summary>
        /// The early return for a service that is already started also skips the Started event
        /// below.
        /// </summary>
        void Start(bool isSynchronous)
        {
            lock (_lock)
            {
                if (_isStarted)
                    return;

                try
                {
                    IsFullyStarted = false;
                    StartedAt = null;

                    _serviceStatusInfoSync.IsStarting = true;
                    _serviceStatusInfoSync.IsRunning = false;
                    _serviceStatusInfoSync.IsErrorStarting = false;
                    _serviceStatusInfoSync.IsErrorRunning = false;
                    _serviceStatusInfoSync.ErrorMessage = null;

                    _serviceStatusInfoSignal.IsStarting = true;
                    _serviceStatusInfoSignal.IsRunning = false;

                    // Stop clears this flag, so a restart hooks the events again. PreStartService
                    // removes each handler before adding it, so only one subscription remains.
                    if (!_isPreStarted)
                    {
                        PreStartService();
                        _isPreStarted = true;
                    }

                    StartService(isSynchronous);

                    _isStarted = true;
                    _isStartError = false;
                }
                catch (Exception e)
                {
                    try
                    {
                        _serviceStatusInfoSync.IsErrorStarting = true;
                        _serviceStatusInfoSync.ErrorType = e.GetServiceStatusErrorType();
                        _serviceStatusInfoSync.ErrorMessage = e.Message;

                        _serviceStatusInfoSignal.IsStarting = false;
                        _serviceStatusInfoSignal.IsRunning = false;
                    }
                    catch { }

                    _trace.Warning(e, "Error starting service.");

                    // The failure is also reported through the app error API. Any error from that
                    // report is swallowed, so the retry below is still scheduled.
                    try { var app = new Api.App(); app.Error("StoreSynchronizationService.Start", e); }
                    catch { }

                    _isStartError = true;

                    var now = DateTime.UtcNow;
                    // Example: if FastStartRetryInterval is longer than 30 seconds, a failure 30
                    // seconds after construction retries after 2 s, and a later failure waits 2
                    // min. A clock that has moved back before _createdAtUtc also takes the slow
                    // path.
                    if (now < _createdAtUtc || now - _createdAtUtc > FastStartRetryInterval)
                        _startRetry.CallDelayed();
                    else
                        _startRetryNow.CallDelayed();
                }
                finally
                {
                    try
                    {
                        _serviceStatusInfoSync.IsStarting = false;

                        // After a failed start the sync status stays not running and the connect
                        // info flag is left as it was.
                        if (!_isStartError)
                        {
                            _serviceStatusInfoSync.IsRunning = true;
                            _connectInfo.Item.IsStoreInitialSynchronization = false;
                        }
                    }
                    catch { }
                }
            }

            // IsStarted takes _lock again. The event is raised outside the lock, so handlers run
            // without holding it, and only when the start succeeded.
            if (this.IsStarted)
                this.Started?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Clears the start error and pre-start flags even when the service is not started, then
        /// returns early without raising Stopped. For a started service, errors from StopService
        /// are logged and _isStarted is still cleared, so Stopped is raised.
        /// </summary>
        void Stop()
        {
            lock (_lock)
            {
                try
                {
                    IsFullyStarted = false;
                    StartedAt = null;

                    _isStartError = false;

                    if (_isPreStarted)
                        _isPreStarted = false;

                    if (!_isStarted)
                        return;

                    _serviceStatusInfoSync.IsStarting = false;
                    _serviceStatusInfoSync.IsRunning = false;
                    _serviceStatusInfoSync.IsErrorStarting = false;
                    _serviceStatusInfoSync.IsErrorRunning = false;
                    _serviceStatusInfoSync.IsWorking = false;
                    _serviceStatusInfoSync.ErrorMessage = null;

                    StopService();
                }
                catch (Exception e)
                {
                    _trace.Warning(e, "Error stopping service.");
                }

                _isStarted = false;
            }

            this.Stopped?.Invoke(this, new EventArgs());
        }

        private void _connectInfo_Changed(SingleItem<Comm.Info.ConnectInfo> TheSender, ChangedEventArgs ea)
        {
            // While a start error stands, changes are dropped. The retry actions scheduled in
            // Start's catch block are what call Check again.
            if (_isStartError)
            {
                // _isStartError might be our fault, see Start() above
                return;
            }

            _checkSoon.CallThrottled();
        }

        /// <summary>
        /// Each handler is removed before it is added, so repeated calls leave one subscription per
        /// event. Both steps happen inside the store's lock context.
        /// </summary>
        void PreStartService()
        {
            using (Main.Store.UsingLockContext())
            {
                Main.Store.ItemAdded_Synchronous -= Store_ItemAdded_Synchronous;
                Main.Store.ItemChanged_Synchronous -= Store_ItemChanged_Synchronous;
                Main.Store.ItemRemoving_Synchronous -= Store_ItemRemoving_Synchronous;

                Main.Store.ItemAdded_Synchronous += Store_ItemAdded_Synchronous;
                Main.Store.ItemChanged_Synchronous += Store_ItemChanged_Synchronous;
                Main.Store.ItemRemoving_Synchronous += Store_ItemRemoving_Synchronous;
            }
        }

        void StartService(bool isSynchronous)
        {
            // The old actions are detached from the fields before they are disposed, so a restart
            // begins with fresh actions.
            var changeTracking = _changeTracking;
            var changeTrackingSlow = _changeTrackingSlow;

            _changeTracking = null;
            _changeTrackingSlow = null;

            changeTracking?.Dispose();
            changeTrackingSlow?.Dispose();

            // The timer is stopped during the initial sync and started again below.
            _validForTimer.Stop();

            // Initial sync
            InitialSync(isSynchronous);

            // Publishes the counter text once after the initial sync.
            UpdateStatus();

            // Start timers

            _changeTracking = new RepeatableAction(ProcessChangeTracking, ChangeTrackingInterval);
            _changeTrackingSlow = new RepeatableAction(ProcessChangeTracking, ChangeTrackingSlowInterval);

            // Only the fast action is triggered here. _changeTrackingSlow is created but not
            // called in this method.
            _changeTracking.CallThrottled();

            // With AutoReset off, each Start call raises Elapsed once. Detaching before attaching
            // keeps a single handler across restarts.
            _validForTimer.AutoReset = false;

            // the ElapsedEventHandler can only be added one time
            _validForTimer.Elapsed -= _validForTimer_Elapsed;
            _validForTimer.Elapsed += _validForTimer_Elapsed;

            _validForTimer.Start();

            // Signal
            _signalConnected = false;
            _lastSeenOnWeb = false;
            // The Signal flags are reset before the client starts, so callbacks from the new
            // connection begin from a disconnected, not-seen state.
            CyleNor.Client.Settings.InstallationId = _installationIdInfo.Item?.InstallationId ?? Guid.Empty;
            CyleNor.Client.Start(new CyleNor.SignalClient.Callbacks
            {
                SignalServer_Connected = SignalServer_Connected,
                SignalServer_Disconnected = SignalServer_Disconnected,
                CloudStorableKeyedObject_Changed = CloudStorableKeyedObject_Changed,
                CloudStorableObjects_Changed = CloudStorableObjects_Changed,
                App_Disconnected = App_Disconnected,
                App_SeenOnWeb = App_SeenOnWeb,
                App_NotSeenOnWeb = App_NotSeenOnWeb,
                SignalServer_ReliableUndeliverableCountChanged = SignalServer_ReliableUndeliverable,
                SignalServer_LoadPersistentSettings = SignalServer_LoadPersistentSettings,
                SignalServer_SavePersistentSettings = SignalServer_SavePersistentSettings
            });
        }

        void StopService()
        {
            // Tears down roughly in the reverse order of StartService. Only the timer's Elapsed
            // handler is removed here; the timer itself is stopped at the next StartService.
            CyleNor.Client.Stop(false, true);

            _signalConnected = false;

            _validForTimer.Elapsed -= _validForTimer_Elapsed;

            using (Main.Store.UsingLockContext())
            {
                Main.Store.ItemAdded_Synchronous -= Store_ItemAdded_Synchronous;
                Main.Store.ItemChanged_Synchronous -= Store_ItemChanged_Synchronous;
                Main.Store.ItemRemoving_Synchronous -= Store_ItemRemoving_Synchronous;
            }

            var changeTracking = _changeTracking;
            var changeTrackingSlow = _changeTrackingSlow;

            _changeTracking = null;
            _changeTrackingSlow = null;

            changeTracking?.Dispose();
            changeTrackingSlow?.Dispose();

            // Pending changes are dropped, so changes recorded before a stop are not sent after
            // the next start. The last change-tracking error is cleared too.
            lock (_changeTrackingLock)
            {
                _sortedStoreChanges.Clear();
                _storeChanges.Clear();
                _addedOrChangedSet.Clear();

                _errorRunningChangeTracking = null;
            }
        }

        #endregion

        #region Fully Started

        /// <summary>
        /// Setting the same value again does nothing, and only the change from false to true has an
        /// effect: it starts StartedAt and notifies through OnFullyStarted and Main.Setup, logging
        /// errors instead of throwing them. Setting it to false does nothing more; Start and Stop
        /// clear StartedAt themselves.
        /// </summary>
        public bool IsFullyStarted
        {
            get { return _isFullyStarted; }
            set
            {
                if (_isFullyStarted == value)
                    return;

                _isFullyStarted = value;

                if (value)
                {
                    StartedAt = Stopwatch.StartNew();

                    try
                    {
                        OnFullyStarted.SendMessage();
                        Main.Setup.OnStoreSynchronization_FullyStarted(EventArgs.Empty);
                    }
                    catch (Exception e)
                    {
                        _trace.Warning(e, "Error raising StoreSynchronization_FullyStarted.");
                    }
                }
            }
        }

        #endregion

        #region Statistics

        /// <summary>
        /// These public setters write without _statisticsLock; only the increment methods take the
        /// lock.
        /// </summary>
        public ulong SynchronizedToCloudCount { get; set; }
        public ulong SynchronizedFromCloudCount { get; set; }

        void ResetStatistics()
        {
            lock (_statisticsLock)
            {
                SynchronizedToCloudCount = 0;
                SynchronizedFromCloudCount = 0;
            }
        }

        /// <summary>
        /// At ulong.MaxValue both counters are reset before the increment. For example, to-cloud at
        /// MaxValue and from-cloud at 5 become 1 and 0. ResetStatistics takes the same lock again,
        /// which works because a C# lock can be re-entered on the same thread.
        /// </summary>
        void IncrementSynchronizedToCloudCount()
        {
            lock (_statisticsLock)
            {
                if (SynchronizedToCloudCount == ulong.MaxValue)
                    ResetStatistics();

                SynchronizedToCloudCount++;
            }
        }

        void IncrementSynchronizedFromCloudCount()
        {
            lock (_statisticsLock)
            {
                if (SynchronizedFromCloudCount == ulong.MaxValue)
                    ResetStatistics();

                SynchronizedFromCloudCount++;
            }
        }

        /// <summary>
        /// Uses the "#,0" format in the current culture, so 12345 shows as "12,345" under en-US and
        /// 0 shows as "0".
        /// </summary>
        void UpdateStatus()
        {
            _serviceStatusInfoSync.RunningStatus =
                "Synchronizing TeldeTo Cloud settings with the cloud." + "\r\n" +
                $"Synchronized from the cloud: {SynchronizedFromCloudCount:#,0}" + "\r\n" +
                $"Synchronized to the cloud: {SynchronizedToCloudCount:#,0}";
        }

        #endregion
    }
}
