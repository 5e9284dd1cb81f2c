/*
 * Queues local store additions, changes and removals as per-object change records and applies the
 * cloud's answers to those records back to the local store. The synchronous store event handlers
 * create or refresh one StoreChange per store object id under _changeTrackingLock, move it to the
 * end of _sortedStoreChanges and request a throttled change-tracking pass. Later, the processing
 * methods build the SetInfo for an add or change, interpret the SetReturnInfo the cloud returns,
 * or send a delete for a removal. The BetterAvailable and Saved results write to the store inside
 * its lock context with change tracking suppressed, so those writes are not queued again as local
 * changes. A timer handler runs valid-for processing when no signal connection is handling cloud
 * events, records any error and restarts the timer.
 */
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.OmniStore;
using Newtonsoft.Json;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using System;
using System.Collections.Generic;
using System.Timers;
using CyriLio.Util.Threading;
using BelviRo.Extensions;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;

public partial class StoreSynchronizationService : IDisposableSafe
{
    #region Store events

    /// <summary>
    /// First phase of an add or change: reads the item's synchronization rule and hands back a
    /// SetInfo plus the result of Clone on the item for the send phase. The revision and group key
    /// come from the change's SyncInfo, so they are null for an item that has no cloud sync info
    /// yet. The cloudStore parameter is not read here.
    /// </summary>
    private void ProcessStoreAddedOrChangedPrepare(StoreChange storeChange,
        TeldeTo.Cloud.ClientLibrary.Service.Api.Store cloudStore,
        out CloudSynchronizationRuleAttribute rule,
        out SetInfo setInfo, out object storable)
    {
        rule = storeChange.Item.GetAttribute<CloudSynchronizationRuleAttribute>();
        storable = storeChange.Item.Clone();

        _traceChangeTracking.Verbose("{typeName} {changeType}, synchronizing to cloud", storeChange.ItemType.Name,
            storeChange.ChangeType);

        //
        // Return the sync info for the next phase
        //
        setInfo = new SetInfo(rule)
        {
            Type = storeChange.ItemType.GetPartialAssemblyQualifiedName(),
            CloudRevision = storeChange.SyncInfo?.CloudRevision,
            ParentKey = storeChange.CloudParentPersistentKey,
            GroupKey = storeChange.SyncInfo?.GroupKey,
            Key = storeChange.CloudPersistentKey,
            CloudObjectId = storeChange.Item.GetCloudObjectId(storeChange.CloudParentPersistentKey)
        };
    }

