/*
 * Keeps local store objects in step with their cloud copies. Expiry passes, Signal change
 * notifications and explicit requests all end in UpdateCloudStorable. That method asks the server
 * to check one object, then replaces, uploads, removes or keeps the local copy depending on the
 * answer. Each caller first snapshots keys and synchronization info while holding the store lock,
 * then releases it before any server call. Where both locks are held, _cloudSyncLock is taken
 * before the store lock. Failures set _restart and schedule _checkSoon, while Signal connect and
 * disconnect events set _forceValidFor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BelviRo;
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.Extensions;
using BelviRo.OmniStore;
using BelviRo.OmniStore.Accessors;
using Newtonsoft.Json;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using CyleNor.Info;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.Extensions;
using static TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.CheckReturnInfo;
using SignalClient = CyleNor.SignalClient;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
    public partial class StoreSynchronizationService : IDisposableSafe, IDisposable
    {
        /// <summary>
        /// Collects every synchronization entry that has an expiry time and is due, or every such
        /// entry when force is true. It checks each one with the cloud only after the store lock
        /// has been released, so server round trips never run while the store is locked.
        /// </summary>
        private void ProcessValidFor(bool force)
        {
            // Holds the objects selected under the lock; the queue is drained after the lock is
            // released.
            var forceUpdateQueue = new Queue<StorableWithMetadata>();

            using (Main.Store.UsingLockContext())
            {
                // Entries with no ExpiresAtUtc are never looked at here; they only change through
                // other paths such as Signal notifications or ForceSynchronize.
                var validForSynchronizationInfo = _cloudStoreSync.GetAll().Where(si => si.ExpiresAtUtc.HasValue).ToArray();

                // Taken once, so every entry in this pass is compared against the same instant.
                var now = DateTime.UtcNow;

                foreach (var validFor in validForSynchronizationInfo)
                {
                    // Null when the entry no longer resolves to an object in the store; such
                    // entries are passed over.
                    var storable = validFor.GetCloudStorable(Main.Store);
                    if (storable == null)
                        continue;

                    if (IsIgnoredLocalStorable(storable))
                    {
                        _traceValidFor.Verbose("Ignoring local storable {typeName} with key {key} (ignored by rule).",
                            storable.GetType().GetPartialAssemblyQualifiedName(), ((ICloudStorableParent)storable).GetCloudPersistentKey());
                        continue;
                    }

                    // An object still seeking its parent has no settled parent key yet, so it
                    // cannot be checked by key and parent.
                    if (Main.Store.GetPersistencyInfo(storable).IsPersistentSeekingParent)
                    {
                        _traceValidFor.Verbose("Skipping local storable {typeName} with key {key} (seeking a parent).",
                            storable.GetType().GetPartialAssemblyQualifiedName(), ((ICloudStorableParent)storable).GetCloudPersistentKey());
                        continue;
                    }


                    // Example: an entry expiring at 10:00 is due at 10:05; with force, an entry
                    // expiring at 11:00 is taken as well. The filter above guarantees ExpiresAtUtc
                    // has a value here.
                    if ((validFor.ExpiresAtUtc < now) || force)
                    {
                        // Only objects the cloud has already seen, meaning they have a
                        // CloudRevision, are queued. The stored synchronization info is what
                        // UpdateCloudStorable later compares against the object's current
                        // ChangeId.
                        if (validFor.CloudRevision != null)
                            forceUpdateQueue.Enqueue(new StorableWithMetadata
                            {
                                Storable = storable,
                                TypeName = storable.GetType().GetPartialAssemblyQualifiedName(),
                                SynchronizationInfo = validFor.CloneMe(),
                                StoreObjectId = Main.Store.GetObjectId(storable),
                                CloudPersistentKey = ((ICloudStorableParent)storable).GetCloudPersistentKey(),
                                CloudParentPersistentKey = (Main.Store.GetParent(storable) as ICloudStorableParent)?.GetCloudPersistentKey()
                            });
                        continue;
                    }
                }
            }

            // One API client serves the whole pass, using the service's JSON serializer settings.
            var cloudStore = new TeldeTo.Cloud.ClientLibrary.Service.Api.Store(JsonSerializerSettings);

            // The server is asked for a throttle delay only on forced passes that actually have
            // work to do.
            if (force && forceUpdateQueue.Any())
            {
                // This prevents thundering herds in the face of a really slow server response time.
                var throttle = cloudStore.Throttle(new TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.ThrottleInfo
                {
                    Name = "ValidFor"
                });

                // The delay is used only if it is above zero and below 15 minutes. Example: DelayS
                // 30 sleeps for 30 s; DelayS 1200 (20 min), zero or a negative value means no
                // wait.
                var delay = TimeSpan.FromSeconds(throttle.DelayS);
                if (delay > TimeSpan.Zero && delay < TimeSpan.FromMinutes(15))
                {
                    _traceValidFor.Verbose("Waiting {delayS:0.0} seconds before processing valid-for...", throttle.DelayS);
                    // Blocks the calling thread for the whole delay.
                    Thread.Sleep(TimeSpan.FromSeconds(throttle.DelayS));
                }
            }

            // Items are processed one at a time, each with its own server call.
            while (forceUpdateQueue.Any())
            {
                var update = forceUpdateQueue.Dequeue();
                UpdateCloudStorable(cloudStore, update);
            }
        }

        /// <summary>
        /// Sends one object's identity and known cloud revision to the server's Check call and acts
        /// on the answer. FoundBetter replaces the local copy, NotFound uploads it or applies the
        /// type's no-longer-exists rule, and YouHaveTheBestCopy uploads local changes and refreshes
        /// the expiry. Any other result changes nothing.
        /// </summary>
        private void UpdateCloudStorable(TeldeTo.Cloud.ClientLibrary.Service.Api.Store cloudStore, StorableWithMetadata update)
        {
            var rule = update.Storable.GetAttribute<CloudSynchronizationRuleAttribute>();
            // Types whose rule says SynchronizationType None are never checked.
            if (rule.SynchronizationType == SynchronizationTypes.None)
                return;

            // When no synchronization info exists, CloudRevision and GroupKey are sent as null.
            var checkReturn = cloudStore.Check(new TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.CheckInfo(rule)
            {
                Type = update.TypeName,
                CloudRevision = update.SynchronizationInfo?.CloudRevision,
                GroupKey = update.SynchronizationInfo?.GroupKey,
                Key = update.CloudPersistentKey,
                ParentKey = update.CloudParentPersistentKey
            });

            _traceUpdate.Information("Check {typeName} with cloud (Result={result}, LocalCloudRevision={cloudRevision}, CloudRevision={cloudRevision})",
                update.TypeName, checkReturn.Result, update.SynchronizationInfo?.CloudRevision, checkReturn.CloudStorable?.CloudRevision);

            // The cloud holds a newer revision, so the local object is replaced by the cloud copy.
            if (checkReturn.Result == CheckResults.FoundBetter)
            {
                _traceUpdate.Information("Found better {typeName} in cloud, Exchange local one (CloudRevision={cloudRevision}, ValidFor={validFor})", update.TypeName, checkReturn.CloudStorable?.CloudRevision, checkReturn.ValidFor);

                using (Main.Store.UsingLockContext())
                {
                    // The object may have been removed from the store between queuing and this
                    // point.
                    if (!Main.Store.IsInStore(update.Storable))
                        return;

                    if (update.SynchronizationInfo != null)
                    {
                        // A ChangeId that differs from the recorded one means the object was
                        // edited locally after it was queued. Exchanging it now would discard that
                        // edit, so the service restarts instead.
                        if (update.SynchronizationInfo.ChangeId != update.Storable.ChangeId)
                        {
                            _traceUpdate.Warning("Item {typeName} with key {key} was changed since being queued, restarting service (SynchronizationInfo.ChangeId={syncInfoChangeId}, Storable.ChangeId={storableChangeId})",
                                update.TypeName, update.CloudPersistentKey, update.SynchronizationInfo.ChangeId, update.Storable.ChangeId);

                            try
                            {
                                // The error report is best effort; a failure here must not stop
                                // the restart from being scheduled.
                                new TeldeTo.Cloud.ClientLibrary.Service.Api.App().Error("StoreSynchronizationService.UpdateCloudStorable",
                                    $"Item {update.TypeName} with key {update.CloudPersistentKey} was updated in the cloud, but local ChangeId does not match SynchronizationInfo.ChangeId (SynchronizationInfo.ChangeId={update.SynchronizationInfo.ChangeId}, Storable.ChangeId={update.Storable.ChangeId}). Restarting service.");
                            }
                            catch { }

                            // The restart flag is acted on by the throttled check that is
                            // scheduled next.
                            _restart = true;
                            _checkSoon.CallThrottled();

                            return;
                        }
                    }
                    else
                    {
                        // Check if by some chance the storable was already updated since we
                        // checked.
                        var exist = _cloudStoreSync.Get(update.Storable, update.CloudParentPersistentKey);
                        if (exist != null)
                            return;
                    }

                    // A FoundBetter answer must carry the cloud object; without it there is
                    // nothing to exchange in.
                    if (checkReturn.CloudStorable == null)
                        throw new NullReferenceException("Expected checkReturn.CloudStorable is null.");

                    // Type.GetType yields null for a type name it cannot resolve. The as-cast
                    // yields null for a non-ICloudStorable, and both cases end with the warning
                    // below.
                    var newStorable = checkReturn.CloudStorable.GetStorable(Type.GetType(checkReturn.CloudStorable.Type), JsonSerializerSettings) as ICloudStorable;
                    if (newStorable == null)
                    {
                        _traceUpdate.Warning("Unable to deserialize cloud storable of type '{type}'. Not an ICloudStorable.", checkReturn.CloudStorable.Type);
                        return;
                    }

                    // The ChangeId must be unique in our store, even though it came from the server.
                    newStorable.ChangeId = Guid.NewGuid();

                    // Recorded in the new synchronization info, so later ChangeId comparisons
                    // treat the object as unchanged until it is edited locally.
                    var changeId = newStorable.ChangeId;

                    // Change tracking is suspended so the swap-in of the cloud copy is not itself
                    // picked up as a local change to upload.
                    using (UsingNoChangeTracking())
                        Main.Store.Exchange(update.Storable, newStorable);

                    // CloudRevision falls back to 1 when the server sent none. ExpiresAtUtc is now
                    // plus ValidFor: a ValidFor of 1 h at 10:00 gives 11:00. A null ValidFor gives
                    // no expiry, so ProcessValidFor will not revisit the entry.
                    _cloudStoreSync.Set(new CloudStoreSynchronizationInfo
                    {
                        Type = checkReturn.CloudStorable.Type,
                        Key = checkReturn.CloudStorable.Key,
                        ParentKey = checkReturn.CloudStorable.ParentKey,
                        CloudRevision = checkReturn.CloudStorable.CloudRevision ?? 1,
                        ExpiresAtUtc = checkReturn.ValidFor != null ? (DateTime.UtcNow + checkReturn.ValidFor.Value) : (DateTime?)null,
                        GroupKey = checkReturn.CloudStorable.GroupKey,
                        ChangeId = changeId
                    }, newStorable, checkReturn.CloudStorable.ParentKey);
                }

                // Reached only when the exchange and Set completed; every early return inside the
                // lock skips the count.
                IncrementSynchronizedFromCloudCount();
            }
            else if (checkReturn.Result == CheckResults.NotFound)
            {
                // No known cloud revision means the object was never uploaded, so it is sent up as
                // a change rather than handled as a deletion.
                if (update.SynchronizationInfo?.CloudRevision == null)
                {
                    // We've detected a new local storable! Do an Add.
                    ProcessStoreAddedOrChanged(new[] { new StoreChange
                    {
                        Item = update.Storable,
                        ItemType = update.CreateType(),
                        CloudPersistentKey = update.CloudPersistentKey,
                        CloudParentPersistentKey = update.CloudParentPersistentKey,
                        ChangeId = update.Storable.ChangeId,
                        Rule = rule,
                        SyncInfo = update.SynchronizationInfo?.CloneMe(),
                        StoreObjectId = update.StoreObjectId,
                        ChangeType = StoreChange.ChangeTypes.Changed
                    } });

                    return;
                }

                // Otherwise the cloud once held this object and no longer does: forget its
                // synchronization info, then apply the type's rule.
                using (Main.Store.UsingLockContext())
                {
                    if (!Main.Store.IsInStore(update.Storable))
                        return;

                    if (update.SynchronizationInfo != null)
                        _cloudStoreSync.Clear(update.Storable, update.CloudParentPersistentKey);

                    switch (rule.CloudNoLongerExistsBehavior)
                    {
                    // The local object is deleted to match the cloud.
                    case CloudNoLongerExistsBehaviors.RemoveLocal:

                        _traceUpdate.Information("{typeName} not found in cloud, Remove local (CloudSetNoLongerExistsBehavior)", update.TypeName);
                        Main.Store.Remove(update.Storable);

                        break;
                    case CloudNoLongerExistsBehaviors.ReplaceLocalWithDefault:

                        _traceUpdate.Information("{typeName} not found in cloud, replace local with default (CloudSetNoLongerExistsBehavior)", update.TypeName);
                        // The replacement is built with the type's parameterless constructor.
                        // SetDefaults runs after the exchange and receives the store.
                        var defaultStorable = (ICloudStorable)Activator.CreateInstance(update.CreateType())!;

                        Main.Store.Exchange(update.Storable, defaultStorable);

                        if (defaultStorable is ISetDefaults setDefaults)
                            setDefaults.SetDefaults(Main.Store);

                        break;
                    // The local object stays in the store.
                    case CloudNoLongerExistsBehaviors.KeepLocal:

                        _traceUpdate.Verbose("Keeping {typeName} on local (no longer exists in the cloud)", update.TypeName);

                        // Any pending added-or-changed entry for this key is dropped, and the
                        // object is exchanged with itself with false as the third argument.
                        ClearAddedOrChangedSet(update.TypeName, update.CloudParentPersistentKey, update.CloudPersistentKey);
                        Main.Store.Exchange(update.Storable, update.Storable, false);

                        break;
                    }
                }
            }
            else if (checkReturn.Result == CheckResults.YouHaveTheBestCopy)
            {
                // A local change is assumed when the stored ChangeId differs from the object's, or
                // the stored GroupKey differs from the cloud's. Example: recorded ChangeId A and
                // current ChangeId B trigger an upload. With no synchronization info the
                // comparison is null against a Guid, so it always uploads.
                if (update.SynchronizationInfo?.ChangeId != update.Storable.ChangeId ||
                    update.SynchronizationInfo?.GroupKey != checkReturn.CloudStorable?.GroupKey)
                    // We've detected a local change! Do an Add so that the change is forced up.
                    ProcessStoreAddedOrChanged(new[] { new StoreChange
                    {
                        Item = update.Storable,
                        ItemType = update.CreateType(),
                        CloudPersistentKey = update.CloudPersistentKey,
                        CloudParentPersistentKey = update.CloudParentPersistentKey,
                        ChangeId = update.Storable.ChangeId,
                        Rule = rule,
                        SyncInfo = update.SynchronizationInfo?.CloneMe(),
                        StoreObjectId = update.StoreObjectId,
                        ChangeType = StoreChange.ChangeTypes.Changed
                    } });

                // Update validity
                if (update.SynchronizationInfo != null)
                {
                    // The live entry is looked up again by type, key and parent, and its expiry is
                    // refreshed. Example: a ValidFor of 30 min from 10:00 gives 10:30; a null
                    // ValidFor clears the expiry.
                    using (Main.Store.UsingLockContext())
                    {
                        var syncInfo = _cloudStoreSync.Get(update.TypeName, update.CloudPersistentKey, update.CloudParentPersistentKey);
                        if (syncInfo != null)
                            syncInfo.ExpiresAtUtc = checkReturn.ValidFor != null ? (DateTime.UtcNow + checkReturn.ValidFor.Value) : (DateTime?)null;
                    }
                }
            }
        }

        /// <summary>
        /// Checks one object with the cloud right away, then synchronizes its child types if it
        /// declares a child rule. It must be called without the store lock held, because it makes
        /// server calls. Every exception, including the lock check below, ends in the catch block,
        /// which logs it and schedules a restart.
        /// </summary>
        public void ForceSynchronize(IStorable storable)
        {
            try
            {
                // Does nothing while the service is disabled.
                if (!IsEnabled)
                    return;

                if (Main.Store.IsInLock())
                    throw new Exception("Unable to force synchronization of '" + storable.GetType().Name + "', Store lock already held.");

                // Main object synchronization
                if (storable is ICloudStorable cs)
                {
                    var storableType = cs.GetType();

                    _traceForce.Verbose("Force synchronizing '{typeName}'", storableType.Name);

                    Guid storeObjectId;
                    string? cloudPersistentKey;
                    string? cloudParentPersistentKey;
                    CloudStoreSynchronizationInfo? synchronizationInfo;
                    // Identity and synchronization info are captured under the store lock, which
                    // is released before the server call below.
                    using (Main.Store.UsingLockContext())
                    {
                        // Objects outside the store, or still seeking a parent, cannot be checked
                        // by key and are left alone.
                        if (!Main.Store.IsInStore(cs))
                        {
                            _traceForce.Information("Unable to force synchronization of '{type}', Object not in Store.", cs.GetType());
                            return;
                        }

                        if (Main.Store.GetPersistencyInfo(cs).IsPersistentSeekingParent)
                        {
                            _traceForce.Warning("Unable to force synchronization of '{type}', Object is seeking parent.", cs.GetType());
                            return;
                        }

                        storeObjectId = Main.Store.GetObjectId(cs);
                        cloudPersistentKey = ((ICloudStorableParent)cs).GetCloudPersistentKey();
                        cloudParentPersistentKey = (Main.Store.GetParent(cs) as ICloudStorableParent)?.GetCloudPersistentKey();
                        synchronizationInfo = _cloudStoreSync.Get(cs, cloudParentPersistentKey)?.CloneMe();
                    }

                    // Serializes this cloud update with the Signal handlers and other users of
                    // _cloudSyncLock.
                    lock (_cloudSyncLock)
                    {
                        var cloudStore = new TeldeTo.Cloud.ClientLibrary.Service.Api.Store(JsonSerializerSettings);
                        UpdateCloudStorable(cloudStore, new StorableWithMetadata
                        {
                            Storable = cs,
                            TypeName = cs.GetType().GetPartialAssemblyQualifiedName(),
                            SynchronizationInfo = synchronizationInfo,
                            StoreObjectId = storeObjectId,
                            CloudPersistentKey = cloudPersistentKey,
                            CloudParentPersistentKey = cloudParentPersistentKey
                        });
                    }
                }

                // Synchronize child objects
                if (storable is ICloudStorableParent parent)
                {
                    // Lock order here is _cloudSyncLock then the store lock, matching the other
                    // handlers in this class.
                    lock (_cloudSyncLock)
                    {
                        using (Main.Store.UsingLockContext())
                        {
                            if (!Main.Store.IsInStore(parent))
                                return;

                            // If the object has a child sync rule, then use that to do the child sync
                            var ccRule = parent.GetAttribute<CloudChildSynchronizationRuleAttribute>();
                            // Children are synchronized only when the parent type's child rule
                            // lists at least one type name.
                            if (ccRule?.ChildTypeNames?.Any() == true)
                            {
                                foreach (var typeName in ccRule.ChildTypeNames)
                                {
                                    // Names that do not resolve to a type are skipped with a
                                    // warning; the remaining names are still processed.
                                    var childType = Type.GetType(typeName);
                                    if (childType == null)
                                    {
                                        _traceForce.Warning("Unable to find child type from CloudChildSynchronizationRule (ParentType={parentType}, ChildType={childType}).", parent.GetType().GetPartialAssemblyQualifiedName(), typeName);
                                        continue;
                                    }

                                    // Force synchronize all the children of the specified type
                                    SynchronizeChildren(parent, childType, false, false, null, null);
                                }

                                return;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure is logged, reported on a best-effort basis, and followed by a
                // restart request.
                _traceForce.Warning(ex, "Error processing forced synchronization.");

                try
                {
                    new Api.App().Error("StoreSynchronizationService.ForceSynchronize", ex);
                }
                catch { }

                _restart = true;
                _checkSoon.CallThrottled();
            }
        }

        public bool SignalConnected => _signalConnected;

        /// <summary>
        /// Reacts only to a change from disconnected to connected, so repeated Connected events do
        /// nothing. Marks the Signal status as running and sets _forceValidFor so the next pass
        /// re-checks every entry that has an expiry. _cloudSyncLock is taken inside
        /// _signalConnectedLock.
        /// </summary>
        private void SignalServer_Connected()
        {
            lock (_signalConnectedLock)
            {
                if (!_signalConnected)
                {
                    _traceSignal.Information("Connected to Signal server ({ServerIpEndPoint}).", CyleNor.Client.Controller?.ServerIpEndPoint);
                    _signalConnected = true;

                    // Update the Signal service status
                    _serviceStatusInfoSignal.IsStarting = false;
                    _serviceStatusInfoSignal.IsRunning = true;
                    _serviceStatusInfoSignal.IsErrorRunning = false;
                    UpdateSignalStatus();

                    lock (_cloudSyncLock)
                        _forceValidFor = true;
                }
            }
        }

        /// <summary>
        /// Builds the multi-line status text shown for the Signal service from the controller's
        /// endpoints, transport and measurements. The text is cleared when disconnected or when
        /// either endpoint is unknown.
        /// </summary>
        private void UpdateSignalStatus()
        {
            if (_signalConnected)
            {
                var controller = CyleNor.Client.Controller;
                // With no controller the existing status text is left as it is.
                if (controller == null)
                    return;

                var serverDnsEndPoint = controller.ServerDnsEndPoint;
                var serverIpEndPoint = controller.ServerIpEndPoint;
                if (serverDnsEndPoint == null || serverIpEndPoint == null)
                {
                    _serviceStatusInfoSignal.RunningStatus = null;
                    return;
                }

                // Gives an empty string when no MTU is known. Example: MaximumPacketSize 1400 with
                // CanFragment true gives " (MTU: 1,400+)".
                Func<string> getMtuText = () =>
                {
                    var mtu = controller.Mtu;
                    if (mtu == null)
                        return "";

                    return $" (MTU: {mtu.Value.MaximumPacketSize:#,0}{(mtu.Value.CanFragment ? "+" : "")})";
                };

                string connectedStatus;
                switch (controller.ActiveTransport)
                {
                case SignalClient.Controller.ConnectionTransport.Udp:
                    // Example: SendPacketLoss 0.025 shows as 2.5%, and SendRetransmissionFactor
                    // 0.5 shows as x1.5, because 1 is added to the factor.
                    connectedStatus = $"Connected to \"{serverDnsEndPoint.Host}\" ({serverIpEndPoint.Address}).\r\n" +
                                      $"Transport: Secure UDP{getMtuText()}\r\n" +
                                      $"Packet loss on send: {controller.SendPacketLoss * 100d:0.0}% (retransmission factor: x{controller.SendRetransmissionFactor + 1d:0.0#})\r\n" +
                                      $"Packet loss on receive: {controller.ReceivePacketLoss * 100d:0.0}%";
                    break;
                case SignalClient.Controller.ConnectionTransport.Tls:
                    connectedStatus = $"Connected to \"{serverDnsEndPoint.Host}\" ({serverIpEndPoint.Address}).\r\n" +
                                      $"Transport: TLS over TCP";
                    break;
                case SignalClient.Controller.ConnectionTransport.WebSocket:
                    connectedStatus = $"Connected to \"{serverDnsEndPoint.Host}\" ({serverIpEndPoint.Address}).\r\n" +
                                      $"Transport: WebSocket over HTTPS";
                    break;
                // Any other transport gets only the connection line.
                default:
                    connectedStatus = $"Connected to \"{serverDnsEndPoint.Host}\" ({serverIpEndPoint.Address}).";
                    break;
                }

                var helloRoundTripMs = controller.HelloRoundTripMs;
                // The round-trip line is added only once a measurement exists.
                if (helloRoundTripMs != null)
                    connectedStatus += $"\r\nRound-trip delay: {helloRoundTripMs:#,0} milliseconds";

                connectedStatus += $"\r\nReal-time web UI: " + (SeenOnWeb ? "Active" : "Inactive");

                _serviceStatusInfoSignal.RunningStatus = connectedStatus;
            }
            else
            {
                _serviceStatusInfoSignal.RunningStatus = null;
            }
        }

        /// <summary>
        /// Mirror of SignalServer_Connected: acts only on a change from connected to disconnected
        /// and marks the status as an error. It also sets _forceValidFor so the expiry pass covers
        /// updates that Signal would otherwise have pushed.
        /// </summary>
        private void SignalServer_Disconnected()
        {
            lock (_signalConnectedLock)
            {
                if (_signalConnected)
                {
                    _traceSignal.Warning("Disconnected from real-time notification Signal server. Will perform periodic polling.");
                    _signalConnected = false;

                    // Update the Signal service status
                    _serviceStatusInfoSignal.IsStarting = false;
                    _serviceStatusInfoSignal.IsRunning = false;
                    _serviceStatusInfoSignal.IsErrorRunning = true;
                    UpdateSignalStatus();

                    lock (_cloudSyncLock)
                        _forceValidFor = true;
                }
            }
        }

        /// <summary>
        /// Finds the local object whose SHA-1 of "type~parentKey~key" (UTF-8) equals keyHash, for
        /// example "Type~~Key" when there is no parent. This scans every object in the store. If
        /// the stored revision differs from the announced one, the object is force-synchronized
        /// after both locks are released.
        /// </summary>
        private void CloudStorableKeyedObject_Changed(byte[] keyHash, ulong cloudRevision)
        {
            if (!IsStarted)
                return;

            _traceSignal.Verbose("Cloud storable 0x{hex} changed (CloudRevision={revision}).",
                keyHash.ToHex(), cloudRevision);

            ICloudStorable? cs;
            lock (_cloudSyncLock)
            {
                // One hash instance is reused for every candidate and disposed when the lock block
                // ends.
                using var hash = System.Security.Cryptography.SHA1.Create();

                using (Main.Store.UsingLockContext())
                {
                    // Find the actual storable
                    cs = Main.Store.GetObjects(true).OfType<ICloudStorable>().FirstOrDefault(o =>
                    {
                        var parent = Main.Store.GetParent(o) as ICloudStorableParent;
                        var preHash = $"{o.GetType().GetPartialAssemblyQualifiedName()}~{parent?.GetCloudPersistentKey()}~{((ICloudStorableParent)o).GetCloudPersistentKey()}";
                        var postHash = hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(preHash));
                        return ((ReadOnlySpan<byte>)keyHash).SequenceEqual(postHash);
                    });

                    if (cs == null)
                        return;

                    if (IsIgnoredLocalStorable(cs))
                    {
                        _traceSignal.Verbose("Ignoring local storable {typeName} with key {key} (ignored by rule).",
                            cs.GetType().GetPartialAssemblyQualifiedName(), ((ICloudStorableParent)cs).GetCloudPersistentKey());
                        return;
                    }

                    // Is the version actually later?
                    var cssInfo = _cloudStoreSync.Get(cs, Main.Store.GetParent(cs) as ICloudStorableParent);
                    if (cssInfo != null)
                    {
                        // Only equality is tested, so an announced revision lower than the stored
                        // one still leads to a check.
                        if (cssInfo.CloudRevision == cloudRevision)
                            return;
                    }

                    _traceSignal.Information("Cloud storable '{key}' changed (NewCloudRevision={revision}, ExistingCloudRevision={existingRevision}, StoreObjectId={objectId}).",
                        ((ICloudStorableParent)cs).GetCloudPersistentKey(), cloudRevision, cssInfo?.CloudRevision, Main.Store.GetObjectId(cs));
                }
            }

            // Called outside both locks, because ForceSynchronize throws if the store lock is
            // already held.
            ForceSynchronize(cs);
        }

        /// <summary>
        /// Gathers the objects behind every synchronization entry, or only entries with a group key
        /// for a GroupKeyChange. After the locks are released, it force-synchronizes each one in
        /// turn.
        /// </summary>
        private void CloudStorableObjects_Changed(CloudStorableObjectChangeTypes changeType)
        {
            if (!IsStarted)
                return;

            _traceSignal.Verbose("Cloud storables changed (ChangeType={changeType}).", changeType);

            var storables = new List<IStorable>();

            lock (_cloudSyncLock)
            {
                using (Main.Store.UsingLockContext())
                {
                    IEnumerable<CloudStoreSynchronizationInfo> cssInfos = _cloudStoreSync.GetAll();
                    if (changeType == CloudStorableObjectChangeTypes.GroupKeyChange)
                        cssInfos = cssInfos.Where(s => s.GroupKey != null);

                    foreach (var css in cssInfos)
                    {
                        var storable = css.GetCloudStorable(Main.Store);
                        if (storable == null)
                            continue;

                        if (IsIgnoredLocalStorable(storable))
                        {
                            _traceSignal.Verbose("Ignoring local storable {typeName} with key {key} (ignored by rule).",
                                storable.GetType().GetPartialAssemblyQualifiedName(), ((ICloudStorableParent)storable).GetCloudPersistentKey());
                            continue;
                        }

                        storables.Add(storable);
                    }
                }
            }

            foreach (var storable in storables)
                ForceSynchronize(storable);
        }

        /// <summary>
        /// Marks the shared connection info as disconnected; ignored while the service is not
        /// started.
        /// </summary>
        private void App_Disconnected()
        {
            if (!IsStarted)
                return;

            _traceSignal.Information("App disconnected.");
            _connectInfo.Item.IsConnected = false;
        }
    }
}
