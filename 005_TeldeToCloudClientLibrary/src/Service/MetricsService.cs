/*
 * Sends metrics for cloud objects to the cloud: first as UDP packets through
 * CyleNor.Client.Controller, otherwise through the HTTP metrics API. It publishes its state
 * through a ServiceStatusInfo kept in Main.Store. The IsConnected flag is recomputed whenever the
 * stored ConnectInfo or GlobalStateInfo changes, and every send checks it; a change raises Enabled
 * or Disabled and resets the web-presence flags. Controller events about the web app and its
 * dashboard set _lastSeenOnWeb and _lastSeenOnWebDashboard, which decide whether real-time metrics
 * are filtered out and which running status is shown. Non-real-time metrics from undeliverable UDP
 * packets go onto a bounded queue that a background thread drains into the API, and an API failure
 * sets IsErrorRunning, which keeps SendMetrics off UDP until a later API call succeeds.
 */
using BelviRo.Disposable;
using BelviRo.Extensions;
using BelviRo.OmniStore.Accessors;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Metrics;
using CyleNor.Info.Packets;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;

namespace TeldeTo.Cloud.ClientLibrary.Service;

/// <summary>
/// Provides cloud metrics features, including sending non-critical metrics to the cloud.
/// </summary>
public class MetricsService : IDisposableSafe
{
    /// <summary>
    /// Shared by all instances; messages carry MetricsService as their source context.
    /// </summary>
    private static ILogger _logger = Log.ForContext<MetricsService>();

    /// <summary>
    /// One metric in two forms. Value and Data are kept as the caller gave them and are read by the
    /// API path. PacketMetric is the prebuilt packet form, with Data serialized to BSON, and is
    /// read by the UDP path. Each public constructor fixes the wire value type from the C# type of
    /// value, so the overload the compiler picks decides the type.
    /// </summary>
    public class Metric
    {
        public bool RealTime { get; }
        public int Category { get; }
        /// <summary>
        /// Boxed as passed, so its runtime type matches the value type stored in PacketMetric.
        /// </summary>
        public object? Value { get; }
        public object? Data { get; }

        /// <summary>
        /// Built once in the constructor. SendMetrics hands it to MetricsPacketInfo.CreateMetrics,
        /// and SendMetricsApi reads its MetricValueType.
        /// </summary>
        internal CyleNor.Info.Packets.MetricsPacketInfo.Metric PacketMetric { get; }


        /// <summary>
        /// Rebuilds a metric from a packet metric when undelivered packets are requeued. A byte[]
        /// data is taken as BSON that is already serialized and is passed through unchanged;
        /// anything else is serialized. Data keeps those bytes, so ToDataBsonB64 later
        /// base64-encodes them directly instead of serializing the array.
        /// </summary>
        internal Metric(bool realTime, int category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes valueType, object? value, object? data)
        {
            RealTime = realTime;
            Category = category;
            Value = value;
            Data = data;

            PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, valueType, value, data as byte[] ?? ToDataBson(data));
        }