    /// <summary>
    /// Second phase: acts on the cloud's SetReturnInfo for one queued change. The result selects
    /// the path: BetterAvailable replaces the local item with the cloud copy, Saved records the new
    /// cloud sync info, NoLongerExists applies the rule's local behavior, and NoStorable, ReadOnly
    /// or any other value is only logged.
    /// </summary>
    private void ProcessStoreAddedOrChangedResult(StoreChange storeChange,
        SetReturnInfo setReturn, CloudSynchronizationRuleAttribute rule)
    {
        _traceChangeTracking.Verbose(
            "Set {typeName} on cloud (Result={result}, LocalCloudRevision={cloudRevision}, CloudRevision={cloudRevision})",
            storeChange.ItemType.Name, setReturn.Result, storeChange.SyncInfo?.CloudRevision,
            setReturn.CloudStorable?.CloudRevision);

        // The cloud holds a better version than the one just sent, so the local item is swapped
        // for it instead of being confirmed.
        if (setReturn.Result == SetResults.BetterAvailable)
        {
            // Holding the store lock keeps the item from being removed between the IsInStore check
            // and the exchange, and suppressing change tracking keeps the exchange from being
            // queued back as a new local change.
            using (Main.Store.UsingLockContext())
            using (_ = UsingNoChangeTracking())
            {
                //
                // If we want to save the newer copy from the cloud, then let's exchange the local copy
                // with the better version from the cloud.
                //
                if (Main.Store.IsInStore(storeChange.Item))
                {
                    // Type.GetType returns null when the type string cannot be resolved; the local
                    // item then stays as it is, but the queued change is still dropped below.
                    var cloudType = Type.GetType(setReturn.Type);
                    if (cloudType == null)
                    {
                        _traceChangeTracking.Warning("Can't instantiate type from the cloud (Type=" + setReturn.Type +
                                                     ").");
                    }
                    else
                    {
                        // Deserializes the cloud copy with the service's JsonSerializerSettings. A
                        // null result throws from inside the using blocks, so the queued change is
                        // not removed and the synchronized-from-cloud count is not incremented.
                        var betterStorable = (ICloudStorable)setReturn.CloudStorable.GetStorable(cloudType,
                            JsonSerializerSettings);
                        if (betterStorable == null)
                        {
                            _traceChangeTracking.Warning(
                                "Can't deserialize storable from the cloud (Type={SetReturnType}, Key={CloudStorableKey}).",
                                setReturn.Type, setReturn.CloudStorable.Key);
                            throw new Exception(
                                $"Can't deserialize storable from the cloud (Type={setReturn.Type}, Key={setReturn.CloudStorable.Key}).");
                        }

                        //
                        // Make sure that the synchronization service knows not to pay attention to this change.
                        //
                        betterStorable.ChangeId = Guid.NewGuid();

                        // Swaps the old instance for the cloud copy in the store; storeChange.Item
                        // still refers to the old instance afterwards.
                        Main.Store.Exchange(storeChange.Item, betterStorable);

                        // A missing cloud revision defaults to 1. ExpiresAtUtc is now plus
                        // ValidFor, for example a ValidFor of 10 minutes at 12:00 UTC gives 12:10
                        // UTC, and it stays null when the cloud gives no ValidFor. The ChangeId
                        // matches the new storable's, which ties this sync info to the exchanged
                        // instance.
                        var betterSyncInfo = new CloudStoreSynchronizationInfo
                        {
                            Type = setReturn.Type, Key = setReturn.CloudStorable.Key,
                            ParentKey = setReturn.CloudStorable.ParentKey,
                            CloudRevision = setReturn.CloudStorable.CloudRevision ?? 1,
                            GroupKey = setReturn.CloudStorable.GroupKey,
                            ExpiresAtUtc = setReturn.ValidFor != null
                                ? DateTime.UtcNow + setReturn.ValidFor.Value
                                : null,
                            ChangeId = betterStorable.ChangeId
                        };

                        // The sync info is stored under the parent key the cloud returned, not the
                        // one captured when the change was queued.
                        _cloudStoreSync.Set(betterSyncInfo, betterStorable, setReturn.CloudStorable.ParentKey);
                    }
                }

                //
                // Remove this change, we've just overwritten the item with a version from the cloud.
                //
                lock (_changeTrackingLock)
                {
                    // Runs whether or not the exchange happened, so a missing type or an item no
                    // longer in the store also ends this change.
                    _storeChanges.Remove(storeChange.StoreObjectId);
                }

                _traceChangeTracking.Verbose(
                    "Exchange {typeName} ({objectId}) locally (ValidFor={validFor}, Queue={count})",
                    storeChange.ItemType.Name, storeChange.StoreObjectId, setReturn.ValidFor, _storeChanges.Count);
            }

            // Counted once per BetterAvailable result, including when no exchange was done.
            IncrementSynchronizedFromCloudCount();

            return;
        }

        if (setReturn.Result == SetResults.Saved)
        {
            // confirm a new item on the cloud

            using (Main.Store.UsingLockContext())
            using (_ = UsingNoChangeTracking())
            {
                // Uses the ChangeId captured when the change was queued, so the stored sync info
                // refers to the version that was actually sent.
                var syncInfo = new CloudStoreSynchronizationInfo
                {
                    Type = setReturn.Type, Key = setReturn.CloudStorable.Key,
                    ParentKey = setReturn.CloudStorable.ParentKey,
                    CloudRevision = setReturn.CloudStorable.CloudRevision ?? 1,
                    GroupKey = setReturn.CloudStorable.GroupKey,
                    ExpiresAtUtc = setReturn.ValidFor != null ? DateTime.UtcNow + setReturn.ValidFor.Value : null,
                    ChangeId = storeChange.ChangeId
                };

                // If the item was removed while the set was in flight, no sync info is stored for
                // it.
                if (Main.Store.IsInStore(storeChange.Item))
                    _cloudStoreSync.Set(syncInfo, storeChange.Item, storeChange.CloudParentPersistentKey);

                //
                // If we had a change queued for this item, then update its sync info
                //
                lock (_changeTrackingLock)
                {
                    // An entry under the same object id may be present because a newer event
                    // arrived during the set. Giving it this sync info means its own later set
                    // carries the revision the cloud just returned rather than the older one.
                    if (_storeChanges.TryGetValue(storeChange.StoreObjectId, out var newerStoreChange))
                    {
                        _traceChangeTracking.Verbose(
                            "Updated newer {typeName} ({objectId}) SyncInfo (CloudRevision={cloudRevision})",
                            storeChange.ItemType.Name, storeChange.StoreObjectId, setReturn.CloudStorable.CloudRevision);

                        newerStoreChange.SyncInfo = syncInfo;
                    }
                }
            }

            // Only the Saved path increments the synchronized-to-cloud count.
            IncrementSynchronizedToCloudCount();

            _traceChangeTracking.Verbose(
                "Set {typeName} ({objectId}) locally (ValidFor={validFor}, Queue={count})",
                storeChange.ItemType.Name, storeChange.StoreObjectId, setReturn.ValidFor, _storeChanges.Count);

            return;
        }
        else
        {
            //
            // If the item does not exist in the cloud, we might want to remove it from the local side
            //
            if (setReturn.Result == SetResults.NoLongerExists)
            {
                // The cloud has no object with this key, so the rule's CloudNoLongerExistsBehavior
                // decides what happens to the local copy.
                _traceChangeTracking.Verbose(
                    "Object {objectId} of type {assemblyName} no longer exists in the cloud.",
                    storeChange.StoreObjectId, storeChange.ItemType.GetPartialAssemblyQualifiedName());

                // Only the store lock is held here; change tracking is not suppressed around this
                // whole block, only around the removal below.
                using (Main.Store.UsingLockContext())
                {
                    if (Main.Store.IsInStore(storeChange.Item))
                    {
                        //
                        // Clear cloud synchronization info so that the change-id is cleared properly.
                        //
                        _cloudStoreSync.Clear(storeChange.Item, storeChange.CloudParentPersistentKey);

                        // Nothing below runs when the item has already left the store.
                        switch (rule.CloudNoLongerExistsBehavior)
                        {
                            case CloudNoLongerExistsBehaviors.KeepLocal:
                            {
                                // KeepLocal keeps the item, forgets that it was ever added or
                                // changed in the cloud so the next synchronization sends it again,
                                // and exchanges the item with itself to mark it dirty.
                                _traceChangeTracking.Verbose(
                                    "Keeping {typeName} on local (no longer exists in the cloud, Queue={count})",
                                    storeChange.ItemType.Name, _storeChanges.Count);
                                //
                                // No longer on the cloud, so clear that addition/change data so that the next time
                                // we decide to synchronize back to the cloud, we'll force it.
                                //
                                ClearAddedOrChangedSet(storeChange.ItemType.GetPartialAssemblyQualifiedName(),
                                    storeChange.CloudParentPersistentKey, storeChange.CloudPersistentKey);

                                //
                                // Mark item as dirty so that the the version manager gets notified.
                                //
                                Main.Store.Exchange(storeChange.Item, storeChange.Item, false);
                                break;
                            }
                            // Removal is done with change tracking suppressed, so it is not queued
                            // as a local removal and is not sent to the cloud as a delete.
                            case CloudNoLongerExistsBehaviors.RemoveLocal:
                            {
                                _traceChangeTracking.Verbose(
                                    "Remove {typeName} locally (no longer exists rule) (ValidFor={validFor}, Queue={count})",
                                    storeChange.ItemType.Name, setReturn.ValidFor, _storeChanges.Count);

                                using (UsingNoChangeTracking())
                                    Main.Store.Remove(storeChange.Item);
                                break;
                            }
                            // Requires a parameterless constructor on the stored type. The
                            // exchange here is not wrapped in UsingNoChangeTracking, so the store
                            // events it raises reach the handlers below.
                            case CloudNoLongerExistsBehaviors.ReplaceLocalWithDefault:
                            {
                                _traceChangeTracking.Verbose(
                                    "Replace {typeName} with default locally (no longer exists rule) (ValidFor={validFor}, Queue={count})",
                                    storeChange.ItemType.Name, setReturn.ValidFor, _storeChanges.Count);

                                //
                                // Create a new default storable.
                                //
                                var defaultStorable = (ICloudStorable)Activator.CreateInstance(storeChange.ItemType);

                                //
                                // Exchange the storable so that it no longer holds the loaded data.
                                //
                                Main.Store.Exchange(storeChange.Item, defaultStorable);

                                //
                                // Set defaults.
                                //
                                if (defaultStorable is ISetDefaults provider)
                                    provider.SetDefaults(Main.Store);

                                break;
                            }
                            // Any other behavior leaves the local item as it is, with its cloud
                            // sync info already cleared above.
                            default:
                            {
                                break;
                            }
                        }
                    }
                }
            }
            //
            // In this case, ignore this change. It might be resolved the next time a change occurs.
            //
            else if (setReturn.Result == SetResults.NoStorable)
            {
                // NoStorable is treated as the storable being too large; nothing local is changed
                // and the next change to the item tries again.
                _traceChangeTracking.Information("Set {typeName} on cloud too large. Skipped.",
                    storeChange.ItemType.Name);
            }
            else if (setReturn.Result == SetResults.ReadOnly)
            {
                // A read-only cloud object is left as it is, and the local item is not changed
                // either.
                _traceChangeTracking.Information("Set {typeName} on cloud is read-only. Skipped.",
                    storeChange.ItemType.Name);
            }
            //
            // This shouldn't happen. Need to see why it did.
            //
            else
            {
                // Any result not handled above is logged as a warning and otherwise ignored.
                _traceChangeTracking.Warning("Unknown SetResult {result} for {typeName}. Skipped.", setReturn.Result,
                    storeChange.ItemType.Name);
            }
        }
    }

