/*
 * Tracks application states by category and key and reports each change to the cloud, first as a
 * UDP packet through the signal client and otherwise through the HTTP API. Each state carries a
 * value key; a call whose value key matches the last one sent for that state is skipped, and any
 * disconnect, resume from sleep, time shift or API failure wipes that memory so callers resend
 * everything. Reporting only happens while a connect info item and a global state info item in the
 * store together say the service is connected and some feature is enabled. Reliable UDP packets
 * that the signal client gives up on are queued and replayed through the API by a background
 * thread. The class also tracks whether the web dashboard sees the app, and it writes a status
 * summary into a shared service status record.
 */
#nullable enable
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Json;
using CyleNor;
using CyleNor.Info.Packets;
using CyleNor.Signal.Udp;
using CyleNor.SignalClient;
using CyriLio.Helpers;
using BelviRo.Actions;
using BelviRo.Collections;
using BelviRo.Disposable;
using BelviRo.Messaging;
using BelviRo.OmniStore.Accessors;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace TeldeTo.Cloud.ClientLibrary.Service;

public class AppStatesService : IDisposableSafe
{
    /// <summary>
    /// One logger shared by all instances, tagged with this class as its source context.
    /// </summary>
    static Serilog.ILogger _trace = Serilog.Log.ForContext<AppStatesService>();

    #region Event Handling

    /// <summary>
    /// Each access builds a new sender named after the property. The IsConnected setter sends
    /// through it together with the Enabled event when reporting turns on.
    /// </summary>
    public static MessageSender<AppStatesService> OnEnabled { get => new(nameof(OnEnabled)); }
    public event EventHandler? Enabled;

    /// <summary>
    /// The IsConnected setter sends through this together with the Disabled event when reporting
    /// turns off.
    /// </summary>
    public static MessageSender<AppStatesService> OnDisabled { get => new(nameof(OnDisabled)); }
    public event EventHandler? Disabled;

    #endregion

    #region Init and Fini

    /// <summary>
    /// Construction order matters. The status record must exist before any handler can run, because
    /// UpdateStatus and SetStateApi write to it. IsConnected is assigned after the store handlers
    /// are attached. The queue thread starts last.
    /// </summary>
    internal AppStatesService()
    {
        _disposable = new(this);

        // SetState schedules UpdateStatus through this instead of calling it directly. The delay
        // value is passed as given.
        _updateStatusSoon = new(UpdateStatus, 1000);

        // Update status info.

        _serviceStatusInfoSync = new()
        {
            Service = ServiceStatusInfo.Services.AppStates
        };

        // The record is put into the shared store first, and then every flag is reset. Other parts
        // of the program that read the store see this service as idle until the connection state
        // is worked out.
        Main.Store.Add(_serviceStatusInfoSync);

        _serviceStatusInfoSync.IsStarting = false;
        _serviceStatusInfoSync.IsRunning = false;
        _serviceStatusInfoSync.IsErrorStarting = false;
        _serviceStatusInfoSync.IsErrorRunning = false;
        _serviceStatusInfoSync.IsWorking = false;
        _serviceStatusInfoSync.ErrorMessage = null;
        _serviceStatusInfoSync.RunningStatus = null;

        // Watch for connect and white listing switch to establish connection state.

        _connectInfo.Changed += _connectInfo_Changed;
        // Both store items feed the same rule, so a change to either one recomputes IsConnected.
        _globalStateInfo.Changed += _globalStateInfo_Changed;

        // Watch for signal client start and stop to manage and maintain event subscriptions.

        CyleNor.Client.Started += Client_Started;
        // The signal client can start and stop many times. Its controller events are attached on
        // each start and detached on each stop.
        CyleNor.Client.Stopped += Client_Stopped;

        if (OperatingSystem.IsWindows())
        {
            // Power broadcasts are only listened for on Windows. The listener is kept so
            // DisposeManaged can release it.
            WindowEventListener.Start();

            _messageListenerPowerBroadcast = WindowEventListener.OnPowerBroadcast.CreateListener(OnPowerChange);
        }

        // Client_Started does not fire for a client that is already running when this service is
        // built. The controller events and the initial dashboard state are set up here instead.
        if (CyleNor.Client.IsStarted == true)
        {
            // Subscribe to UDP and other events provided by the signal client.

            CyleNor.Client.Controller!.Send_ReliableUndeliverable += Controller_Send_ReliableUndeliverable;
            CyleNor.Client.Controller.SignalServer_Disconnected += Controller_SignalServer_Disconnected;
            CyleNor.Client.Controller.SignalServer_Connected += Controller_SignalServer_Connected;
            CyleNor.Client.Controller.App_SeenOnWebDashboard += Controller_App_SeenOnWebDashboard;
            CyleNor.Client.Controller.App_NotSeenOnWebDashboard += Controller_App_NotSeenOnWebDashboard;

            // Web dashboard.

            if (CyleNor.Client.Controller.IsSeenOnWebDashboard == true)
            {
                SeenOnWebDashboard_Connected();
            }
        }

        // Set initial state.

        IsConnected = _connectInfo.Item?.IsConnected == true && _globalStateInfo.Item?.Features?.AnyFeatureEnabled == true;

        // Thread for spooling over reliable UDP items via API.

        _sendApiQueueThread = new(ProcessSendApiQueue)
        {
            IsBackground = true
        };

        // Background thread, so it does not keep the process alive. It waits on _sendApiQueueEvent
        // until DisposeManaged sets that event.
        _sendApiQueueThread.Start();
    }

