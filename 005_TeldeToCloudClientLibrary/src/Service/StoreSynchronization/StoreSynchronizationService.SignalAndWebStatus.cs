/*
 * Keeps the synchronization service's view of signal and web presence, turns background errors
 * into service status, and defines helpers for matching local store objects with cloud entries.
 * Signal-server and app callbacks flip flags under `_cloudSyncLock` or `_seenOnWebLock`, then
 * refresh signal status outside the lock. When the app is first seen on web, every storable whose
 * rule waits for web presence is touched so change tracking picks it up again. Two JSON converters
 * read and write unsigned integers. Disposal flushes pending change tracking before stopping the
 * client and detaching store events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using BelviRo.Disposable;
using BelviRo.Messaging;
using BelviRo.OmniStore;
using Newtonsoft.Json;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.Tags;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using CyleNor.SignalClient.Settings;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
    public partial class StoreSynchronizationService : IDisposableSafe
    {
        /// <summary>
        /// Each logger takes an empty private record as its Serilog context type, so signal,
        /// change-tracking, valid-for, update and force messages carry distinct source contexts and
        /// can be filtered apart.
        /// </summary>
        private static ILogger _trace = Log.ForContext<StoreSynchronizationService>();
        private static ILogger _traceSignal = Log.ForContext<TraceSignal>();
        private record TraceSignal();
     
        private static readonly TimeSpan FastStartRetryInterval = TimeSpan.FromMinutes(10);
        /// <summary>
        /// Static message sender keyed by the service type and the field name, so listeners can
        /// subscribe to the event without holding a service instance.
        /// </summary>
        public static readonly MessageSenderStatic OnFullyStarted = new MessageSenderStatic(typeof(StoreSynchronizationService), nameof(OnFullyStarted));
        private static readonly int MaximumInitialTimeoutRetries = 8;

        /// <summary>
        /// Only logs the lost-packet count and raises `_forceValidFor`, and the count is not kept.
        /// The flag is written under `_cloudSyncLock` so the write is serialized with other code
        /// holding that lock.
        /// </summary>
        private void SignalServer_ReliableUndeliverable(ulong undeliverableCount)
        {
            _traceSignal.Warning("Received reliable packets lost: {undeliverableCount}", undeliverableCount);
            lock(_cloudSyncLock)
            {
                _forceValidFor = true;
            }
        }

        /// <summary>
        /// Returns true when the global state reports a Plus subscription or any enabled feature,
        /// and null otherwise, never false. A missing global state gives null, and so does one with
        /// neither flag set.
        /// </summary>
        public bool? IsSubscribedWithFeatures
        {
            get
            {
                var globalState = CurrentGlobalState;
                if (globalState?.Plus?.IsSubscribed == true || globalState?.Features?.AnyFeatureEnabled == true)
                    return true;
                return null;
            }
        }

        /// <summary>
        /// True while the signal is connected and the last web event was "seen". Otherwise false
        /// only after `StartedAt` has run longer than `SeenOnWebAfterStartMS`. Before that, or when
        /// `StartedAt` is null, it still reports true as a start-up grace period.
        /// </summary>
        public bool SeenOnWeb
        {
            get
            {
                lock (_seenOnWebLock)
                {
                    if (SignalConnected && _lastSeenOnWeb)
                        return true;
                    if (StartedAt != null && StartedAt.ElapsedMilliseconds > SeenOnWebAfterStartMS)
                        return false;

                    return true;
                }
            }
        }

        /// <summary>
        /// Ignored until the service has started. The flag is tested and set under the lock, so
        /// only the false-to-true transition logs and triggers work, and repeated calls return
        /// early.
        /// </summary>
        private void App_SeenOnWeb()
        {
            if (!IsStarted)
                return;

            lock(_seenOnWebLock)
            {
                if (_lastSeenOnWeb)
                    return;

                _traceSignal.Information("Seen on web.");
                _lastSeenOnWeb = true;
            }

            // Called after the lock is released, so status work does not run while
            // `_seenOnWebLock` is held.
            UpdateSignalStatus();

            // Trigger a "touch" for each item that can only be synchronized when seen on web.
            // This way, any pending sync tasks will be able to go through on the next check.
            using (Main.Store.UsingLockContext())
            {
                // The whole scan and its exchanges run inside the store's lock context.
                foreach (var storable in Main.Store.GetObjects(true).OfType<ICloudStorable>())
                {
                    var rule = storable.GetAttribute<CloudSynchronizationRuleAttribute>();
                    if (rule.SynchronizeChangesOnlyWhenSeenOnWeb)
                        Main.Store.Exchange(storable, storable);
                }
            }

            // Null-conditional because `DisposeManaged` sets `_changeTracking` to null. The
            // throttled call lets the touched items be processed soon without an immediate pass.
            _changeTracking?.CallThrottled();
        }

        /// <summary>
        /// Mirrors `App_SeenOnWeb` but has no `IsStarted` check. It acts only on a true-to-false
        /// transition and defers the status update until the lock is released.
        /// </summary>
        private void App_NotSeenOnWeb()
        {
            bool updateSignalStatus = false;

            lock (_seenOnWebLock)
            {
                if (_lastSeenOnWeb)
                {
                    _traceSignal.Information("Not seen on web.");
                    _lastSeenOnWeb = false;
                    updateSignalStatus = true;
                }
            }

            if (updateSignalStatus)
                UpdateSignalStatus();
        }

        /// <summary>
        /// The setting has no stored bool. It is true exactly when a `SignalPreferQuickTcpFallback`
        /// object exists in the store.
        /// </summary>
        private PersistentInfo SignalServer_LoadPersistentSettings()
        {
            return new PersistentInfo
            {
                PreferQuickTcpFallback = Main.Store.GetFirstObject<SignalPreferQuickTcpFallback>() != null,
            };
        }

        /// <summary>
        /// True stores a marker object. False passes null for that type, and loading treats the
        /// absence of any such object as false.
        /// </summary>
        private void SignalServer_SavePersistentSettings(PersistentInfo persistent)
        {
            if (persistent.PreferQuickTcpFallback)
            {
                Main.Store.SetPersistent(new SignalPreferQuickTcpFallback());
            }
            else
            {
                Main.Store.SetPersistent<SignalPreferQuickTcpFallback>(null);
            }
        }

        /// <summary>
        /// Each error field is read once into a local so the null test and the uses see the same
        /// object. A valid-for error takes precedence over a change-tracking error. When neither is
        /// set, only `IsErrorRunning` is cleared, and `ErrorType` and `ErrorMessage` keep their
        /// last values.
        /// </summary>
        private void UpdateErrorRunning()
        {
            var errorRunningValidFor = _errorRunningValidFor;
            var errorRunningChangeTracking = _errorRunningChangeTracking;

            if (errorRunningValidFor != null)
            {
                _serviceStatusInfoSync.ErrorType = errorRunningValidFor.GetServiceStatusErrorType();
                _serviceStatusInfoSync.ErrorMessage = errorRunningValidFor.Message;
                _serviceStatusInfoSync.IsErrorRunning = true;
            }
            else if (errorRunningChangeTracking != null)
            {
                _serviceStatusInfoSync.ErrorType = errorRunningChangeTracking.GetServiceStatusErrorType();
                _serviceStatusInfoSync.ErrorMessage = errorRunningChangeTracking.Message;
                _serviceStatusInfoSync.IsErrorRunning = true;
            }
            else
            {
                _serviceStatusInfoSync.IsErrorRunning = false;
            }
        }

        private static ILogger _traceChangeTracking = Log.ForContext<TraceChangeTracking>();
        private record TraceChangeTracking();

        /// <summary>
        /// The fast change-tracking interval is one second and the slow one is one minute.
        /// </summary>
        private static readonly TimeSpan ChangeTrackingInterval = TimeSpan.FromSeconds(1);
        private static readonly TimeSpan ChangeTrackingSlowInterval = TimeSpan.FromMinutes(1);

        /// <summary>
        /// 60 * 1000 ms is one minute between valid-for checks.
        /// </summary>
        private static readonly int ValidForCheckIntervalMs = 60 * 1000;
        private static ILogger _traceValidFor = Log.ForContext<TraceValidFor>();

        private record TraceValidFor();

        private static ILogger _traceUpdate = Log.ForContext<TraceUpdate>();
        private record TraceUpdate();

        private static ILogger _traceForce = Log.ForContext<TraceForce>();
        private record TraceForce();

        /// <summary>
        /// Writes a ulong as a plain JSON integer when it fits in a long. For example, 42 is
        /// written as 42. Larger values such as ulong.MaxValue are written as a Base-64 string of
        /// their eight bytes.
        /// </summary>
        private class BinaryStringToUInt64Converter : JsonConverter
        {
            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                // A null value is written as JSON null.
                if (value == null)
                {
                    writer.WriteValue((long?)null);
                    return;
                }

                if (value is ulong)
                {
                    var asUInt64 = (ulong)value;
                    if (asUInt64 <= long.MaxValue)
                    {
                        writer.WriteValue((long)asUInt64);
                        return;
                    }
                }

                // Fallback to Base-64 for backwards compatibility.
                var asUInt64Bytes = BitConverter.GetBytes((ulong)value);
                // Bytes are reversed on big-endian hosts so the string always holds little-endian
                // order, matching what `ReadJson` expects.
                if (!BitConverter.IsLittleEndian)
                    Array.Reverse(asUInt64Bytes);
                writer.WriteValue(Convert.ToBase64String(asUInt64Bytes));
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
            {
                // Null tokens are accepted only when the target type is `Nullable<>`, and a
                // non-nullable ulong target throws.
                bool isNullable = objectType.GetTypeInfo().IsGenericType && (objectType.GetGenericTypeDefinition() == typeof(Nullable<>));
                if (reader.TokenType == JsonToken.Null)
                {
                    if (!isNullable)
                        throw new JsonSerializationException("Cannot convert null to UInt64.");

                    return null;
                }

                if (reader.TokenType == JsonToken.Integer)
                {
                    if (reader.Value is long)
                    {
                        var asInt64 = (long)reader.Value;
                        // The cast reinterprets the bits, so a negative long such as -1 reads as
                        // 18446744073709551615.
                        return (ulong)asInt64;
                    }
                    // Any other boxed integer type goes through `Convert.ToUInt64`.
                    return Convert.ToUInt64(reader.Value);
                }

                if (reader.TokenType == JsonToken.String)
                {
                    // The string is Base-64 decoded and then read as a ulong from its first eight
                    // bytes, after reversing on big-endian hosts.
                    var asUInt64Bytes = Convert.FromBase64String((string)reader.Value);
                    if (!BitConverter.IsLittleEndian)
                        Array.Reverse(asUInt64Bytes);
                    return BitConverter.ToUInt64(asUInt64Bytes, 0);
                }

                throw new JsonSerializationException($"Expected string but got {reader.TokenType}.");
            }

            public override bool CanConvert(Type objectType)
            {
                // Both plain and nullable ulong are claimed, which is why `ReadJson` must handle
                // null tokens.
                if (objectType == typeof(UInt64) || objectType == typeof(UInt64?))
                    return true;

                return false;
            }
        }

        /// <summary>
        /// Writes a uint widened to Int64 so values above int.MaxValue stay positive. For example,
        /// 4000000000 is written as 4000000000 rather than a negative int. Anything that is not a
        /// uint is written as null.
        /// </summary>
        private class UInt32Converter : JsonConverter
        {
            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                if (value is uint)
                {
                    var asUInt32 = (uint)value;
                    writer.WriteValue((long)asUInt32); // Use Int64 to avoid sign confusion.
                }
                else
                {
                    writer.WriteValue((int?)null);
                }
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
            {
                bool isNullable = objectType.GetTypeInfo().IsGenericType && (objectType.GetGenericTypeDefinition() == typeof(Nullable<>));

                // Null tokens are allowed only for `Nullable<uint>` targets.
                if (reader.TokenType == JsonToken.Null)
                {
                    if (!isNullable)
                        throw new JsonSerializationException("Cannot convert null to UInt64.");

                    return null;
                }

                if (reader.TokenType == JsonToken.Integer)
                {
                    if (reader.Value is long)
                    {
                        var asInt64 = (long)reader.Value;
                        // A long outside 0..uint.MaxValue skips this branch and the int branch,
                        // then reaches `Convert.ToUInt32`, which throws `OverflowException`. For
                        // example, -1 read as a long ends there.
                        if (asInt64 >= 0 && asInt64 <= uint.MaxValue)
                            return (uint)asInt64;
                    }
                    if (reader.Value is int)
                    {
                        var asInt32 = (int)reader.Value;
                        // A boxed int is reinterpreted bit for bit, so -1 becomes 4294967295.
                        return (uint)asInt32;
                    }
                    return Convert.ToUInt32(reader.Value);
                }

                throw new JsonSerializationException($"Expected Integer but got {reader.TokenType}.");
            }

            public override bool CanConvert(Type objectType)
            {
                // Both plain and nullable uint are claimed.
                if (objectType == typeof(UInt32) || objectType == typeof(UInt32?))
                    return true;

                return false;
            }
        }

        /// <summary>
        /// Pairs a local storable with its store id, cloud keys, type name and sync record, so one
        /// value can be carried through comparison with cloud data.
        /// </summary>
        private class StorableWithMetadata
        {
            public Guid StoreObjectId { get; set; }
            public ICloudStorable Storable { get; set; }
            public string CloudPersistentKey { get; set; }
            public string CloudParentPersistentKey { get; set; }

            /// <summary>
            /// Important: Use the assembly qualified type name, since this
            /// value will be used to generate <see cref="Type"/> instances.
            /// </summary>
            public string TypeName { get; set; }

            public CloudStoreSynchronizationInfo SynchronizationInfo { get; set; }

            public Type CreateType()
            {
                // `Type.GetType(string)` returns null for an unknown name and throws for a null
                // name.
                return Type.GetType(TypeName);
            }
        }

        /// <summary>
        /// Groups cloud entries and local storables that share one `Key`. Parent key and type name
        /// come from the first local entry when there is one, else from the first cloud entry, else
        /// null.
        /// </summary>
        private class CloudLocalStorableGroup
        {
            public string Key { get; set; }
            public IEnumerable<CloudStorableTypedInfo> Cloud { get; set; }
            public IEnumerable<StorableWithMetadata> Local { get; set; }
            public string CloudParentPersistentKey
            {
                get
                {

                    if (Local?.Any() == true)
                        return Local.First().CloudParentPersistentKey;
                    else if (Cloud?.Any() == true)
                        return Cloud.First().ParentKey;
                    else
                        return null;
                }
            }

            public string TypeName
            {
                get
                {
                    if (Local?.Any() == true)
                        return Local.First().TypeName;
                    else if (Cloud?.Any() == true)
                        return Cloud.First().Type;
                    else
                        return null;
                }
            }

            /// <summary>
            /// Any exception from type resolution is swallowed and null is returned. A group with
            /// no entries, whose `TypeName` is null, therefore yields null instead of throwing.
            /// </summary>
            public Type CreateType()
            {
                try
                {
                    return Type.GetType(TypeName);
                }
                catch { }
                return null;
            }
        }

        /// <summary>
        /// Carries an `IsTimeout` flag with the exception message. The parameterless constructor
        /// leaves it false.
        /// </summary>
        private class RetrySynchronizationException : Exception
        {
            public bool IsTimeout { get; }

            public RetrySynchronizationException() :
                base()
            {
            }

            public RetrySynchronizationException(string message, bool isTimeout = false, bool deleteGroupOnRetry = false) :
                base(message)
            {
                IsTimeout = isTimeout;
            }
        }

        /// <summary>
        /// Clears the local state of the synchronization for the specified storable.
        /// </summary>
        /// <param name="store"></param>
        /// <param name="storable"></param>
        /// <param name="recursive"></param>
        public static void ClearCloudSynchronizationState(Store store, IStorable storable, bool recursive = true)
        {
            // Every `CloudStoreSynchronizationInfo` attached to this storable is removed along
            // with its persistent and non-persistent children. The walk then descends depth-first
            // through store children when `recursive` is true. With `recursive` false, only the
            // given storable is cleared.
            using (store.UsingLockContext())
            {
                // Clear this level.
                foreach (var cloudSyncInfo in store.GetObjects<CloudStoreSynchronizationInfo>(storable))
                    store.Remove(cloudSyncInfo, ShouldRemoveNonPersistentChildren: true, ShouldRemovePersistentChildren: true);

                // Clear children.
                if (recursive)
                {
                    foreach (var child in store.GetChildren(storable))
                        ClearCloudSynchronizationState(store, child, recursive);
                }
            }
        }

        /// <summary>
        /// Gets the current global state.
        /// This will likely be null if this ClientService is unable to connect to the cloud.
        /// </summary>
        private GlobalStateInfo CurrentGlobalState
        {
            get
            {
                // Returns only the first `GlobalStateInfo` in the store, or null when there is
                // none.
                return Main.Store.GetFirstObject<GlobalStateInfo>();
            }
        }

        /// <summary>
        /// Each stored `GlobalStateInfo` whose `LocalVersion` differs from `CurrentLocalVersion` is
        /// removed from the store, and its cloud sync record is cleared with a null parent.
        /// </summary>
        private void CleanUpGlobalState()
        {
            // Remove any locally stored GlobalStateInfo that has an outdated local version.
            foreach (var globalStateInfo in Main.Store.GetObjects<GlobalStateInfo>())
            {
                if (globalStateInfo.LocalVersion != GlobalStateInfo.CurrentLocalVersion)
                {
                    Main.Store.Remove(globalStateInfo);
                    _cloudStoreSync.Clear(globalStateInfo, (ICloudStorableParent)null);
                }
            }
        }

        /// <summary>
        /// Ignores local changes to the specified storable, storing a weak
        /// reference, which means the storable can be picked up by the GC.
        ///
        /// The storable needs to be strongly referenced at least until the state change
        /// is triggered, otherwise it will be GC-ed and will no longer be ignored.
        /// </summary>
        /// <param name="storable"></param>
        public void IgnoreLocalStorableWeak(IStorable storable)
        {
            // A null storable is only logged and never recorded.
            if (storable == null)
            {
                _trace.Warning("Attempted to ignore a null storable.");
                return;
            }

            // ConditionalWeakTable.Add would throw if we attempted to add an object
            // that's already in the collection, so we use TryAdd to avoid throwing.
            if (!_ignoredLocalStorables.TryAdd(storable, null))
                _trace.Warning("Attempted to ignore a storable that is already ignored: {storableType}.", storable.GetType().GetPartialAssemblyQualifiedName());
        }

        /// <summary>
        /// The table stores null values, so only key presence matters. The result is true while the
        /// storable is still alive and was added, and false for null.
        /// </summary>
        private bool IsIgnoredLocalStorable(IStorable storable)
        {
            if (storable == null)
            {
                _trace.Warning("Attempted to check if a null storable is ignored.");
                return false;
            }

            return _ignoredLocalStorables.TryGetValue(storable, out var storableNull);
        }

        /// <summary>
        /// One pending local change. `SortedNode` holds the change's own node in a `LinkedList`, so
        /// it can be located or unlinked there without searching.
        /// </summary>
        private class StoreChange
        {
            public LinkedListNode<StoreChange> SortedNode { get; set; }
            public ChangeTypes ChangeType { get; set; }
            public ICloudStorable Item { get; set; }
            public Type ItemType { get; set; }
            public Guid StoreObjectId { get; set; }
            public CloudStoreSynchronizationInfo SyncInfo { get; set; }
            public CloudSynchronizationRuleAttribute Rule { get; set; }
            public Guid ChangeId { get; set; }
            public string CloudPersistentKey { get; set; }
            public string CloudParentPersistentKey { get; set; }
            public bool ForceRemoveFromCloud { get; set; }

            public enum ChangeTypes
            {
                Added,
                Changed,
                Removed
            };
        }

        public void Dispose()
        {
            _disposableSafe.Dispose();
        }

        /// <summary>
        /// Pending changes are flushed with throttling off while the store handlers and client are
        /// still active. The valid-for handler is detached before the timer is disposed, and the
        /// store handlers are detached before change tracking is torn down so no new work arrives.
        /// </summary>
        public void DisposeManaged()
        {
            // Before stopping the services, attempt to process any remaining change tracking.
            _traceChangeTracking.Verbose("Disposing StoreSynchronizationService, processing remaining changes...");
            // The returned count is the number of changes processed and is only used for logging.
            var changeTrackingCount = ProcessChangeTrackingWork(ChangeTrackingOptions.NoThrottling);
            _traceChangeTracking.Verbose("Processed {count} changes.", changeTrackingCount);

            CyleNor.Client.Stop(true, true);
            _validForTimer.Elapsed -= _validForTimer_Elapsed;
            _validForTimer.Dispose();

            Main.Store.ItemAdded_Synchronous -= Store_ItemAdded_Synchronous;
            Main.Store.ItemChanged_Synchronous -= Store_ItemChanged_Synchronous;
            Main.Store.ItemRemoving_Synchronous -= Store_ItemRemoving_Synchronous;
            var changeTracking = _changeTracking;
            var changeTrackingSlow = _changeTrackingSlow;
            // Fields are cleared before disposal so code such as `App_SeenOnWeb` sees null through
            // its null-conditional call rather than a disposed instance.
            _changeTracking = null;
            _changeTrackingSlow = null;
            changeTracking?.Dispose();
            changeTrackingSlow?.Dispose();
            _cloudStoreSync.Dispose();
            _checkSoon.Dispose();
            _startRetry.Dispose();
            _startRetryNow.Dispose();
        }

        /// <summary>
        /// This class has nothing unmanaged to release here.
        /// </summary>
        public void DisposeNative()
        {
        }
    }
}