    /// <summary>
    /// Handles a queued local removal. Depending on the item's rule or a forced flag it deletes the
    /// object from the cloud, or only forgets the local sync info and keeps the cloud copy.
    /// </summary>
    private void ProcessStoreRemoved(StoreChange storeChange)
    {
        _traceChangeTracking.Verbose("{typeName} {changeType}, synchronizing to cloud", storeChange.ItemType.Name,
            storeChange.ChangeType);

        //
        // The sync info will be null if for some reason the set previously failed and the item
        // doesn't exist in the cloud.
        //
        if (storeChange.SyncInfo == null)
            return;

        // The rule is read from the removed item instance captured when the removal was queued.
        var rule = storeChange.Item.GetAttribute<CloudSynchronizationRuleAttribute>();

        // ForceRemoveFromCloud, set when the removal was queued, makes the cloud delete happen
        // even when the rule says KeepInCloud.
        if (rule.LocalNoLongerExistsBehavior == LocalNoLongerExistsBehaviors.RemoveFromCloud ||
            storeChange.ForceRemoveFromCloud)
        {
            // A new API store is created for each delete, using the service's serializer settings.
            var cloudStore = new TeldeTo.Cloud.ClientLibrary.Service.Api.Store(JsonSerializerSettings);
            // The revision and group key sent here come from the sync info captured at queue time;
            // the NotDeletedNewerExists result shows that the cloud can refuse the delete when it
            // holds a newer copy.
            var deleteInfo = new DeleteInfo(rule)
            {
                Type = storeChange.ItemType.GetPartialAssemblyQualifiedName(),
                CloudRevision = storeChange.SyncInfo?.CloudRevision,
                GroupKey = storeChange.SyncInfo?.GroupKey,
                Key = storeChange.CloudPersistentKey,
                ParentKey = storeChange.CloudParentPersistentKey
            };

            // The cloud call is made synchronously on the processing thread.
            var deleteReturn = cloudStore.Delete(deleteInfo);

            _traceChangeTracking.Verbose("Delete {typeName} from cloud (CloudRemovalBehavior) (Result={result})",
                storeChange.ItemType.Name, deleteReturn.Result);

            //
            // No longer in the cloud, so clear that addition/change data so that the next time
            // we decide to synchronize back to the cloud, we'll force it.
            //
            ClearAddedOrChangedSet(deleteInfo);

            // Whatever the delete result, it is only logged; the added/changed record above and
            // the sync info below are cleared in every case.
            if (deleteReturn.Result == DeleteReturnInfo.DeleteResults.NotDeletedNewerExists)
            {
                _traceChangeTracking.Warning(
                    "Object {assemblyName} with Key={key} was not deleted from the cloud because a newer copy exists in the cloud",
                    storeChange.ItemType.GetPartialAssemblyQualifiedName(), storeChange.CloudPersistentKey);
            }
            else if (deleteReturn.Result == DeleteReturnInfo.DeleteResults.NotFound)
            {
                _traceChangeTracking.Warning(
                    "Object {assemblyName} with Key={key} was not deleted from the cloud because it was not found in the cloud",
                    storeChange.ItemType.GetPartialAssemblyQualifiedName(), storeChange.CloudPersistentKey);
            }
            else if (deleteReturn.Result == DeleteReturnInfo.DeleteResults.NotDeletedReadOnly)
            {
                _traceChangeTracking.Warning(
                    "Object {assemblyName} with Key={key} was not deleted from the cloud because it is read-only in the cloud",
                    storeChange.ItemType.GetPartialAssemblyQualifiedName(), storeChange.CloudPersistentKey);
            }
            else if (deleteReturn.Result != DeleteReturnInfo.DeleteResults.Deleted)
            {
                _traceChangeTracking.Warning(
                    "Unknown DeleteResult {result} when deleting {assemblyName} with Key={key} from the cloud",
                    deleteReturn.Result, storeChange.ItemType.GetPartialAssemblyQualifiedName(),
                    storeChange.CloudPersistentKey);
            }

            // Clears the local sync info even when the cloud refused or did not find the object.
            _cloudStoreSync.Clear(storeChange.Item, storeChange.CloudParentPersistentKey);
        }
        else if (rule.LocalNoLongerExistsBehavior == LocalNoLongerExistsBehaviors.KeepInCloud)
        {
            // KeepInCloud leaves the cloud object alone and drops only the local link to it.
            _traceChangeTracking.Verbose("Delete {typeName} locally (CloudRemovalBehavior)",
                storeChange.ItemType.Name);

            _cloudStoreSync.Clear(storeChange.Item, storeChange.CloudParentPersistentKey);
        }
        else
        {
            // Any other rule value does nothing except log a warning, and the sync info is left in
            // place.
            _traceChangeTracking.Warning("Unknown CloudRemovalBehavior {noLongerExistsBehavior}.",
                rule.LocalNoLongerExistsBehavior);
        }
    }