    /// <summary>
    /// States reported before a sleep may be gone or out of date on the server after resume.
    /// </summary>
    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    void OnPowerChange(WindowEventListener.PowerBroadcastMessageArgs args)
    {
        switch (args.PowerBroadcastStatus)
        {
            // https://docs.microsoft.com/en-us/windows/win32/power/power-management-events

            // System resumed after a critical suspension.
            case WindowEventListener.PowerBroadcastStatus.ResumeCritical:

            // System resuming after suspend.
            case WindowEventListener.PowerBroadcastStatus.ResumeAutomatic:

            // The user has manually resumed the computer, indicating that the user is physically present.
            case WindowEventListener.PowerBroadcastStatus.ResumeSuspend:

                // Wiping the local state memory makes the next SetState for every key count as a
                // change. ErrorSetState asks subscribers to report their states again.
                ClearingAllStates();
                ErrorSetState?.Invoke(this, EventArgs.Empty);

                break;
        }
    }

    /// <summary>
    /// Handles a signal client start by attaching to the new controller's events.
    /// </summary>
    void Client_Started(object? sender, EventArgs e)
    {
        // Fail safe.

        Client_Stopped(sender, e);

        // Subscribe to UDP and other events provided by the signal client.

        CyleNor.Client.Controller!.Send_ReliableUndeliverable += Controller_Send_ReliableUndeliverable;
        CyleNor.Client.Controller.SignalServer_Disconnected += Controller_SignalServer_Disconnected;
        CyleNor.Client.Controller.SignalServer_Connected += Controller_SignalServer_Connected;
        CyleNor.Client.Controller.App_SeenOnWebDashboard += Controller_App_SeenOnWebDashboard;
        CyleNor.Client.Controller.App_NotSeenOnWebDashboard += Controller_App_NotSeenOnWebDashboard;

        // Web dashboard.

        if (CyleNor.Client.Controller.IsSeenOnWebDashboard == true)
        {
            SeenOnWebDashboard_Connected();
        }
    }

    /// <summary>
    /// Runs on every client stop, and also at the start of each Client_Started call. Marking the
    /// dashboard as not seen raises WebDashboardDisabled only if it was seen before.
    /// </summary>
    void Client_Stopped(object? sender, EventArgs e)
    {
        // Web dashboard.

        SeenOnWebDashboard_Disconnected();

        // Un subscribe to UDP and other events provided by the signal client.

        CyleNor.Client.Controller!.Send_ReliableUndeliverable -= Controller_Send_ReliableUndeliverable;
        CyleNor.Client.Controller.SignalServer_Disconnected -= Controller_SignalServer_Disconnected;
        CyleNor.Client.Controller.SignalServer_Connected -= Controller_SignalServer_Connected;
        CyleNor.Client.Controller.App_SeenOnWebDashboard -= Controller_App_SeenOnWebDashboard;
        CyleNor.Client.Controller.App_NotSeenOnWebDashboard -= Controller_App_NotSeenOnWebDashboard;
    }

    #endregion

    #region OmniStore

    /// <summary>
    /// Each wrapper follows one item of its type in the shared store. Item is null until the store
    /// holds one, and a null item counts as not connected.
    /// </summary>
    SingleItem<ConnectInfo> _connectInfo = new(Main.Store);
    SingleItem<GlobalStateInfo> _globalStateInfo = new(Main.Store);

    void _connectInfo_Changed(SingleItem<ConnectInfo> TheSender, ChangedEventArgs ea)
    {
        IsConnected = _connectInfo.Item?.IsConnected == true && _globalStateInfo.Item?.Features?.AnyFeatureEnabled == true;
    }

    void _globalStateInfo_Changed(SingleItem<GlobalStateInfo> TheSender, ChangedEventArgs ea)
    {
        IsConnected = _connectInfo.Item?.IsConnected == true && _globalStateInfo.Item?.Features?.AnyFeatureEnabled == true;
    }