        /// <summary>
        /// The type of value fixes the wire type. Here bool maps to Bool, and the overloads below
        /// map int, uint, long, ulong, float and double to Int32, UInt32, Int64, UInt64, Single and
        /// Double.
        /// </summary>
        public Metric(bool realTime, int category, bool value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Bool, value, ToDataBson(data));
        }

        public Metric(bool realTime, int category, int value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Int32, value, ToDataBson(data));
        }

        public Metric(bool realTime, int category, uint value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.UInt32, value, ToDataBson(data));
        }

        public Metric(bool realTime, int category, long value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Int64, value, ToDataBson(data));
        }

        public Metric(bool realTime, int category, ulong value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.UInt64, value, ToDataBson(data));
        }

        public Metric(bool realTime, int category, float value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Single, value, ToDataBson(data));
        }

        public Metric(bool realTime, int category, double value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Double, value, ToDataBson(data));
        }

        /// <summary>
        /// The nullable overloads keep the same mapping when value has a value. A null value
        /// becomes MetricValueTypes.Null with a null packet value: new Metric(false, 3, (int?)null)
        /// yields category 3 of type Null, while Value stays null.
        /// </summary>
        public Metric(bool realTime, int category, bool? value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            if (value.HasValue)
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Bool, value, ToDataBson(data));
            }
            else
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Null, null, ToDataBson(data));
            }
        }

        public Metric(bool realTime, int category, int? value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            if (value.HasValue)
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Int32, value, ToDataBson(data));
            }
            else
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Null, null, ToDataBson(data));
            }
        }

        public Metric(bool realTime, int category, uint? value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            if (value.HasValue)
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.UInt32, value, ToDataBson(data));
            }
            else
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Null, null, ToDataBson(data));
            }
        }

        public Metric(bool realTime, int category, long? value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            if (value.HasValue)
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Int64, value, ToDataBson(data));
            }
            else
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Null, null, ToDataBson(data));
            }
        }

        public Metric(bool realTime, int category, ulong? value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            if (value.HasValue)
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.UInt64, value, ToDataBson(data));
            }
            else
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Null, null, ToDataBson(data));
            }
        }

        public Metric(bool realTime, int category, float? value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            if (value.HasValue)
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Single, value, ToDataBson(data));
            }
            else
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Null, null, ToDataBson(data));
            }
        }

        public Metric(bool realTime, int category, double? value, object? data = null)
        {
            Category = category;
            Value = value;
            Data = data;
            RealTime = realTime;

            if (value.HasValue)
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Double, value, ToDataBson(data));
            }
            else
            {
                PacketMetric = new CyleNor.Info.Packets.MetricsPacketInfo.Metric(realTime, category, CyleNor.Info.Packets.MetricsPacketInfo.MetricValueTypes.Null, null, ToDataBson(data));
            }
        }

        /// <summary>
        /// Serializes data with Json.NET into a BSON document. Null data yields null, so the packet
        /// carries no data bytes.
        /// </summary>
        private byte[]? ToDataBson(object? dataO)
        {
            if (dataO == null)
            {
                return null;
            }

            using (var ms = new MemoryStream())
            using (var writer = new BsonDataWriter(ms))
            {
                JsonSerializer serializer = new JsonSerializer();
                serializer.Serialize(writer, dataO);

                // Flushes the writer so every buffered byte reaches the stream before it is copied
                // out.
                writer.Flush();

                ms.Position = 0;
                // ToArray copies the whole buffer whatever Position is.
                byte[] data = ms.ToArray();

                return data;
            }
        }
    }

    /// <summary>
    /// Status object shared through Main.Store. This class writes its flags and RunningStatus, and
    /// IsErrorRunning also decides whether SendMetrics may try UDP.
    /// </summary>
    ServiceStatusInfo _serviceStatusInfoSync;

    /// <summary>
    /// True only while the stored ConnectInfo reports a connection and GlobalStateInfo has at least
    /// one feature enabled. The private setter does work only when the value changes.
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
                // Assigned before UpdateStatus runs, because UpdateStatus reads IsConnected to
                // choose between a running message and null.
                _isConnected = value;

                if (value)
                {
                    //
                    // We enabled the engine.
                    //

                    _serviceStatusInfoSync.IsRunning = true;
                    UpdateStatus();

                    Enabled?.Invoke(this, EventArgs.Empty);
                }
                else
                {
                    //
                    // We disabled the engine.
                    //

                    _serviceStatusInfoSync.IsRunning = false;
                    // Disconnecting also clears any recorded API error, so UDP is allowed again
                    // after the next connect.
                    _serviceStatusInfoSync.IsErrorRunning = false;
                    _serviceStatusInfoSync.ErrorMessage = null;
                    UpdateStatus();

                    // Clearing both presence flags raises WebDisabled if either was set, and
                    // NotSeenOnWeb in every case, before Disabled fires.
                    SeenOnWeb_Disconnected();
                    SeenOnWebDashboard_Disconnected();

                    Disabled?.Invoke(this, EventArgs.Empty);
                }
            }
        }
    }
    bool _isConnected = false;
    public event EventHandler? Enabled;
    public event EventHandler? Disabled;

    /// <summary>
    /// Accessors over the single ConnectInfo and GlobalStateInfo items in Main.Store. Their Changed
    /// events recompute IsConnected.
    /// </summary>
    BelviRo.OmniStore.Accessors.SingleItem<TeldeTo.Cloud.ClientLibrary.Comm.Info.ConnectInfo> _connectInfo = new BelviRo.OmniStore.Accessors.SingleItem<ConnectInfo>(Main.Store);
    BelviRo.OmniStore.Accessors.SingleItem<TeldeTo.Cloud.ClientLibrary.Comm.Info.GlobalStateInfo> _globalStateInfo = new BelviRo.OmniStore.Accessors.SingleItem<GlobalStateInfo>(Main.Store);

    /// <summary>
    /// API client that SendMetricsApi uses for the HTTP batch report.
    /// </summary>
    Metrics _api = new Metrics();

    Thread? _sendMetricsApiQueueThread;
    /// <summary>
    /// Guards _queueSendMetrics and is held only for Enqueue and Dequeue, never while a send runs.
    /// </summary>
    object _queueSendMetricsLock = new object();

    /// <summary>
    /// One deferred SendMetricsApi call. Its arguments are stored as given, and Metrics may be a
    /// lazy sequence that is enumerated only when the worker sends it.
    /// </summary>
    class SendMetricsCall
    {
        public Guid CloudObjectId { get; set; }
        public IEnumerable<Metric> Metrics { get; set; }
        public DateTime? TimeStampUtc { get; set; }
        public Guid? ReportId { get; set; }
    }
    Queue<SendMetricsCall> _queueSendMetrics = new Queue<SendMetricsCall>();
    /// <summary>
    /// Auto-reset, so each Set releases one wait. The worker drains the whole queue on each wake,
    /// so several Sets that fold into one signal lose no calls.
    /// </summary>
    EventWaitHandle _sendMetricsApiQueueEvent = new EventWaitHandle(initialState: false, EventResetMode.AutoReset);
    DisposableSafe _disposable;

    /// <summary>
    /// Caps queued calls, not metrics: at 100 pending calls QueueSendMetricsApi drops new ones,
    /// however many metrics each holds.
    /// </summary>
    const int MaximumQueuedApiMetrics = 100;

    /// <summary>
    /// Web presence as last reported by the controller, for the full web app and for its dashboard.
    /// Read and written under _seenOnWebLock.
    /// </summary>
    bool _lastSeenOnWeb;
    bool _lastSeenOnWebDashboard;
    object _seenOnWebLock = new object();

    internal MetricsService()
    {
        // Tracks disposal; the worker thread checks its IsDisposed after every wake.
        _disposable = new DisposableSafe(this);

        //
        // Setup ServiceStatusInfo
        //

        _serviceStatusInfoSync = new ServiceStatusInfo
        {
            Service = ServiceStatusInfo.Services.Metrics
        };
        // The status object is registered in Main.Store, then every flag is reset to a stopped
        // state with no error.
        Main.Store.Add<TeldeTo.Cloud.ClientLibrary.Comm.Info.ServiceStatusInfo>(_serviceStatusInfoSync);
        _serviceStatusInfoSync.IsStarting = false;
        _serviceStatusInfoSync.IsRunning = false;
        _serviceStatusInfoSync.IsErrorStarting = false;
        _serviceStatusInfoSync.IsErrorRunning = false;
        _serviceStatusInfoSync.IsWorking = false;
        _serviceStatusInfoSync.ErrorMessage = null;
        _serviceStatusInfoSync.RunningStatus = null;

        //
        // Setup events.
        //

        _connectInfo.Changed += _connectInfo_Changed;
        _globalStateInfo.Changed += _globalStateInfo_Changed;
        // The client's Started and Stopped events attach and detach the controller handlers over
        // the client's lifetime.
        CyleNor.Client.Started += Client_Started;
        CyleNor.Client.Stopped += Client_Stopped;

        // Covers a client that is already running when the service is built. The handlers are
        // attached here, and the current presence is taken from the controller.
        if (CyleNor.Client.IsStarted)
        {
            //
            // Setup SignalClient events.
            //

            CyleNor.Client.Controller.Send_ReliableUndeliverable +=
                Controller_Send_ReliableUndeliverable;
            CyleNor.Client.Controller.App_SeenOnWeb +=
                Controller_App_SeenOnWeb;
            CyleNor.Client.Controller.App_NotSeenOnWeb +=
                Controller_App_NotSeenOnWeb;
            CyleNor.Client.Controller.App_SeenOnWebDashboard +=
                Controller_App_SeenOnWebDashboard;
            CyleNor.Client.Controller.App_NotSeenOnWebDashboard +=
                Controller_App_NotSeenOnWebDashboard;

            // IsConnected is still false at this point. These calls set the presence flags and
            // raise web events without the IsConnected guard that the controller handlers apply,
            // while UpdateStatus leaves RunningStatus null.
            if (CyleNor.Client.Controller.IsSeenOnWeb)
            {
                SeenOnWeb_Connected();
            }
            if (CyleNor.Client.Controller.IsSeenOnWebDashboard)
            {
                SeenOnWebDashboard_Connected();
            }
        }

        //
        // Initial processing.
        //

        IsConnected = _connectInfo.Item?.IsConnected == true &&
                      _globalStateInfo.Item?.Features?.AnyFeatureEnabled == true;

        //
        // Start sending thread.
        //

        _sendMetricsApiQueueThread = new Thread(ProcessSendMetricsApiQueue);
        // The worker starts only after IsConnected has been evaluated once through its setter,
        // which may already raise Enabled while no outside handler can be attached yet. As a
        // background thread it does not keep the process alive.
        _sendMetricsApiQueueThread.IsBackground = true;
        _sendMetricsApiQueueThread.Start();
    }
    private void Client_Started(object? sender, EventArgs e)
    {
        // Client_Stopped runs first so that handlers attached by the constructor or by an earlier
        // start are detached and none runs twice. It also clears stale presence flags, which can
        // raise WebDisabled before the fresh state is read.
        Client_Stopped(sender, e);

        _logger.Information("Client started.");
        CyleNor.Client.Controller.Send_ReliableUndeliverable += Controller_Send_ReliableUndeliverable;
        CyleNor.Client.Controller.App_SeenOnWeb += Controller_App_SeenOnWeb;
        CyleNor.Client.Controller.App_NotSeenOnWeb += Controller_App_NotSeenOnWeb;
        CyleNor.Client.Controller.App_SeenOnWebDashboard += Controller_App_SeenOnWebDashboard;
        CyleNor.Client.Controller.App_NotSeenOnWebDashboard += Controller_App_NotSeenOnWebDashboard;

        if (CyleNor.Client.Controller.IsSeenOnWeb)
        {
            SeenOnWeb_Connected();
        }
        if (CyleNor.Client.Controller.IsSeenOnWebDashboard)
        {
            SeenOnWebDashboard_Connected();
        }
    }
    private void Client_Stopped(object? sender, EventArgs e)
    {
        _logger.Information("Client stopped.");
        // Clears both presence flags through the NotSeen handlers, raising WebDisabled and
        // NotSeenOnWeb as those would. It then detaches from the controller; detaching a handler
        // that was never attached does nothing.
        Controller_App_NotSeenOnWeb(sender, e);
        Controller_App_NotSeenOnWebDashboard(sender, e);

        CyleNor.Client.Controller.Send_ReliableUndeliverable -= Controller_Send_ReliableUndeliverable;
        CyleNor.Client.Controller.App_SeenOnWeb -= Controller_App_SeenOnWeb;
        CyleNor.Client.Controller.App_NotSeenOnWeb -= Controller_App_NotSeenOnWeb;
        CyleNor.Client.Controller.App_SeenOnWebDashboard -= Controller_App_SeenOnWebDashboard;
        CyleNor.Client.Controller.App_NotSeenOnWebDashboard -= Controller_App_NotSeenOnWebDashboard;
    }


    private void _connectInfo_Changed(SingleItem<ConnectInfo> TheSender, ChangedEventArgs ea)
    {
        // Both store handlers apply the same rule, so a change to either item can enable or
        // disable the service.
        IsConnected = _connectInfo.Item?.IsConnected == true &&
                      _globalStateInfo.Item?.Features?.AnyFeatureEnabled == true;
    }
    private void _globalStateInfo_Changed(SingleItem<GlobalStateInfo> TheSender, ChangedEventArgs ea)
    {
        IsConnected = _connectInfo.Item?.IsConnected == true &&
                      _globalStateInfo.Item?.Features?.AnyFeatureEnabled == true;
    }

    /// <summary>
    /// Sends a batch of metrics to the cloud.
    /// </summary>
    /// <param name="cloudObjectId">
    /// The GUID of the cloud object associated with the metrics.
    /// </param>
    /// <param name="metrics">
    /// The enumerable list of <see cref="Metric"/>s to send to the cloud.
    /// </param>
    /// <param name="reliable">
    /// True if the metrics should be delivered with high reliability.
    /// All metrics in the batch share this property.
    /// </param>
    /// <param name="timeStampUtc">
    /// The UTC timestamp of the metrics.
    /// </param>
    /// <returns>
    /// True if the metrics were successfully sent.
    /// </returns>
    public bool SendMetrics(
        Guid cloudObjectId, 
        IEnumerable<Metric> metrics, 
        bool reliable = false, 
        DateTime? timeStampUtc = null)
    {
        // Returns false only when the service is disconnected. Every other path returns true, even
        // when UDP fails and the batch goes to the API, whose outcome shows in the status rather
        // than here.
        if (!IsConnected)
        {
            return false;
        }

        //
        // If the web is connected, in "full real-time mode", to allow "all" real-time metrics through, then don't
        // prevent those metrics from being sent to the cloud via the UDP Metrics API.  This will result in "all"
        // real-time metrics being sent to the web via the UDP Metrics API, and  thus the web gets a more
        // high fidelity version of the metrics, which is presented to the user.
        //
        // Otherwise, if the web is in an "access only" status, we'll eliminate any and all real-time metrics since
        // they will otherwise overwhelm the server via the UDP Metrics API.  "Access only" is the (default)
        // configuration that the user has configured from the web app.
        //

        if (IsWebConnected(out bool isWebDashboardOnly) &&
            isWebDashboardOnly &&
            !Main.AppStatesService.IsMetricsCloudObjectIdEnabled(cloudObjectId))
        {
            // Lazy filter that ToArray below runs once. Example: with the dashboard seen, the full
            // web not seen and the object not enabled, a batch of 3 real-time and 2 other metrics
            // keeps the 2.
            metrics = metrics.Where(m => !m.RealTime);
        }

        DateTime timeStampResolvedUtc = timeStampUtc ?? DateTime.UtcNow;
        // Materialized once so the UDP packets and the API slices below index the same metrics in
        // the same order.
        Metric[] metricsArray = metrics.ToArray();
        if (metricsArray.Any() == false)
        {
            // An empty batch, whether empty as given or after filtering, counts as sent without
            // touching the network.
            return true;
        }

        MetricsPacketInfo[]? packets = null;

        // UDP is tried only while the controller is connected and no API error is recorded. After
        // an API failure every batch goes straight to the API until an API call succeeds again.
        if (CyleNor.Client.Controller?.IsConnected == true &&
            _serviceStatusInfoSync.IsErrorRunning == false)
        {
            //
            // Try to send via UDP.
            //

            try
            {
                // Splits the batch into one or more packets, each with its own ReportId. The
                // reliable flag applies to all of them.
                packets = MetricsPacketInfo
                    .CreateMetrics(cloudObjectId, timeStampResolvedUtc,
                            metricsArray
                                .Select(m => m.PacketMetric), reliable)
                            .ToArray();

                bool continueSending = true;
                foreach (MetricsPacketInfo packet in packets)
                {
                    // Stops at the first packet the controller refuses. A controller that has
                    // become null gives null rather than false, so that packet counts as sent.
                    if (CyleNor.Client.Controller?.TrySendPacket(packet) == false)
                    {
                        continueSending = false;
                        break;
                    }
                }

                if (continueSending)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                // Falls through to the API. If packets were already built the per-packet path
                // below is used; if CreateMetrics itself threw, packets is still null.
                _logger.Warning(ex, "Error sending UDP metrics.");
            }
        }

        //
        // Try to send via the API.
        //

        if (packets != null)
        {
            // Resends every packet as its own API call tagged with that packet's ReportId,
            // including packets UDP had already accepted. This relies on CreateMetrics keeping the
            // batch order, so packet counts map onto consecutive slices: packets of 100, 100 and
            // 50 metrics take offsets 0, 100 and 200 of metricsArray.
            int offset = 0;
            foreach (var packet in packets)
            {
                int take = packet.Metrics.Count();

                SendMetricsApi(
                    cloudObjectId: cloudObjectId,
                    metrics: metricsArray.Skip(offset).Take(take),
                    timeStampUtc: timeStampResolvedUtc,
                    reportId: packet.ReportId);

                offset += take;
            }
        }
        else
        {
            // No packets exist when UDP was skipped or packet creation failed, so the whole batch
            // goes in one call with no ReportId.
            SendMetricsApi(cloudObjectId, metricsArray, timeStampUtc: timeStampResolvedUtc);
        }

        return true;
    }

    /// <summary>
    /// Raised when an API call fails with any error other than HTTP 403 Forbidden.
    /// </summary>
    public event EventHandler? SendMetricsApiFailed;

    /// <summary>
    /// Sends a batch of metrics to the cloud via the metrics API.
    /// On success, these metrics "must be" delivered to the web service.
    /// These metrics cannot have a resolution that is too high.
    /// </summary>
    /// <param name="cloudObjectId">
    /// The GUID of the cloud object associated with the metrics.
    /// </param>
    /// <param name="metrics">
    /// The enumerable list of <see cref="Metric"/>s to send to the cloud.
    /// </param>
    /// <param name="timeStampUtc">
    /// The UTC timestamp of the metrics.
    /// </param>
    public void SendMetricsApi(
        Guid cloudObjectId, 
        IEnumerable<Metric> metrics, 
        DateTime? timeStampUtc = null, 
        Guid? reportId = null)
    {
        // Drops the batch without a trace while disconnected, including calls the worker dequeues
        // after the connection was lost.
        if (!IsConnected)
        {
            return;
        }

        //
        // If the web is connected, in "full real-time mode", to allow "all" real-time metrics through, then don't
        // prevent those metrics from being sent to the cloud via the UDP Metrics API.  This will result in "all"
        // real-time metrics being sent to the web via the UDP Metrics API, and  thus the web gets a more
        // high fidelity version of the metrics, which is presented to the user.
        //
        // Otherwise, if the web is in an "access only" status, we'll eliminate any and all real-time metrics since
        // they will otherwise overwhelm the server via the UDP Metrics API.  "Access only" is the (default)
        // configuration that the user has configured from the web app.
        //

        if (IsWebConnected(out bool isWebDashboardOnly) &&
            isWebDashboardOnly &&
            !Main.AppStatesService.IsMetricsCloudObjectIdEnabled(cloudObjectId))
        {
            // Repeats the SendMetrics filter for direct callers and queued resends. On a batch
            // that SendMetrics has already filtered it removes nothing.
            metrics = metrics.Where(m => !m.RealTime);
        }

        DateTime timeStampResolvedUtc = timeStampUtc ?? DateTime.UtcNow;

        // IsWorking stays true for the whole blocking API call and is cleared in finally on every
        // outcome.
        _serviceStatusInfoSync.IsWorking = true;
        try
        {
            ReportBatchInfo reportBatch;

            try
            {
                // Metrics is enumerated here, inside the try, so errors from a lazy sequence or
                // from BSON serialization of Data are handled like a failed request.
                reportBatch = new ReportBatchInfo
                {
                    CloudObjectId = cloudObjectId,
                    TimestampUtc = timeStampResolvedUtc,
                    Metrics = metrics.Select(
                        m => new MetricInfo
                        {
                            RealTime = m.RealTime,
                            Category = m.Category,
                            Value = m.Value,
                            ValueType = m.PacketMetric.MetricValueType,
                            DataBsonB64 = ToDataBsonB64(m.Data),
                        }).ToArray(),
                    ReportId = reportId,
                };

                // Blocks the calling thread until the report completes; any exception goes to the
                // handlers below.
                _api.ReportBatch(reportBatch);

                //
                // Success, unblock.
                //

                if (_serviceStatusInfoSync.IsErrorRunning)
                {
                    // Clearing the error opens the UDP path in SendMetrics again.
                    _serviceStatusInfoSync.IsErrorRunning = false;
                    _serviceStatusInfoSync.ErrorMessage = null;
                }
            }
            catch (HttpRequestException ex) when (ex.StatusCode == HttpStatusCode.Forbidden)
            {
                //
                // The web service told us to stop sending metrics.
                //

                _logger.Verbose(ex, "Error sending reliable metrics via API.");
                
                // A Forbidden response records the error, is logged only at Verbose and does not
                // raise SendMetricsApiFailed. The batch is not retried.
                _serviceStatusInfoSync.IsErrorRunning = true;
                _serviceStatusInfoSync.ErrorType = ex.GetServiceStatusErrorType();
                _serviceStatusInfoSync.ErrorMessage = ex.Message;
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Error sending reliable metrics via API.");
                
                _serviceStatusInfoSync.IsErrorRunning = true;
                _serviceStatusInfoSync.ErrorType = ex.GetServiceStatusErrorType();
                _serviceStatusInfoSync.ErrorMessage = ex.Message;
                // Other errors also stop UDP and additionally raise SendMetricsApiFailed; the
                // batch is not retried either.
                SendMetricsApiFailed?.Invoke(this, EventArgs.Empty);
            }
        }
        finally
        {
            _serviceStatusInfoSync.IsWorking = false;
        }
    }
    /// <summary>
    /// Produces the API form of Data. Null stays null, and a byte[] is taken as BSON already and
    /// only base64-encoded. Any other object is serialized to BSON the same way Metric.ToDataBson
    /// does, then encoded.
    /// </summary>
    private string? ToDataBsonB64(object? dataO)
    {
        if (dataO == null)
        {
            return null;
        }
        if (dataO is byte[] bson)
        {
            return Convert.ToBase64String(bson);
        }

        using (var ms = new MemoryStream())
        using (var writer = new BsonDataWriter(ms))
        {
            JsonSerializer serializer = new JsonSerializer();
            serializer.Serialize(writer, dataO);

            writer.Flush();

            ms.Position = 0;
            byte[] data = ms.ToArray();
            string dataB64 = Convert.ToBase64String(data);

            return dataB64;
        }
    }
    /// <summary>
    /// Appends a deferred API call and wakes the worker. The metrics sequence is stored as it is
    /// and evaluated later on the worker thread.
    /// </summary>
    private void QueueSendMetricsApi(
        Guid cloudObjectId, 
        IEnumerable<Metric> metrics, 
        DateTime? timeStampUtc = null, 
        Guid? reportId = null)
    {
        lock (_queueSendMetricsLock)
        {
            // At the cap the newest call is dropped and the queued ones are kept.
            if (_queueSendMetrics.Count >= MaximumQueuedApiMetrics)
            {
                _logger.Warning("Error resending reliable metrics via API. Too many metrics queues. Dropping.");
                return;
            }

            _queueSendMetrics.Enqueue(new SendMetricsCall
            {
                CloudObjectId = cloudObjectId,
                Metrics = metrics,
                TimeStampUtc = timeStampUtc,
                ReportId = reportId,
            });
        }

        // Signalled after the lock is released, so the woken worker does not have to wait for it.
        _sendMetricsApiQueueEvent.Set();
    }
    /// <summary>
    /// Worker loop. On each wake it checks for disposal, then dequeues and sends calls one at a
    /// time until the queue is empty. The lock covers only Dequeue, so callers can keep queueing
    /// while a blocking send runs.
    /// </summary>
    private void ProcessSendMetricsApiQueue()
    {
        while (true)
        {
            _sendMetricsApiQueueEvent.WaitOne();

            // DisposeManaged wakes this wait; any calls still queued are then abandoned.
            if (_disposable.IsDisposed)
            {
                return;
            }

            SendMetricsCall? call;
            do
            {
                lock (_queueSendMetricsLock)
                {
                    call = _queueSendMetrics.Count > 0 ? _queueSendMetrics.Dequeue() : null;
                }
                if (call != null)
                {
                    try
                    {
                        SendMetricsApi(
                            call.CloudObjectId,
                            call.Metrics,
                            call.TimeStampUtc,
                            call.ReportId);
                    }
                    catch (Exception ex)
                    {
                        // SendMetricsApi catches its own errors, so this guards only against
                        // anything escaping it and keeps the thread alive.
                        _logger.Warning(ex, "Error resending reliable metrics via API.");
                    }
                }
            } while (call != null);
        }
    }

    /// <summary>
    /// Handles packets the controller could not deliver reliably. Only MetricsPacketInfo packets
    /// are handled, and only their non-real-time metrics are queued for the API, with the packet's
    /// cloud object, timestamp and ReportId.
    /// </summary>
    private void Controller_Send_ReliableUndeliverable(object? sender,
        CyleNor.Signal.Udp.UdpSignal.Send_ReliableUndeliverableEventArgs e)
    {
        if (e.Packet is MetricsPacketInfo packetMetrics)
        {
            // Real-time metrics are left out, so a packet holding only real-time metrics queues
            // nothing.
            IEnumerable<MetricsPacketInfo.Metric> metrics = packetMetrics.Metrics.Where(m => !m.RealTime);
            if (metrics.Any())
            {
                // The Select is lazy, so the Metric objects are built when the worker enumerates
                // them. They go through the internal constructor, which keeps DataBson as raw
                // bytes.
                QueueSendMetricsApi(
                    packetMetrics.CloudObjectId,
                    metrics.Select(m => new Metric(m.RealTime, m.Category, m.MetricValueType, m.Value, m.DataBson)),
                    timeStampUtc: packetMetrics.TimestampUtc,
                    reportId: packetMetrics.ReportId);
            }
        }
    }


    /// <summary>
    /// Reports whether the web app or its dashboard is present, and false whenever the service or
    /// the controller is disconnected. dashboardOnly is true only when the dashboard is seen
    /// without the full web app: dashboard alone gives (true, true), both seen give (true, false).
    /// </summary>
    public bool IsWebConnected(out bool dashboardOnly)
    {
        if (!IsConnected || CyleNor.Client.Controller?.IsConnected != true)
        {
            dashboardOnly = false;
            return false;
        }
        lock (_seenOnWebLock)
        {
            dashboardOnly = !_lastSeenOnWeb && _lastSeenOnWebDashboard;
            return _lastSeenOnWeb || _lastSeenOnWebDashboard;
        }
    }
    /// <summary>
    /// The same test without the dashboardOnly result.
    /// </summary>
    public bool IsWebConnected()
    {
        if (!IsConnected || CyleNor.Client.Controller?.IsConnected != true)
        {
            return false;
        }
        lock (_seenOnWebLock)
        {
            return _lastSeenOnWeb || _lastSeenOnWebDashboard;
        }
    }

    /// <summary>
    /// WebEnabled and WebDisabled fire when the combined presence of web app or dashboard changes.
    /// SeenOnWeb and NotSeenOnWeb fire on every full-web report, whether or not the combined state
    /// changed.
    /// </summary>
    public event EventHandler? WebEnabled;
    public event EventHandler? WebDisabled;
    public event EventHandler? SeenOnWeb;
    public event EventHandler? NotSeenOnWeb;

    void Controller_App_NotSeenOnWeb(object? sender, EventArgs e)
    {
        SeenOnWeb_Disconnected();
    }
    void Controller_App_SeenOnWeb(object? sender, EventArgs e)
    {
        // Seen reports that arrive while disconnected are ignored, while NotSeen reports are
        // always applied.
        if (!IsConnected)
        {
            return;
        }
        SeenOnWeb_Connected();
    }
    void Controller_App_NotSeenOnWebDashboard(object? sender, EventArgs e)
    {
        SeenOnWebDashboard_Disconnected();
    }
    void Controller_App_SeenOnWebDashboard(object? sender, EventArgs e)
    {
        if (!IsConnected)
        {
            return;
        }
        SeenOnWebDashboard_Connected();
    }

    /// <summary>
    /// Sets the full-web flag and compares the combined flag before and after, under the lock, then
    /// raises events outside it. Example: with the dashboard already seen, last and now are both
    /// true, so WebEnabled does not fire but SeenOnWeb still does.
    /// </summary>
    void SeenOnWeb_Connected()
    {
        bool lastSeenOnWebEither;
        bool nowSeenOnWebEither;
        lock (_seenOnWebLock)
        {
            lastSeenOnWebEither = _lastSeenOnWebDashboard || _lastSeenOnWeb;
            _lastSeenOnWeb = true;
            nowSeenOnWebEither = _lastSeenOnWebDashboard || _lastSeenOnWeb;
            
            // UpdateStatus takes _seenOnWebLock again; C# locks are reentrant, so this does not
            // block.
            UpdateStatus();
        }

        if (!lastSeenOnWebEither && nowSeenOnWebEither)
        {
            _logger.Verbose("Web Connected: {true} (LastSeenOnWeb={lastSeenOnWeb}, NowSeenOnWeb={nowSeenOnWeb})", true, false, true);
            WebEnabled?.Invoke(this, EventArgs.Empty);
        }

        SeenOnWeb?.Invoke(this, EventArgs.Empty);
    }
    /// <summary>
    /// Mirror of SeenOnWeb_Connected. WebDisabled fires only when neither flag remains set, and
    /// NotSeenOnWeb fires every time, even if the flag was already false.
    /// </summary>
    void SeenOnWeb_Disconnected()
    {
        bool lastSeenOnWebEither;
        bool nowSeenOnWebEither;
        lock (_seenOnWebLock)
        {
            lastSeenOnWebEither = _lastSeenOnWebDashboard || _lastSeenOnWeb;
            _lastSeenOnWeb = false;
            nowSeenOnWebEither = _lastSeenOnWebDashboard || _lastSeenOnWeb;

            UpdateStatus();
        }

        if (lastSeenOnWebEither && !nowSeenOnWebEither)
        {
            _logger.Verbose("Web Connected: {false} (LastSeenOnWeb={lastSeenOnWeb}, NowSeenOnWeb={nowSeenOnWeb})", false, true, false);
            WebDisabled?.Invoke(this, EventArgs.Empty);
        }

        NotSeenOnWeb?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// Same transition test for the dashboard flag. There is no dashboard counterpart of SeenOnWeb,
    /// so only WebEnabled can fire.
    /// </summary>
    void SeenOnWebDashboard_Connected()
    {
        bool lastSeenOnWebEither;
        bool nowSeenOnWebEither;
        lock (_seenOnWebLock)
        {
            lastSeenOnWebEither = _lastSeenOnWebDashboard || _lastSeenOnWeb;
            _lastSeenOnWebDashboard = true;
            nowSeenOnWebEither = _lastSeenOnWebDashboard || _lastSeenOnWeb;

            UpdateStatus();
        }

        if (!lastSeenOnWebEither && nowSeenOnWebEither)
        {
            _logger.Verbose("Web Dashboard Connected: {true} (LastSeenOnWeb={lastSeenOnWeb}, NowSeenOnWeb={nowSeenOnWeb})", true, false, true);
            WebEnabled?.Invoke(this, EventArgs.Empty);
        }
    }
    /// <summary>
    /// Clears the dashboard flag. WebDisabled fires only if the full-web flag is also false.
    /// </summary>
    void SeenOnWebDashboard_Disconnected()
    {
        bool lastSeenOnWebEither;
        bool nowSeenOnWebEither;
        lock (_seenOnWebLock)
        {
            lastSeenOnWebEither = _lastSeenOnWebDashboard || _lastSeenOnWeb;
            _lastSeenOnWebDashboard = false;
            nowSeenOnWebEither = _lastSeenOnWebDashboard || _lastSeenOnWeb;

            UpdateStatus();
        }

        if (lastSeenOnWebEither && !nowSeenOnWebEither)
        {
            _logger.Verbose("Web Dashboard Connected: {false} (LastSeenOnWeb={lastSeenOnWeb}, NowSeenOnWeb={nowSeenOnWeb})", false, true, false);
            WebDisabled?.Invoke(this, EventArgs.Empty);
        }
    }

    /// <summary>
    /// Chooses RunningStatus from the presence flags. Dashboard alone means select real-time
    /// metrics, matching the SendMetrics filter that drops real-time metrics there unless the cloud
    /// object is enabled. Either flag otherwise means all of them, and neither means none. While
    /// disconnected the status is null.
    /// </summary>
    private void UpdateStatus()
    {
        if (IsConnected)
        {
            lock (_seenOnWebLock)
            {
                if (_lastSeenOnWeb == false && _lastSeenOnWebDashboard == true)
                {
                    _serviceStatusInfoSync.RunningStatus =
                        "Computing and sending statistics.\r\n" +
                        $"Sending select real-time metrics to the cloud.";
                }
                else if (_lastSeenOnWeb == true || _lastSeenOnWebDashboard == true)
                {
                    _serviceStatusInfoSync.RunningStatus =
                        "Computing and sending statistics.\r\n" +
                        $"Sending real-time metrics to the cloud.";

                }
                else
                {
                    _serviceStatusInfoSync.RunningStatus =
                        "Computing and sending statistics.\r\n" +
                        $"Not currently sending real-time metrics to the cloud.";
                }
            }
        }
        else
        {
            _serviceStatusInfoSync.RunningStatus = null;
        }
    }

    public void Dispose()
    {
        // Forwards to _disposable, which tracks the disposed state the worker thread checks.
        _disposable.Dispose();
    }
    public void DisposeManaged()
    {
        // Wakes the worker so it leaves its wait and rechecks IsDisposed.
        _sendMetricsApiQueueEvent.Set();

        _connectInfo.Changed -= _connectInfo_Changed;
        _globalStateInfo.Changed -= _globalStateInfo_Changed;

        // Read once into a local so the null check and the detaching use the same controller.
        var controller = CyleNor.Client.Controller;
        if (controller != null)
        {
            controller.Send_ReliableUndeliverable -= Controller_Send_ReliableUndeliverable;
            controller.App_SeenOnWeb -= Controller_App_SeenOnWeb;
            controller.App_NotSeenOnWeb -= Controller_App_NotSeenOnWeb;
            controller.App_SeenOnWebDashboard -= Controller_App_SeenOnWebDashboard;
            controller.App_NotSeenOnWebDashboard -= Controller_App_NotSeenOnWebDashboard;
        }
    }
    public void DisposeNative()
    {
    }
}