    #endregion Store events

    #region EventHandlers

    /// <summary>
    /// Runs synchronously within the store's add notification. Parent items whose children need
    /// syncing are queued separately, then cloud storables are merged into the per-object change
    /// queue as additions.
    /// </summary>
    private void Store_ItemAdded_Synchronous(object sender, BelviRo.OmniStore.Store.ItemAddedMessageArgs e)
    {
        //
        // If the added item is a parent of a child with synchronization, make sure to handle that.
        //
        if (e.Item is ICloudStorableParent && e.Item.GetAttribute<CloudChildSynchronizationRuleAttribute>() != null)
        {
            // The parent id is queued before the seeking-parent and ignore checks, so those checks
            // do not stop parent handling.
            lock (_changeTrackingLock)
            {
                _parentStoreChanges.Enqueue(e.ObjectId);
            }

            // The null-conditional call means no pass is requested while _changeTracking is not
            // set.
            _changeTracking?.CallThrottled();
        }

        // Items that are still seeking a parent are skipped here.
        if (e.IsSeekingParent) return;
        if (e.Item is not ICloudStorable cloudStorable) return;

        // Storables excluded by rule are never queued; only the trace notes them.
        if (IsIgnoredLocalStorable(cloudStorable))
        {
            _traceChangeTracking.Verbose("[added] Ignoring local storable {typeName} with key {key} (ignored by rule).",
                cloudStorable.GetType().GetPartialAssemblyQualifiedName(),
                ((ICloudStorableParent)cloudStorable).GetCloudPersistentKey());
            return;
        }

        lock (_changeTrackingLock)
        {
            // When the calling thread has change tracking suspended, nothing is queued.
            if (_changeTrackingSuspendedState.GetThreadState())
                return;

            // One StoreChange exists per store object id, so repeated events for the same object
            // merge into one entry instead of piling up.
            if (!_storeChanges.TryGetValue(e.ObjectId, out var storeChange))
            {
                storeChange = new StoreChange();

                _storeChanges.Add(e.ObjectId, storeChange);

                storeChange.SortedNode = _sortedStoreChanges.AddLast(storeChange);

                _traceChangeTracking.Verbose("Object {typeName} ({objectId}) add queued (new)", e.StoredType.Name,
                    e.ObjectId);
            }
            else
            {
                // Moving an existing entry to the end keeps _sortedStoreChanges ordered by each
                // object's latest event; events for A, B, then A give the order B, A.
                _sortedStoreChanges.Remove(storeChange);

                storeChange.SortedNode = _sortedStoreChanges.AddLast(storeChange);

                _traceChangeTracking.Verbose("Object {typeName} ({objectId}) add queued (existing)", e.StoredType.Name,
                    e.ObjectId);
            }

            // Every field is overwritten with the latest event's values, so an add after an
            // earlier queued change or removal replaces it.
            storeChange.Item = cloudStorable;
            storeChange.ItemType = e.StoredType;
            storeChange.ChangeId = cloudStorable.ChangeId;
            storeChange.CloudPersistentKey = ((ICloudStorableParent)cloudStorable).GetCloudPersistentKey();
            storeChange.CloudParentPersistentKey = (e.Parent as ICloudStorableParent)?.GetCloudPersistentKey();
            storeChange.ChangeType = StoreChange.ChangeTypes.Added;
            // The sync info is taken through CloneMe at queue time; it is null when the item has
            // none, which later means no cloud revision is sent.
            storeChange.SyncInfo = _cloudStoreSync.Get(cloudStorable,
                storeChange.CloudParentPersistentKey)?.CloneMe();
            storeChange.StoreObjectId = e.ObjectId;

            // Requested inside the lock, after the entry is complete.
            _changeTracking?.CallThrottled();
        }
    }