    #endregion

    #region API Calls

    /// <summary>
    /// Client for the app state endpoints. Its Serializer is also used to build the BSON body of
    /// the UDP packets.
    /// </summary>
    Api.AppState _api = new();

    #endregion

    #region Lock State

    /// <summary>
    /// Guards _stateStates, _radiantMetricsCloudObjectIds, _enabledMetricsCloudObjectIds and
    /// _signalWasDisconnected.
    /// </summary>
    object _stateStateLock = new();

    /// <summary>
    /// Maps "Category~Key" to the last state sent for it. A null value means a clear was sent for
    /// that key. A missing key means nothing has been sent since the last full wipe, so both
    /// setting and clearing will go out.
    /// </summary>
    Dictionary<string, StateState?> _stateStates = new();

    /// <summary>
    /// Holds the value key last reported for one state, plus the metric ids that state enables
    /// while it is set.
    /// </summary>
    class StateState
    {
        public Categories Category { get; set; }
        public string? Key { get; set; }
        public string? ValueKey { get; set; }
        public IEnumerable<Guid>? EnabledMetricsCloudObjectIds { get; set; }
    }

    static readonly TimeSpan ExpireRadiantStateAfter = TimeSpan.FromMinutes(1);

    /// <summary>
    /// Metric ids from states that were cleared recently. They stay allowed for one minute after
    /// the clear.
    /// </summary>
    ExpiringHashSet<Guid> _radiantMetricsCloudObjectIds = new(ExpireRadiantStateAfter);

    /// <summary>
    /// Returns true when the value needs to be sent. For example, on key "Health~Cpu", a call with
    /// value key "v1" creates the entry and returns true. A second call with "v1" returns false. A
    /// call with "v2" stores "v2" and its metric ids, and returns true.
    /// </summary>
    bool SettingState(Categories category, string key, string? valueKey,
        IEnumerable<Guid>? metricCloudObjectIds)
    {
        lock (_stateStateLock)
        {
            string stateKey = $"{category}~{key}";

            if (_stateStates.TryGetValue(stateKey, out var stateState) && stateState != null && stateState.ValueKey == valueKey)
            {
                // No change.

                return false;
            }

            // A cleared entry (null) is replaced by a new one as well. Setting a value after a
            // clear always counts as a change.
            if (_stateStates.TryGetValue(stateKey, out stateState) == false || stateState == null)
            {
                stateState = new()
                {
                    Category = category,
                    Key = key
                };

                _stateStates[stateKey] = stateState;
            }

            if (stateState.ValueKey != valueKey)
            {
                stateState.ValueKey = valueKey;
                stateState.EnabledMetricsCloudObjectIds = metricCloudObjectIds;

                // Setting this to null makes IsMetricsCloudObjectIdEnabled rebuild its merged set
                // on the next call.
                _enabledMetricsCloudObjectIds = null;
            }

            return true;
        }
    }

    /// <summary>
    /// Returns false only when the key is already recorded as cleared. A key that was never sent
    /// still returns true, so a clear goes out after a wipe.
    /// </summary>
    bool ClearingState(Categories category, string key)
    {
        lock (_stateStateLock)
        {
            string stateKey = $"{category}~{key}";

            if (_stateStates.TryGetValue(stateKey, out var lastStateState) == true)
            {
                if (lastStateState == null)
                {
                    // No change.

                    return false;
                }

                // The metric ids of the cleared state go into the expiring set, so
                // IsMetricsCloudObjectIdEnabled keeps allowing them for one more minute.
                foreach (var id in lastStateState.EnabledMetricsCloudObjectIds ?? [])
                {
                    _radiantMetricsCloudObjectIds.Add(id);
                }
            }

            _stateStates[stateKey] = null;

            _enabledMetricsCloudObjectIds = null;

            return true;
        }
    }

    /// <summary>
    /// After this, every key is unknown, so the next SetState or ClearState for any key is sent
    /// again.
    /// </summary>
    void ClearingAllStates()
    {
        lock (_stateStateLock)
        {
            _stateStates = new();
            _radiantMetricsCloudObjectIds.Clear();
            _enabledMetricsCloudObjectIds = null;
        }
    }

    HashSet<Guid>? _enabledMetricsCloudObjectIds = null;

