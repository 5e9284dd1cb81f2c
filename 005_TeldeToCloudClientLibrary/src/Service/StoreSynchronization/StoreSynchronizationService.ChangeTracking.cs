using BelviRo.Extensions;
using Newtonsoft.Json;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using BelviRo.Actions;
using System.Collections.Concurrent;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.Extensions.DependencyInjection;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using System.Runtime.InteropServices;
using CyriLio.Util.Threading;
using BelviRo.Disposable;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
    public partial class StoreSynchronizationService : IDisposableSafe
    {
        TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.DeleteReturnInfo DeleteFromCloud(SynchronizationRule rule, TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.CloudStorableTypedInfo cloud)
        {
            _trace.Information("Delete {type} (Key={key}) from cloud (CloudRevision={cloudRevision})", cloud.Type, cloud.Key, cloud.CloudRevision);

            var storeApi = new TeldeTo.Cloud.ClientLibrary.Service.Api.Store(JsonSerializerSettings);

            var deleteInfo = new TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.DeleteInfo(rule)
            {
                CloudRevision = cloud.CloudRevision,
                GroupKey = cloud.GroupKey,
                Type = cloud.Type,
                ParentKey = cloud.ParentKey,
                Key = cloud.Key
            };

            var deleteReturn = storeApi.Delete(deleteInfo);

            // Drops the stored content hash for the deleted key so that if the same object is
            // added again it is not skipped as unchanged.
            ClearAddedOrChangedSet(deleteInfo);

            return deleteReturn;
        }

        void SynchronizeAllChildren(bool noSyncIfAnyLocals = false, bool deferOneWayToCloud = false, Action periodicAction = null)
        {
            _trace.Information("Synchronizing all children...");

            var storeApi = new TeldeTo.Cloud.ClientLibrary.Service.Api.Store(JsonSerializerSettings);

            // Holds the store lock for the whole pass and suspends change tracking, so objects
            // written locally while syncing children are not queued back as local changes.
            using var lockDisposable = Main.Store.UsingLockContext();
                    using var _ = UsingNoChangeTracking();

                    // One entry per parent and child type name pair; a parent whose attribute
                    // lists two child types yields two entries.
                    var cspTypes = Main.Store.GetObjects(true)
                        .OfType<ICloudStorableParent>()
                        .Where(parent => !IsIgnoredLocalStorable(parent))
                        .Select(parent => new
                        {
                            parent,
                            cspt = parent.GetAttribute<CloudChildSynchronizationRuleAttribute>()
                        })
                        .Where(a => a.cspt != null)
                        .SelectMany(a => a.cspt.ChildTypeNames, (a, childTypeNames) => new
                        {
                            a.parent, cspt = childTypeNames
                        })
                        .ToArray();

                    if (cspTypes.Any())
                    {
                        var getAllBatchInfo = new TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.BatchInfo<TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.GetAllInfo>()
                        {
                            Batch = cspTypes
                                .Select(f => new TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.GetAllInfo()
                                {
                                    ParentKey = f.parent.GetCloudPersistentKey(),
                                    Type = f.cspt,
                                    KeyAny = true
                                })
                        };
                        // The batch results are read by position below, so they must come back in
                        // the same order as cspTypes.
                        var getAllBatchResult = storeApi.GetAllBatch(getAllBatchInfo);

                        for (int i = 0; i < cspTypes.Length; i++)
                        {
                            var cspType = cspTypes[i];

                            // Type.GetType returns null for a name it cannot resolve, and
                            // SynchronizeChildren then reads childType.Name.
                            SynchronizeChildren(cspType.parent, Type.GetType(cspType.cspt), noSyncIfAnyLocals, deferOneWayToCloud, getAllBatchResult.BatchResults.ElementAt(i), periodicAction);
                        }
                    }
        }

        void SynchronizeChildren(ICloudStorableParent cloudStorableParent, Type childType, bool noSyncIfAnyLocals = false, bool deferOneWayToCloud = false, Cloud.ClientLibrary.Service.Api.Info.Store.GetAllReturnInfo getAllReturn = null, Action periodicAction = null)
        {
            _trace.Information("Synchronizing {childTypeName} children of {cloudPersistentKey}.", childType.Name, cloudStorableParent.GetCloudPersistentKey());

            var storeApi = new TeldeTo.Cloud.ClientLibrary.Service.Api.Store(JsonSerializerSettings);

            // Get the local children of the cloud storable parent.
            //
            var localChildrenWithMetadata = Main.Store
                .GetObjects(cloudStorableParent, childType)
                .OfType<ICloudStorable>()
                .Where(cs => !IsIgnoredLocalStorable(cs))
                .Select(cs => new StorableWithMetadata()
                {
                    Storable = cs,
                    TypeName = cs.GetType().GetPartialAssemblyQualifiedName(),
                    StoreObjectId = Main.Store.GetObjectId(cs),
                    CloudPersistentKey = cs.GetCloudPersistentKey(),
                    CloudParentPersistentKey = cloudStorableParent.GetCloudPersistentKey(),
                    SynchronizationInfo = _cloudStoreSync.Get(cs, cloudStorableParent)
                })
                .ToArray();

            // noSyncIfAnyLocals
            //
            if (noSyncIfAnyLocals && localChildrenWithMetadata.Any())
            {
                _trace.Information("Locals found, not synchronizing children.");
                return;
            }

            // Log all locals.
            //
            if (localChildrenWithMetadata.Any())
            {
                _trace.Verbose("Local:");

                foreach (var storable in localChildrenWithMetadata)
                    _trace.Verbose("  Key: {key}", storable.CloudPersistentKey);
            }

            // Get the cloud data.
            //
            if (getAllReturn == null)
            {
                var getAllInfo = new TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.GetAllInfo()
                {
                    ParentKey = cloudStorableParent.GetCloudPersistentKey(),
                    Type = childType.GetPartialAssemblyQualifiedName(),
                    KeyAny = true
                };
                getAllReturn = storeApi.GetAll(getAllInfo);
            }

            // Log the cloud items.
            //
            if (getAllReturn.CloudStorables?.Any() == true)
            {
                _trace.Verbose("Cloud:");

                foreach (var storable in getAllReturn.CloudStorables)
                    _trace.Verbose("  Key: {key}", storable.Key);
            }

            // This weird condition is basically "DoesEitherSideHaveAnything".
            // Avoids going through all of the code unnecessarily.
            //
            if (!localChildrenWithMetadata.Any() && getAllReturn.CloudStorables?.Any() != true)
            {
                _trace.Information("No cloud / locals found, nothing to synchronize.");
                return;
            }

            // Prepare the cloud and local group.
            //
            var group = new CloudLocalStorableGroup()
            {
                Key = childType.GetPartialAssemblyQualifiedName() + "~" + cloudStorableParent.GetCloudPersistentKey(),

                Local = localChildrenWithMetadata,
                Cloud = getAllReturn.CloudStorables
            };

            _trace.Information("Synchronizing {cloudPersistentKey} -> {assemblyName}...", cloudStorableParent.GetCloudPersistentKey(), childType.GetPartialAssemblyQualifiedName());
            _trace.Verbose("  Key: {key}", group.Key);

            Synchronize(storeApi, group, deferOneWayToCloud, periodicAction);
        }

        void ProcessChangeTracking()
        {
            ProcessChangeTrackingWork(ChangeTrackingOptions.None);
        }

        int ProcessChangeTrackingWork(ChangeTrackingOptions options = ChangeTrackingOptions.None)
        {
            int processedStoreChangesCount = 0;

            var didWork = false;
            var anyThrottledWaiting = false;

            try
            {
                // Get bundles of changes to process.
                // The bundles roughly will look like:
                // Either [AddedOrChanged] x Many  || [AddedOrChanged x Many] -> [Removed x 1]
                // This depends on the reason for the change and if there's a custom
                // rule for one-way or second-way store sync sync.
                //
                while (true)
                {
                    var utcNow = DateTime.UtcNow;

                    // The sync lock is held for a whole selection plus upload, so only one thread
                    // sends changes to the cloud at a time. Selection itself takes the separate
                    // change tracking lock briefly.
                    lock (_cloudSyncLock)
                    {
                        IEnumerable<StoreChange> selectedStoreChanges;
                        Guid? parentAdded;
                        if (!ChangeTrackingGetNext(utcNow, options, out selectedStoreChanges, out parentAdded, ref anyThrottledWaiting))
                            break;

                        var storeChanges = new Queue<StoreChange>(selectedStoreChanges);

                        while (storeChanges.Any())
                        {
                            didWork = true;

                            var addedChangedStoreChanges = new Queue<StoreChange>();
                            StoreChange removedStoreChange = null;

                            // Collects added or changed items until the first removal, then stops
                            // so the batch is uploaded before that removal is applied; later
                            // changes wait for the next pass of the outer loop. This preserves the
                            // order between an update and a subsequent delete of the same data.
                            while (storeChanges.Any())
                            {
                                var storeChange = storeChanges.Dequeue();

                                var syncRule = storeChange.Rule ?? storeChange.Item.GetAttribute<CloudSynchronizationRuleAttribute>();
                                // Items whose rule is None are dropped silently and not counted as
                                // processed.
                                if (syncRule.SynchronizationType == SynchronizationTypes.None)
                                    continue;

                                switch (storeChange.ChangeType)
                                {
                                    case StoreChange.ChangeTypes.Added:
                                    case StoreChange.ChangeTypes.Changed:
                                        {
                                            addedChangedStoreChanges.Enqueue(storeChange);
                                            break;
                                        }
                                    case StoreChange.ChangeTypes.Removed:
                                        {
                                            removedStoreChange = storeChange;
                                            break;
                                        }
                                    default:
                                        {
                                            break;
                                        }
                                }

                                // At most one removal per bundle, which keeps it ordered against
                                // the added or changed items queued before and after it.
                                if (removedStoreChange is not null)
                                    break;
                            }

                            _serviceStatusInfoSync.IsWorking = true;

                            if (addedChangedStoreChanges.Any())
                            {
                                ProcessStoreAddedOrChanged(addedChangedStoreChanges);
                                processedStoreChangesCount += addedChangedStoreChanges.Count;
                            }

                            if (removedStoreChange is not null)
                            {
                                ProcessStoreRemoved(removedStoreChange);
                                processedStoreChangesCount++;
                            }
                        }

                        if (parentAdded is not null)
                        {
                            didWork = true;
                            ProcessParentAdded(parentAdded.Value);
                            processedStoreChangesCount++;
                        }

                        // Clears a previous error only after a full successful pass, so
                        // UpdateErrorRunning reports recovery.
                        _errorRunningChangeTracking = null;
                        _serviceStatusInfoSync.IsWorking = false;
                    }
                }

                // Set only after the loop drains without error, so startup completes once the
                // pending backlog has been sent.
                if (!IsFullyStarted)
                    IsFullyStarted = true;
            }
            catch (Exception ex)
            {
                _traceChangeTracking.Warning(ex, "Error monitoring for store changes.");

                // On any failure all pending changes, queued parents and known hashes are
                // discarded. Clearing the hash set forces every object to be re-sent later instead
                // of being skipped as unchanged.
                lock (_changeTrackingLock)
                {
                    // Start again.
                    //
                    _sortedStoreChanges.Clear();
                    _storeChanges.Clear();
                    _addedOrChangedSet.Clear();
                    _parentStoreChanges.Clear();

                    // Set the error.
                    //
                    _errorRunningChangeTracking = ex;
                }


                // Update status.
                //
                _serviceStatusInfoSync.IsWorking = false;

                // Reporting the error is best effort; a failure here must not stop the restart and
                // the rescheduling below.
                try
                {
                    new TeldeTo.Cloud.ClientLibrary.Service.Api.App().Error(nameof(StoreSynchronizationService) + "." + nameof(ProcessChangeTracking), ex);
                }
                catch { }
                _restart = true;
                _checkSoon.CallThrottled();
            }
            finally
            {
                UpdateErrorRunning();

                // Fast polling when work was done this pass, or when a throttled change is waiting
                // and the client is seen on web; otherwise the slow timer. A null timer means
                // tracking has stopped.
                var changeTracking = didWork || anyThrottledWaiting && SeenOnWeb
                    ? _changeTracking
                    : _changeTrackingSlow;

                changeTracking?.CallDelayed();

                if (changeTracking == null)
                    _traceChangeTracking.Information("Stopped change tracking.");
            }

            return processedStoreChangesCount;
        }

        Guid? ChangeTrackingGetNextParentStoreChanges()
        {
            if (_parentStoreChanges.Any())
            {
                var parentAdded = _parentStoreChanges.Dequeue();

                return parentAdded;
            }
            
            return null;
        }

        StoreChange ChangeTrackingGetNextStoreChange(DateTime utcNow, ChangeTrackingOptions options, bool? isSubscribedWithFeatures, ref bool anyThrottledWaiting)
        {
            StoreChange selectedStoreChange = null;

            if (_sortedStoreChanges.Any())
            {
                for (var sortedNode = _sortedStoreChanges.First; sortedNode != null; sortedNode = sortedNode.Next)
                {
                    var storeChange = sortedNode.Value;

                    if (storeChange.ChangeType == StoreChange.ChangeTypes.Changed && storeChange.Rule != null)
                    {
                        // Apply last sync throttling.
                        //
                        TimeSpan? changeThrottle = null;

                        // For non-subscribed clients with custom settings, we override the custom change throttle.
                        //
                        if (isSubscribedWithFeatures == false && storeChange.Rule.ChangeThrottleFree != null)
                        {
                            changeThrottle = storeChange.Rule.ChangeThrottleFree.Value;
                        }
                        else if (SeenOnWeb)
                        {
                            changeThrottle = storeChange.Rule.ChangeThrottleWhenSeenOnWeb ?? storeChange.Rule.ChangeThrottle;
                        }
                        else
                        {
                            changeThrottle = storeChange.Rule.ChangeThrottle;
                        }
                        
                        // Only Changed entries with a rule are throttled; Added and Removed
                        // entries are always taken immediately, as is anything when NoThrottling
                        // is set.
                        if (changeThrottle is not null && !options.HasFlag(ChangeTrackingOptions.NoThrottling))
                        {
                            DateTime lastSyncUtc;
                            // A change is let through when there is no recorded sync, when the
                            // recorded time lies in the future (clock moved back), or when the
                            // throttle period has elapsed. Example: throttle 30s, last sync at
                            // 10:00:00, now 10:00:20 keeps it waiting; at 10:00:30 it goes and the
                            // last sync time becomes 10:00:30.
                            if (_storeChangeLastSyncUtc.TryGetValue(storeChange.StoreObjectId, out lastSyncUtc) == false ||
                                lastSyncUtc > utcNow ||
                                utcNow - lastSyncUtc >= changeThrottle)
                            {
                                // Recording the time on selection, not on success, means a failed
                                // upload still starts a new throttle window for that object.
                                _storeChangeLastSyncUtc[storeChange.StoreObjectId] = utcNow;

                                selectedStoreChange = storeChange;
                            }
                            else
                            {
                                _traceChangeTracking.Verbose("Throttling update of {itemType} for {duration}.", storeChange.ItemType, utcNow - lastSyncUtc);
                                // Tells the caller to keep polling on the fast timer so the
                                // throttled change is retried once its window opens.
                                anyThrottledWaiting = true;
                            }
                        }
                        else
                        {
                            selectedStoreChange = storeChange;
                        }
                    }
                    else
                    {
                        selectedStoreChange = storeChange;
                    }

                    if (selectedStoreChange != null)
                    {
                        // Remove the notification and proceed with processing it.
                        //
                        _sortedStoreChanges.Remove(sortedNode);
                        // Removes from both the ordered list and the per-object dictionary so the
                        // two stay consistent; the next change for this object starts a new entry.
                        _storeChanges.Remove(selectedStoreChange.StoreObjectId);

                        break;
                    }
                }
            }

            return selectedStoreChange;
        }

        IEnumerable<StoreChange> ChangeTrackingGetNextStoreChanges(DateTime utcNow, ChangeTrackingOptions options, bool? isSubscribedWithFeatures, ref bool anyThrottledWaiting)
        {
            var selectedStoreChanges = new Queue<StoreChange>();

            // Drains every change selectable right now in list order; throttled entries stay in
            // the list and are skipped over, not blocking the ones after them.
            while (true)
            {
                var nextStoreChange = ChangeTrackingGetNextStoreChange(utcNow, options, isSubscribedWithFeatures, ref anyThrottledWaiting);
                if (nextStoreChange is null)
                    break;

                selectedStoreChanges.Enqueue(nextStoreChange);
            }

            return selectedStoreChanges;
        }

        bool ChangeTrackingGetNext(DateTime utcNow, ChangeTrackingOptions options, out IEnumerable<StoreChange> selectedStoreChanges, out Guid? parentAdded, ref bool anyThrottledWaiting)
        {
            parentAdded = null;
                    
            var isSubscribedWithFeatures = IsSubscribedWithFeatures;

            lock (_changeTrackingLock)
            {
                selectedStoreChanges = ChangeTrackingGetNextStoreChanges(utcNow, options, isSubscribedWithFeatures, ref anyThrottledWaiting);
                // Parent additions are only handled once no ordinary store change is ready, so
                // child sync for a new parent runs after pending uploads and deletes.
                if (!selectedStoreChanges.Any())
                {
                    parentAdded = ChangeTrackingGetNextParentStoreChanges();
                }

                if (!selectedStoreChanges.Any() && parentAdded is null)
                    return false;
            }

            return true;
        }

        IDisposable UsingNoChangeTracking()
        {
            return _changeTrackingSuspendedState.UsingState(true);
        }

        IDisposable UsingForceChangeTracking()
        {
            return _changeTrackingSuspendedState.UsingState(false);
        }

        internal IDisposable UsingForceRemoveFromCloud()
        {
            return _forceRemoveFromCloudState.UsingState(true);
        }

        void ProcessParentAdded(Guid parentStoreObjectId)
        {
            using var lockDisposable = Main.Store.UsingLockContext();

            // The parent may have been removed since it was queued; in that case there is nothing
            // to sync.
            var parent = Main.Store.GetObjectById(parentStoreObjectId) as ICloudStorableParent;
            if (parent is null)
                return;

            var cspAttr = parent.GetAttribute<TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes.CloudChildSynchronizationRuleAttribute>();
            if (cspAttr != null)
            {
                foreach (var t in cspAttr.ChildTypeNames)
                {
                    // Called without a prefetched result, so each child type causes its own cloud
                    // query.
                    SynchronizeChildren(parent, Type.GetType(t));
                }
            }
        }

        void ClearAddedOrChangedSet(string type, string parentKey, string key)
        {
            var id = $"{type}~{parentKey}~{key}";

            string removed;
            _addedOrChangedSet.TryRemove(id, out removed);
        }

        void ClearAddedOrChangedSet(TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.DeleteInfo deleteInfo)
        {
            ClearAddedOrChangedSet(deleteInfo.Type, deleteInfo.ParentKey, deleteInfo.Key);
        }

        bool ShouldProcessAddedOrChangedSet(TeldeTo.Cloud.ClientLibrary.Service.Api.Store storeApi, TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.SetInfo setInfo, object storable)
        {
            using var stream = new MemoryStream();
            using (var sw = new TeldeTo.Cloud.ClientLibrary.Service.Api.Json.SafeBsonDataWriter(stream))
            {
                sw.CloseOutput = false;
                storeApi.Serializer.Serialize(sw, storable);
                sw.Flush();
            }
            // Rewinds the stream for hashing; CloseOutput is false above so disposing the writer
            // leaves the stream open for this read.
            stream.Position = 0;

            var id = $"{setInfo.Type}~{setInfo.ParentKey}~{setInfo.Key}";
            // The hash is taken over the BSON serialization of the storable, so any change in
            // serialized content, including ordering produced by the serializer, counts as a
            // change.
            var hashStorable = _addedOrChangedHash.ComputeHash(stream).ToHex();

            var updated = true;
            // Keys the hash by "type~parentKey~key", the same form ClearAddedOrChangedSet builds,
            // so a delete clears the stored hash and a later re-add of the same key is always
            // sent. Returns false only when an entry already exists with an identical hash; a
            // first sighting always counts as updated.
            _addedOrChangedSet.AddOrUpdate(id, hashStorable, (k, v) =>
            {
                if (v == hashStorable)
                {
                    updated = false;
                    return v;
                }

                return hashStorable;
            });

            return updated;
        }

        void ProcessStoreAddedOrChanged(IEnumerable<StoreChange> storeChanges)
        {
            var storeApi = new TeldeTo.Cloud.ClientLibrary.Service.Api.Store(JsonSerializerSettings);

            var queuedChanges = new List<Tuple<StoreChange, CloudSynchronizationRuleAttribute, TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.SetInfo, object>>();
            foreach (var storeChange in storeChanges)
            {
                CloudSynchronizationRuleAttribute syncRule;
                TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.SetInfo setInfo;
                object storable;
                ProcessStoreAddedOrChangedPrepare(storeChange, storeApi, out syncRule, out setInfo, out storable);

                if (!ShouldProcessAddedOrChangedSet(storeApi, setInfo, storable))
                    continue;

                queuedChanges.Add(new Tuple<StoreChange, CloudSynchronizationRuleAttribute, Cloud.ClientLibrary.Service.Api.Info.Store.SetInfo, object>(storeChange, syncRule, setInfo, storable));
            }

            var sw = System.Diagnostics.Stopwatch.StartNew();
            // Runs even when every change was skipped as unchanged, in which case the batch is
            // empty.
            var batchResults = storeApi.SetBatch(queuedChanges.Select(item => item.Item3), queuedChanges.Select(item => item.Item4));
            sw.Stop();

            int index = 0;
            // SetBatch results are matched to queuedChanges by position, so the batch call must
            // return one result per queued item in the same order. Skipped unchanged items never
            // reach queuedChanges, which keeps the two sequences aligned.
            foreach (var batchInfo in batchResults)
            {
                var tuple = queuedChanges.ElementAt(index);

                ProcessStoreAddedOrChangedResult(tuple.Item1, batchInfo, tuple.Item2);
                index++;
            }

            _traceChangeTracking.Verbose("SetBatch on cloud (T={elapsed})", sw.Elapsed);
        }
    }
}