    /// <summary>
    /// Same merge logic as the add handler, but marks the entry as Changed and also stores the
    /// rule, which can drop changes before they are queued.
    /// </summary>
    private void Store_ItemChanged_Synchronous(object sender, BelviRo.OmniStore.Store.ItemChangedMessageArgs e)
    {
        if (e.IsSeekingParent) return;
        if (e.NewItem is not ICloudStorable cloudStorable) return;

        var rule = cloudStorable.GetAttribute<CloudSynchronizationRuleAttribute>();

        // With this rule flag set, changes are discarded, not deferred, until SeenOnWeb becomes
        // true.
        if (rule.SynchronizeChangesOnlyWhenSeenOnWeb && !SeenOnWeb)
            return;

        if (IsIgnoredLocalStorable(cloudStorable))
        {
            _traceChangeTracking.Verbose(
                "[changed] Ignoring local storable {typeName} with key {key} (ignored by rule).",
                cloudStorable.GetType().GetPartialAssemblyQualifiedName(),
                ((ICloudStorableParent)cloudStorable).GetCloudPersistentKey());
            return;
        }

        lock (_changeTrackingLock)
        {
            if (_changeTrackingSuspendedState.GetThreadState())
                return;

            // Finds or creates the single entry for this object id, as in the add handler.
            if (!_storeChanges.TryGetValue(e.ObjectId, out var storeChange))
            {
                storeChange = new StoreChange();

                _storeChanges.Add(e.ObjectId, storeChange);

                storeChange.SortedNode = _sortedStoreChanges.AddLast(storeChange);

                _traceChangeTracking.Verbose("Object {typeName} ({objectId}) change queued (new)", e.StoredType.Name,
                    e.ObjectId);
            }
            else
            {
                // Moves the existing entry to the end so the queue stays ordered by latest event.
                _sortedStoreChanges.Remove(storeChange);

                storeChange.SortedNode = _sortedStoreChanges.AddLast(storeChange);

                _traceChangeTracking.Verbose("Object {typeName} ({objectId}) change queued (existing)",
                    e.StoredType.Name, e.ObjectId);
            }

            // The new item instance from the event replaces any instance captured by an earlier
            // event.
            storeChange.Item = (ICloudStorable)e.NewItem;
            storeChange.ItemType = e.StoredType;
            storeChange.ChangeId = cloudStorable.ChangeId;
            storeChange.CloudPersistentKey = ((ICloudStorableParent)cloudStorable).GetCloudPersistentKey();
            storeChange.CloudParentPersistentKey = (e.Parent as ICloudStorableParent)?.GetCloudPersistentKey();
            storeChange.ChangeType = StoreChange.ChangeTypes.Changed;
            storeChange.SyncInfo = _cloudStoreSync.Get(cloudStorable,
                storeChange.CloudParentPersistentKey)?.CloneMe();
            storeChange.StoreObjectId = e.ObjectId;
            // Only the change path sets Rule on the entry.
            storeChange.Rule = rule;

            _changeTracking?.CallThrottled();
        }
    }