    /// <summary>
    /// Returns true if any current state lists the id, or if a state that listed it was cleared
    /// within the last minute.
    /// </summary>
    public bool IsMetricsCloudObjectIdEnabled(Guid id)
    {
        lock (_stateStateLock)
        {
            // Rebuilt lazily after any change. For example, if state A enables {1,2} and state B
            // enables {2,3}, the set becomes {1,2,3}, and cleared states contribute nothing.
            if (_enabledMetricsCloudObjectIds == null)
            {
                _enabledMetricsCloudObjectIds =
                [
                    .. _stateStates.SelectMany(s => s.Value?.EnabledMetricsCloudObjectIds ?? []).Distinct()
                ];
            }

            if (!_enabledMetricsCloudObjectIds.Contains(id) && _radiantMetricsCloudObjectIds.Contains(id))
            {
                _trace.Verbose("Allowing radiant metric. (Id={id})", id);
            }

            return _enabledMetricsCloudObjectIds.Contains(id) || _radiantMetricsCloudObjectIds.Contains(id);
        }
    }

    bool _signalWasDisconnected = false;

    /// <summary>
    /// States reported before the signal server dropped may not survive on the server side. Local
    /// memory is wiped and the drop is remembered for the next connect.
    /// </summary>
    void Controller_SignalServer_Disconnected(object? sender, EventArgs e)
    {
        lock (_stateStateLock)
        {
            _signalWasDisconnected = true;

            ClearingAllStates();
        }
    }

    /// <summary>
    /// Reads and resets the flag under the lock, but raises the event outside it. Subscribers that
    /// call SetState from the handler then run without holding _stateStateLock.
    /// </summary>
    void Controller_SignalServer_Connected(object? sender, EventArgs e)
    {
        bool signalWasDisconnected = false;

        lock (_stateStateLock)
        {
            if (_signalWasDisconnected == true)
            {
                _signalWasDisconnected = false;

                signalWasDisconnected = true;
            }
        }

        // Only the first connect after a disconnect raises ErrorSetState. Connects with no drop
        // before them are ignored.
        if (signalWasDisconnected == true)
        {
            // If we were disconnected, then previously our value key might have changed.
            // Report as an error so that we can clear state issued from this service.

            ErrorSetState?.Invoke(this, EventArgs.Empty);
        }
    }

    #endregion

    #region Set State

    /// <summary>
    /// Pairs a value with a key that stands for its content. SetState compares keys, not values, to
    /// detect changes. A null value means clear, and then the key may be null.
    /// </summary>
    public class KeyedValue
    {
        public object? Value { get; set; }
        public string? ValueKey { get; set; }

        public KeyedValue(object? value, string? valueKey)
        {
            if (value != null && valueKey == null) throw new ArgumentException("Value key is required when value is != null.", nameof(valueKey));

            Value = value;
            ValueKey = valueKey;
        }
    }

    object _setStateLock = new();

    /// <summary>
    /// Serializes API calls made from the caller's thread and from the queue thread.
    /// </summary>
    object _setLock = new();

    // Last state that was sent through any channel.
    // We keep track of this to ensure that there is no time shift, which would cause this client to not
    // include the timestamp.

    long _lastSetStateTimeStampTicks = 0;

    /// <summary>
    /// Returns true when the change was sent by UDP or passed to the API. It returns false when the
    /// call is dropped because reporting is off, unchanged, or rejected for a time shift. The whole
    /// method runs under _setStateLock, so calls are handled one at a time.
    /// </summary>
    public bool SetState(Categories category, string key, KeyedValue? keyedValue,
        IEnumerable<Guid>? metricsCloudObjectIds, DateTime? timeStampUtc = null)
    {
        lock (_setStateLock)
        {
            if (_isConnected == false)
            {
                // Drop silently.

                return false;
            }

            timeStampUtc ??= DateTime.UtcNow;

            // Stores the new timestamp and gets the previous one in one step. A previous value of
            // 0 means no state was sent since start or since the last successful ClearAllApi.
            long previousTimeStampTicks = Interlocked.Exchange(ref _lastSetStateTimeStampTicks, timeStampUtc.Value.Ticks);

            if (previousTimeStampTicks > 0)
            {
                // A timestamp older than the last one sent (clock set back, or a caller passing an
                // earlier time) stops reporting for this call. The server states are cleared and
                // subscribers are asked to report again. The older value stays stored unless
                // ClearAllApi resets it to 0.
                if (previousTimeStampTicks > timeStampUtc.Value.Ticks)
                {
                    _trace.Warning("Time shift detected. (LastSetStateTimeStampTicks={lastSetStateTimeStampTicks}, SetStateTimeStampTicks={timeStampUtcTicks})",
                        previousTimeStampTicks, timeStampUtc.Value.Ticks);

                    ClearAllApi();

                    ErrorSetState?.Invoke(this, EventArgs.Empty);

                    return false;
                }
            }

            // The local memory is updated before anything is sent. A send that fails through the
            // API is covered by SetStateApi wiping all states, so the next call resends.
            if (keyedValue?.Value != null)
            {
                if (SettingState(category, key, keyedValue.ValueKey, metricsCloudObjectIds) == false)
                {
                    // No change.

                    return false;
                }
            }
            else
            {
                if (ClearingState(category, key) == false)
                {
                    // No change.

                    return false;
                }
            }

            // Monitoring of set state only.

            lock (_statusLock)
            {
                // Kept separately in "Category.Key" form, only for counting active states in
                // UpdateStatus.
                string keyFull = $"{category}.{key}";

                if (keyedValue?.Value != null)
                {
                    _setStates.Add(keyFull);
                }
                else
                {
                    _setStates.Remove(keyFull);
                }
            }

            // Update status soon.

            _updateStatusSoon.CallDelayed();

            // Set state.

            var reportId = Guid.NewGuid();

            // Try UDP first (we are using packets with graceful disconnect, do not send to disconnected UDP devices.)

            if (CyleNor.Client.Controller?.IsConnected == true && (_serviceStatusInfoSync.IsErrorRunning == false))
            {
                try
                {
                    SetAppStatePacketInfo setAppStatePacketInfo;

                    if (keyedValue?.Value == null)
                    {
                        setAppStatePacketInfo = new()
                        {
                            ReportId = reportId,
                            Category = category.ToString(),
                            Key = key,
                            AppStateBson = null,
                            TimeStampUtc = timeStampUtc.Value,
                        };
                    }
                    else
                    {
                        // Byte arrays are sent as they are and are treated as BSON already. Other
                        // values are serialized to BSON with the API's serializer.
                        if (keyedValue.Value is byte[] bytes)
                        {
                            setAppStatePacketInfo = new()
                            {
                                ReportId = reportId,
                                Category = category.ToString(),
                                Key = key,
                                AppStateBson = bytes,
                                TimeStampUtc = timeStampUtc.Value,
                            };
                        }
                        else
                        {
                            var memoryStream = new MemoryStream();
                            // CloseOutput = false keeps the memory stream open after the writer is
                            // disposed, so ToArray can still read it.
                            using (var writer = new SafeBsonDataWriter(memoryStream) { CloseOutput = false })
                            {
                                _api.Serializer.Serialize(writer, keyedValue.Value);
                                writer.Flush();
                            }

                            setAppStatePacketInfo = new()
                            {
                                ReportId = reportId,
                                Category = category.ToString(),
                                Key = key,
                                AppStateBson = memoryStream.ToArray(),
                                TimeStampUtc = timeStampUtc.Value,
                            };
                        }
                    }

                    // If the packet is not sent or something throws, execution falls through to
                    // the API path below with the same data.
                    bool success = CyleNor.Client.Controller?.TrySendPacket(setAppStatePacketInfo) == true;
                    if (success == true)
                    {
                        // Success.

                        return true;
                    }
                }
                catch (Exception ex)
                {
                    _trace.Warning(ex, "Error sending UDP app state.");
                }
            }

            // Fallback API.

            SetStateApi(reportId, category, key, keyedValue?.Value, timeStampUtc.Value);

            return true;
        }
    }

    /// <summary>
    /// Clearing is SetState with no keyed value, so it takes the ClearingState path.
    /// </summary>
    public bool ClearState<TKeyEnum>(Categories category, TKeyEnum key)
        where TKeyEnum : Enum
    {
        return SetState(category, key.ToString(), null, null);
    }

    /// <summary>
    /// Uses the enum member's name as the key. KeyedValue throws if value is non-null and valueKey
    /// is null.
    /// </summary>
    public bool SetState<TKeyEnum>(Categories category, TKeyEnum key, object? value, string? valueKey,
        IEnumerable<Guid>? metricsCloudObjectIds)
        where TKeyEnum : Enum
    {
        return SetState(category, key.ToString(), new(value, valueKey), metricsCloudObjectIds);
    }

    public bool ClearState(Categories category, string key)
    {
        return SetState(category, key, null, null);
    }

    public enum Categories
    {
        Health,
        Activity,
        Update,
        Summary
    }

    /// <summary>
    /// Raised when states reported to the server may no longer match local memory. Handlers are
    /// expected to call SetState again for their current states.
    /// </summary>
    public event EventHandler? ErrorSetState;