    /// <summary>
    /// Queues a local removal in the same per-object queue, carrying whether this thread asked for
    /// the object to be removed from the cloud.
    /// </summary>
    private void Store_ItemRemoving_Synchronous(object sender, BelviRo.OmniStore.Store.ItemRemovedMessageArgs e)
    {
        if (e.IsSeekingParent) return;
        if (!(e.Item is ICloudStorable cloudStorable)) return;

        if (IsIgnoredLocalStorable(cloudStorable))
        {
            _traceChangeTracking.Verbose("[remove] Ignoring local storable {typeName} with key {key} (ignored by rule).",
                cloudStorable.GetType().GetPartialAssemblyQualifiedName(),
                ((ICloudStorableParent)cloudStorable).GetCloudPersistentKey());
            return;
        }

        lock (_changeTrackingLock)
        {
            // A suspended thread queues nothing, so removals done under suppressed tracking never
            // reach ProcessStoreRemoved.
            if (_changeTrackingSuspendedState.GetThreadState())
                return;

            if (!_storeChanges.TryGetValue(e.ObjectId, out var storeChange))
            {
                // The force flag is read from the current thread's state at the moment of the
                // event.
                storeChange = new StoreChange
                {
                    //
                    // The following lines will allow the store synchronization to know that this change
                    // is supposed to be removed from the cloud. If the item is being removed because of
                    // this removal operation, then it will be removed from the cloud automatically (in the
                    // ProcessStoreRemoved method).
                    //
                    ForceRemoveFromCloud = _forceRemoveFromCloudState.GetThreadState()
                };

                _storeChanges.Add(e.ObjectId, storeChange);

                storeChange.SortedNode = _sortedStoreChanges.AddLast(storeChange);

                _traceChangeTracking.Verbose("Object {typeName} ({objectId}) remove queued (new)", e.StoredType.Name,
                    e.ObjectId);
            }
            else
            {
                // The flag is combined with OR, so once any merged event forced cloud removal it
                // stays forced.
                storeChange.ForceRemoveFromCloud =
                    storeChange.ForceRemoveFromCloud || _forceRemoveFromCloudState.GetThreadState();

                _sortedStoreChanges.Remove(storeChange);

                storeChange.SortedNode = _sortedStoreChanges.AddLast(storeChange);

                _trace.Verbose("Object {typeName} ({objectId}) remove queued (existing)", e.StoredType.Name,
                    e.ObjectId);
            }

            // The item is the instance being removed; ProcessStoreRemoved reads the rule from it.
            storeChange.Item = (ICloudStorable)e.Item;
            storeChange.ItemType = e.StoredType;
            storeChange.ChangeId = cloudStorable.ChangeId;
            storeChange.CloudPersistentKey = ((ICloudStorableParent)cloudStorable).GetCloudPersistentKey();
            storeChange.CloudParentPersistentKey = (e.Parent as ICloudStorableParent)?.GetCloudPersistentKey();
            // A removal replaces any earlier add or change queued for the same object, so only the
            // delete path runs for it.
            storeChange.ChangeType = StoreChange.ChangeTypes.Removed;
            // A missing sync info makes ProcessStoreRemoved return without contacting the cloud.
            storeChange.SyncInfo = _cloudStoreSync.Get(cloudStorable,
                storeChange.CloudParentPersistentKey)?.CloneMe();
            storeChange.StoreObjectId = e.ObjectId;

            _changeTracking?.CallThrottled();
        }
    }