    /// <summary>
    /// Sends one change synchronously under _setLock. A byte array goes through SetBson, another
    /// value through Set, and null through Clear.
    /// </summary>
    void SetStateApi(Guid reportId, Categories category, string key, object? value, DateTime timeStampUtc)
    {
        if (_isConnected == false) return;

        lock (_setLock)
        {
            _serviceStatusInfoSync.IsWorking = true;

            try
            {
                if (value != null)
                {
                    if (value is byte[] bytes)
                    {
                        _api.SetBson(
                            new Api.Info.AppState.SetInfo
                            {
                                ReportId = reportId,
                                Category = category.ToString(),
                                Key = key,
                                TimeStampUtc = timeStampUtc
                            },
                            bytes);
                    }
                    else
                    {
                        _api.Set(
                            new Api.Info.AppState.SetInfo
                            {
                                ReportId = reportId,
                                Category = category.ToString(),
                                Key = key,
                                TimeStampUtc = timeStampUtc
                            },
                            value);
                    }
                }
                else
                {
                    _api.Clear(new Api.Info.AppState.ClearInfo
                    {
                        ReportId = reportId,
                        Category = category.ToString(),
                        Key = key,
                        TimeStampUtc = timeStampUtc
                    });
                }

                // A successful call clears an earlier running error, which lets SetState try UDP
                // again.
                if (_serviceStatusInfoSync.IsErrorRunning == true)
                {
                    _serviceStatusInfoSync.IsErrorRunning = false;
                    _serviceStatusInfoSync.ErrorMessage = null;
                }
            }
            catch (HttpRequestException ex) when (ex.StatusCode == HttpStatusCode.Forbidden)
            {
                _trace.Verbose(ex, "Error setting app state via API.");

                _serviceStatusInfoSync.IsErrorRunning = true;
                _serviceStatusInfoSync.ErrorType = ex.GetServiceStatusErrorType();
                _serviceStatusInfoSync.ErrorMessage = ex.Message;

                // Accounts for time shifts or key rotation.

                ClearingAllStates();
            }
            catch (Exception ex)
            {
                _trace.Warning(ex, "Error setting app state via API.");

                _serviceStatusInfoSync.IsErrorRunning = true;
                _serviceStatusInfoSync.ErrorType = ex.GetServiceStatusErrorType();
                _serviceStatusInfoSync.ErrorMessage = ex.Message;

                ClearingAllStates();

                ErrorSetState?.Invoke(this, EventArgs.Empty);
            }
            finally
            {
                _serviceStatusInfoSync.IsWorking = false;
            }
        }
    }

    /// <summary>
    /// Local memory is wiped before the API call and stays wiped even if the call fails.
    /// </summary>
    void ClearAllApi()
    {
        ClearingAllStates();

        lock (_setLock)
        {
            _trace.Information("Clear all app states.");

            try
            {
                _api.ClearAll();

                // Resetting to 0 turns off the time shift check for the next SetState. Any
                // timestamp is then accepted as a fresh start.
                Interlocked.Exchange(ref _lastSetStateTimeStampTicks, 0);
            }
            catch (HttpRequestException ex) when (ex.StatusCode == HttpStatusCode.Forbidden)
            {
                _trace.Verbose(ex, "Error clearing all app state via API.");
            }
            catch (Exception ex)
            {
                _trace.Warning(ex, "Error clearing all app state via API.");

                ErrorSetState?.Invoke(this, EventArgs.Empty);
            }
        }
    }

    #endregion

    #region Reliable UDP

    Thread _sendApiQueueThread;

    object _queueSetStateLock = new();

    /// <summary>
    /// Holds API replays of undeliverable UDP packets. It is filled by QueueSetStateApi and emptied
    /// by ProcessSendApiQueue.
    /// </summary>
    Queue<SetStateCall> _queueSetState = new();

    /// <summary>
    /// AutoReset, so one Set wakes the thread once. The thread then empties the whole queue, and
    /// several Sets before it wakes are handled by a single pass.
    /// </summary>
    EventWaitHandle _sendApiQueueEvent = new(false, EventResetMode.AutoReset);

    class SetStateCall
    {
        public Guid ReportId { get; set; }
        public string? Key { get; set; }
        public Categories Category { get; set; }
        public object? Value { get; set; }
        public DateTime TimeStampUtc { get; set; }
    }

    const int MaximumQueuedApiMetrics = 100;

    void QueueSetStateApi(Guid reportId, Categories category, string key, object? value, DateTime timeStampUtc)
    {
        lock (_queueSetStateLock)
        {
            // When 100 items are waiting, the new item is dropped and the ones already queued are
            // kept.
            if (_queueSetState.Count >= MaximumQueuedApiMetrics)
            {
                _trace.Warning("Error resending reliable app state via API. Too many app states queued. Dropping.");

                return;
            }

            _queueSetState.Enqueue(new()
            {
                ReportId = reportId,
                Category = category,
                Key = key,
                Value = value,
                TimeStampUtc = timeStampUtc,
            });
        }

        _sendApiQueueEvent.Set();
    }

    /// <summary>
    /// Loops forever on the background thread. Each wake-up processes queued calls in order until
    /// the queue is empty. DisposeManaged sets the event so the thread wakes, sees IsDisposed and
    /// returns, leaving any items still in the queue unsent.
    /// </summary>
    void ProcessSendApiQueue()
    {
        while (true)
        {
            _sendApiQueueEvent.WaitOne();

            if (_disposable.IsDisposed) return;

            SetStateCall? setStateCall;

            // The lock is held only to dequeue. The API call runs outside it, so QueueSetStateApi
            // is not blocked while a call is in progress.
            do
            {
                lock (_queueSetStateLock)
                {
                    setStateCall = _queueSetState.Count > 0 ? _queueSetState.Dequeue() : null;
                }

                if (setStateCall != null)
                {
                    try
                    {
                        SetStateApi(setStateCall.ReportId, setStateCall.Category, setStateCall.Key!, setStateCall.Value,
                            setStateCall.TimeStampUtc);
                    }
                    catch (Exception ex)
                    {
                        _trace.Warning(ex, "Error setting queued app state via API.");
                    }
                }
            }
            while (setStateCall != null);

        }
    }

    /// <summary>
    /// Runs when the signal client gives up on a reliable packet. App state packets are handed to
    /// the API queue, and other packet types are ignored.
    /// </summary>
    void Controller_Send_ReliableUndeliverable(object? sender, UdpSignal.Send_ReliableUndeliverableEventArgs e)
    {
        if (e.Packet is SetAppStatePacketInfo packet)
        {
            if (packet.Key == null) return;

            // The category was written with Categories.ToString in SetState, so Enum.Parse turns
            // it back into the enum. The BSON bytes go through SetBson, and a null body becomes a
            // clear.
            QueueSetStateApi(packet.ReportId,
                (Categories)Enum.Parse(typeof(Categories), packet.Category), packet.Key,
                packet.AppStateBson, packet.TimeStampUtc);
        }
    }

    #endregion

    #region Web Dashboard

    /// <summary>
    /// True only when reporting is on, the signal client controller is connected, and the dashboard
    /// was last reported as seeing the app.
    /// </summary>
    public bool IsWebDashboardConnected
    {
        get
        {
            if (_isConnected == false) return false;
            if (CyleNor.Client.Controller?.IsConnected != true) return false;

            lock (_seenOnWebLock)
            {
                return _lastSeenOnWeb;
            }
        }
    }

    public static MessageSender<AppStatesService> OnWebDashboardEnabled { get => new(nameof(OnWebDashboardEnabled)); }
    public event EventHandler? WebDashboardEnabled;

    public static MessageSender<AppStatesService> OnWebDashboardDisabled { get => new(nameof(OnWebDashboardDisabled)); }
    public event EventHandler? WebDashboardDisabled;

    object _seenOnWebLock = new();

    void Controller_App_NotSeenOnWebDashboard(object? sender, EventArgs e)
    {
        SeenOnWebDashboard_Disconnected();
    }

    /// <summary>
    /// Dashboard sightings are ignored while reporting is off. The IsConnected setter marks the
    /// dashboard as not seen when reporting turns off.
    /// </summary>
    void Controller_App_SeenOnWebDashboard(object? sender, EventArgs e)
    {
        // Drop silently.

        if (_isConnected == false) return;

        SeenOnWebDashboard_Connected();
    }

    /// <summary>
    /// The status text is refreshed on every call, but WebDashboardEnabled and its message are sent
    /// only on a change from not seen to seen.
    /// </summary>
    void SeenOnWebDashboard_Connected()
    {
        bool wasSeenOnWebPreviously;

        lock (_seenOnWebLock)
        {
            wasSeenOnWebPreviously = _lastSeenOnWeb;
            _lastSeenOnWeb = true;
        }

        UpdateStatus();

        if (wasSeenOnWebPreviously == false)
        {
            WebDashboardEnabled?.Invoke(this, EventArgs.Empty);
            OnWebDashboardEnabled.SendMessage(this);
        }
    }

    /// <summary>
    /// Mirrors SeenOnWebDashboard_Connected. Disabled notifications are sent only on a change from
    /// seen to not seen.
    /// </summary>
    void SeenOnWebDashboard_Disconnected()
    {
        bool wasSeenOnWebPreviously;

        lock (_seenOnWebLock)
        {
            wasSeenOnWebPreviously = _lastSeenOnWeb;
            _lastSeenOnWeb = false;
        }

        UpdateStatus();

        if (wasSeenOnWebPreviously == true)
        {
            WebDashboardDisabled?.Invoke(this, EventArgs.Empty);
            OnWebDashboardDisabled.SendMessage(this);
        }
    }

    #endregion