    #endregion EventHandlers

    /// <summary>
    /// Timer tick that refreshes status and, when needed, polls the cloud for valid-for expiry. Any
    /// failure is stored, reported, and triggers a restart request, and the timer is started again
    /// on every exit path.
    /// </summary>
    private void _validForTimer_Elapsed(object sender, ElapsedEventArgs e)
    {
        try
        {
            UpdateStatus();
            UpdateSignalStatus();

            lock (_cloudSyncLock)
            {
                // While the signal connection is up and no forced run is pending, valid-for
                // polling is skipped and any earlier error is cleared.
                if (_signalConnected && !_forceValidFor)
                {
                    //
                    // Signal is handling cloud events for us
                    //
                    _errorRunningValidFor = null;
                    return;
                }

                //
                // Process valid-for
                //
                ProcessValidFor(_forceValidFor);

                // The force flag is cleared only after ProcessValidFor returns; if it throws, the
                // flag stays set and the next tick runs a forced pass again.
                _forceValidFor = false;
            }

            // A tick that got this far without an exception clears the recorded error.
            _errorRunningValidFor = null;
        }
        catch (Exception ex)
        {
            _traceValidFor.Warning(ex, "Error processing valid-for.");

            // The stored exception is what UpdateErrorRunning reports in the finally block.
            _errorRunningValidFor = ex;

            try
            {
                // Reporting through App is wrapped in its own try so that a reporting failure
                // cannot stop the restart request below.
                var app = new App();
                app.Error("StoreSynchronizationService.ValidForTimer_Elapsed", ex);
            }
            catch
            {
                // ignored
            }

            // Sets the restart flag and requests a throttled check so recovery runs soon rather
            // than waiting for the next tick.
            _restart = true;
            _checkSoon.CallThrottled();
        }
        finally
        {
            try
            {
                // The timer is started again after each tick, including the early return taken
                // while the signal connection is up. An ObjectDisposedException from a disposed
                // timer is ignored.
                _validForTimer.Start();

                UpdateErrorRunning();
            }
            catch (ObjectDisposedException)
            {
                // ignored
            }
        }
    }
}