    #region Secure Connection

    /// <summary>
    /// Can only change through the setter, which the store change handlers and the constructor
    /// call. Repeated assignments of the same value do nothing.
    /// </summary>
    public bool IsConnected
    {
        get
        {
            return _isConnected;
        }
        private set
        {
            if (_isConnected != value)
            {
                if (value == true)
                {
                    // Wipe all states if we previously did not have connectivity.

                    ClearAllApi();
                }

                _isConnected = value;

                if (value == true)
                {
                    _serviceStatusInfoSync.IsRunning = true;

                    UpdateStatus();

                    Enabled?.Invoke(this, EventArgs.Empty);
                    OnEnabled.SendMessage(this);
                }
                else
                {
                    _serviceStatusInfoSync.IsRunning = false;
                    _serviceStatusInfoSync.IsErrorRunning = false;
                    _serviceStatusInfoSync.ErrorMessage = null;

                    UpdateStatus();

                    // Turning reporting off also marks the dashboard as not seen, so
                    // IsWebDashboardConnected and its events match.
                    SeenOnWebDashboard_Disconnected();

                    Disabled?.Invoke(this, EventArgs.Empty);
                    OnDisabled.SendMessage(this);
                }
            }
        }
    }

    bool _isConnected = false;
    bool _lastSeenOnWeb = false;

    #endregion

    #region Status Monitoring

    object _statusLock = new();

    ServiceStatusInfo _serviceStatusInfoSync;

    /// <summary>
    /// Sorted, so UpdateStatus lists categories in alphabetical order.
    /// </summary>
    SortedSet<string> _setStates = new();

    RepeatableAction _updateStatusSoon;

    /// <summary>
    /// Builds the running status text from the active states. For example, with "Health.Cpu",
    /// "Health.Disk" and "Activity.Login" set, it lists "Activity: 1" and then "Health: 2". The #,0
    /// format adds group separators to counts of 1,000 or more.
    /// </summary>
    void UpdateStatus()
    {
        if (IsConnected)
        {
            var monitoring = new StringBuilder();

            lock (_statusLock)
            {
                // Enumerate states into category groups.

                var groups = _setStates.GroupBy(s => s.Split('.')[0]);

                // If groups are empty.

                if (groups.Any() == false)
                {
                    monitoring.AppendLine("Currently nothing to report.");
                }
                else
                {
                    // Return an entry for each group.

                    foreach (var group in groups)
                    {
                        monitoring.AppendLine($"{group.Key}: {group.Count():#,0}");
                    }
                }
            }

            string runningStatus = "Real-time dashboard UI: " + (IsWebDashboardConnected == false ? "Inactive" : "Active") + Environment.NewLine;
            runningStatus += $"Reporting application events:" + Environment.NewLine +
                monitoring.ToString().TrimEnd(['\r', '\n']);

            _serviceStatusInfoSync.RunningStatus = runningStatus;
        }
        else
        {
            // With reporting off, the status text is removed rather than left out of date.
            _serviceStatusInfoSync.RunningStatus = null;
        }
    }

    #endregion

    #region Dispose Pattern

    public void Dispose()
    {
        _disposable.Dispose();
    }

    /// <summary>
    /// Sets the queue event first so the background thread can see the disposed state and exit,
    /// then removes every handler this instance attached.
    /// </summary>
    public void DisposeManaged()
    {
        // Unblock.

        _sendApiQueueEvent.Set();

        // OmniStore.

        _connectInfo.Changed -= _connectInfo_Changed;
        _globalStateInfo.Changed -= _globalStateInfo_Changed;

        // Signal client event clean up (not the usual state hook up.)

        var controller = CyleNor.Client.Controller;
        if (controller != null)
        {
            controller.Send_ReliableUndeliverable -= Controller_Send_ReliableUndeliverable;
            controller.SignalServer_Disconnected -= Controller_SignalServer_Disconnected;
            controller.SignalServer_Connected -= Controller_SignalServer_Connected;
            controller.App_SeenOnWebDashboard -= Controller_App_SeenOnWebDashboard;
            controller.App_NotSeenOnWebDashboard -= Controller_App_NotSeenOnWebDashboard;
        }

        // Matches the Windows-only setup in the constructor. Elsewhere the listener was never
        // created.
        if (System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Windows))
        {
            _messageListenerPowerBroadcast?.Dispose();
            _messageListenerPowerBroadcast = null;
        }

        _updateStatusSoon.Dispose();
    }

    MessageListener<WindowEventListener.PowerBroadcastMessageArgs>? _messageListenerPowerBroadcast;

    BelviRo.Disposable.DisposableSafe _disposable;

    public void DisposeNative()
    {
    }

    #endregion
}
