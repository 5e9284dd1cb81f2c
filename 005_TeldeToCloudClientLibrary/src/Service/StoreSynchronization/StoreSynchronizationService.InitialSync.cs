/*
 * Reconciles the local object store with the cloud store right after connecting, within the
 * partial StoreSynchronizationService class. InitialSync may first request a service restart and
 * wait for a server throttle. Then, inside a retry block, it holds the store lock, clears pending
 * change queues and deletes temporary cloud objects once. It pairs local and cloud storables that
 * share a type and parent key into groups, filling in missing child lists through batched GetAll
 * calls of up to 50 requests. Each group goes to Synchronize, which picks single or multiple
 * handling from the type's rule, and SynchronizeAllChildren ends the pass. Outside a synchronous
 * or first synchronization, a run that holds the lock too long throws a timeout exception and is
 * retried, up to a separate cap for timeouts.
 */
using Newtonsoft.Json;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.OmniStore;
using BelviRo.OmniStore.Accessors;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
    using Info = TeldeTo.Cloud.ClientLibrary.Service.Api.Info;

    public partial class StoreSynchronizationService : IDisposableSafe
    {
        /// <summary>
        /// With isSynchronous true, the two-second start-up sleep, the server throttle wait and
        /// every lock-time timeout check are skipped, so the pass runs to completion in one go.
        /// </summary>
        private void InitialSync(bool isSynchronous)
        {
            _trace.Information("Performing initial synchronization...");

            // Both flags are captured under the store lock and used after it is released, so the
            // restart callback and the sleep below run without holding the lock.
            bool restartQueued = false;
            bool isFirstSynchronization = false;
            using (var _ = Main.Store.UsingLockContext())
            {
                // The same flag later disables the timeout checks, so the store's first
                // synchronization is never paused and restarted for taking too long.
                isFirstSynchronization = _connectInfo.Item.IsStoreInitialSynchronization;

                if (
                    isFirstSynchronization &&
                    Main.Setup.RestartServiceAfterInitialConnection
                    )
                {
                    // The queued state is written to the shared connect info while the lock is
                    // held; the local copy drives the restart request once the lock is gone.
                    _connectInfo.Item.IsServiceRestartQueued = true;
                    restartQueued = true;
                }
            }

            if (!isSynchronous)
            {
                // Sleep a little bit to allow enough time for all stores to connect first and obtain some kind of synchronization privilege.
                Thread.Sleep(2000);
            }

            // If the restart handler leaves RestartQueued false, the process exits with code 1
            // before any synchronization work begins.
            if (restartQueued)
            {
                Setup.RestartServiceEventArgs e = new Setup.RestartServiceEventArgs();

                Main.Setup.OnConnected_RestartService(e);

                // If our exit wasn't queued, that means the client will restart here.
                // We don't want the rest of the initial synchronization to stall things
                // by delaying startup, so just exit here and call it a day.
                if (!e.RestartQueued)
                {
                    Environment.Exit(1);
                    // Blocks this thread indefinitely so that no synchronization work starts while
                    // the process is shutting down.
                    Thread.Sleep(Timeout.Infinite);
                }
            }

            // These counters live outside the retried delegate so they accumulate across attempts:
            // retries counts ordinary failures and timeoutRetries counts lock-time pauses.
            int retries = 0;
            int timeoutRetries = 0;
            // Set after the first DeleteTemporary call so that later retry attempts do not delete
            // temporary cloud objects again.
            bool tempDeleted = false;
            RetryBlock.Run<RetrySynchronizationException>(
                delegate ()
                {
                    // Timer for this attempt; it is restarted after the child batches are fetched,
                    // so only the per-group synchronization counts toward the lock-time limit.
                    Stopwatch t0 = Stopwatch.StartNew();

                    Api.Store storeApi = new Api.Store(JsonSerializerSettings);

                    // Each attempt starts from a fresh connection state: open naming connections
                    // are closed, a hello is sent and statistics are reset before any store call.
                    Api.Naming.CloseAllConnections();
                    ConnectService.SendHello();
                    ResetStatistics();

                    if (!isSynchronous)
                    {
                        Info.Store.ThrottleReturnInfo throttleInfo = storeApi.Throttle(new Info.Store.ThrottleInfo { Name = "Initialize" });
                        // The server-requested delay is honoured only when it is above zero and
                        // below 15 minutes; for example, DelayS 30 waits 30 seconds, while DelayS
                        // 0 or 1200 (20 minutes) goes on at once.
                        TimeSpan throttleDelay = TimeSpan.FromSeconds(throttleInfo.DelayS);
                        if (throttleDelay > TimeSpan.Zero && throttleDelay < TimeSpan.FromMinutes(15))
                        {
                            _trace.Verbose("Waiting {delayS:0.0} seconds before initialize...", throttleInfo.DelayS);
                            Thread.Sleep(TimeSpan.FromSeconds(throttleInfo.DelayS));
                        }
                    }

                    // Everything from here to the end of the children pass runs under the store
                    // lock and a no-change-tracking scope, which is why the timeout checks cut a
                    // long run short.
                    using (var _ = Main.Store.UsingLockContext())
                    using (this.UsingNoChangeTracking())
                    {
                        // Although nothing is expected to be in the queues right now, it doesn't hurt to clear out any
                        // spoiled tickets.
                        lock (_changeTrackingLock)
                        {
                            // The queues are emptied under _changeTrackingLock, and the stored
                            // change-tracking error is reset so that a new attempt does not
                            // inherit a failure from an earlier one.
                            _sortedStoreChanges.Clear();
                            _storeChanges.Clear();
                            _addedOrChangedSet.Clear();
                            _parentStoreChanges.Clear();

                            _errorRunningChangeTracking = null;
                        }

                        // First we need to delete any temporary objects in the cloud.
                        if (!tempDeleted)
                        {
                            DeleteTemporary();
                            tempDeleted = true;
                        }

                        // Cleanup any in-progress global states before continuing.
                        CleanUpGlobalState();

                        // First get a map of what's in the local store.
                        var localStores = Main.Store
                            .GetObjects(true)
                            .Where(cs =>
                                !Main.Store.GetPersistencyInfo(cs).IsPersistentSeekingParent &&
                                !IsIgnoredLocalStorable(cs))
                            .OfType<ICloudStorable>()
                            .Select(cs => new
                            {
                                cs,
                                parent = Main.Store.GetParent(cs) as ICloudStorableParent
                            })
                            .Select(a => new StorableWithMetadata
                            {
                                Storable = a.cs,
                                TypeName = a.cs.GetType().GetPartialAssemblyQualifiedName(),
                                CloudPersistentKey = a.cs.GetCloudPersistentKey(),
                                CloudParentPersistentKey = a.parent?.GetCloudPersistentKey(),
                                StoreObjectId = Main.Store.GetObjectId(a.cs),
                                SynchronizationInfo = _cloudStoreSync.Get(a.cs, a.parent)
                            })
                            .ToArray();

                        // Create a map of grouped local stores grouped by type and parent.
                        var localStorablesByCloudUnique = localStores
                            .GroupBy(sm => sm.TypeName + "~" + sm.CloudParentPersistentKey)
                            .ToDictionary(g => g.Key);
                        // Group keys are TypeName + "~" + parent key; a root object has a null
                        // parent key, which concatenates as empty, so a root of type T gets the
                        // key "T~".
                        _trace.Verbose("Found {count} local storables (Groups={groupCount})",
                            localStores.Count(),
                            localStorablesByCloudUnique.Count());
                        foreach (var g in localStorablesByCloudUnique)
                        {
                            _trace.Verbose(
                                "  Key: {Key} (Count={Count})",
                                g.Key,
                                g.Value.Count());
                        }

                        // Now enumerate the cloud root objects.
                        Info.Store.GetAllReturnInfo rootCloudStores = storeApi.GetAll(
                            new Info.Store.GetAllInfo()
                            {
                                TypeAny = true,
                                KeyAny = true,
                                ParentKey = null // Only root objects.
                            });
                        // Cloud roots are grouped with the same type~parent key format as the
                        // local storables, so the two dictionaries can be joined by key; GetAll
                        // was asked only for objects without a parent.
                        var rootCloudStoresByCloudUnique = rootCloudStores
                            .CloudStorables
                            .GroupBy(cs => cs.Type + "~" + cs.ParentKey)
                            .ToDictionary(g => g.Key);
                        _trace.Verbose("Found {count} cloud root storables (Groups={groupCount})",
                            rootCloudStores.CloudStorables.Count(),
                            rootCloudStoresByCloudUnique.Count());
                        foreach (var kv in rootCloudStoresByCloudUnique)
                        {
                            _trace.Verbose(
                                "  Key: {key} (Count={count})",
                                kv.Key,
                                kv.Value.Count());
                        }

                        // Create a grouping from the local and cloud together for root objects.
                        var groups = rootCloudStoresByCloudUnique
                            .Select(g => g.Key)
                            .Union(localStorablesByCloudUnique.Select(g => g.Key))
                            .Distinct()
                            .Select(k => new CloudLocalStorableGroup
                            {
                                Key = k,
                                Cloud = rootCloudStoresByCloudUnique.ContainsKey(k) ? rootCloudStoresByCloudUnique[k] : null,
                                Local = localStorablesByCloudUnique.ContainsKey(k) ? localStorablesByCloudUnique[k] : null
                            })
                            .ToArray();
                        // Each group holds one key plus its cloud and local lists; a side with no
                        // entry for that key is still null at this point.
                        _trace.Verbose("Found {count} cloud / local storable groups", groups.Count());

                        // Now for each group with a parent, we need to fetch their children. This is unfortunately done in batches
                        // so batching it here reduces the number of API calls.
                        var parentGroups = new List<Tuple<CloudLocalStorableGroup, Info.Store.GetAllInfo>>();
                        foreach (var g in groups)
                        {
                            {
                                // Only groups that carry a parent key and still lack a cloud list
                                // get a child query, since the root-only query above could not
                                // have filled them.
                                if (g.CloudParentPersistentKey != null && g.Cloud == null)
                                {
                                    parentGroups.Add(new Tuple<CloudLocalStorableGroup, Info.Store.GetAllInfo>(g, new Info.Store.GetAllInfo
                                    {
                                        ParentKey = g.CloudParentPersistentKey,
                                        Type = g.TypeName,
                                        KeyAny = true
                                    }));
                                }
                            }
                        }
                        // Requests go out 50 at a time; for example, 120 pending groups take three
                        // GetAllBatch calls of 50, 50 and 20.
                        while (parentGroups.Any())
                        {
                            Info.Store.GetAllReturnInfo[] allResult = storeApi.GetAllBatch(
                                new BatchInfo<Info.Store.GetAllInfo>()
                                {
                                    Batch = parentGroups
                                        .Take(50)
                                        .Select(t => t.Item2)
                                        .ToArray()
                                }).BatchResults.ToArray();
                            // Results are matched to groups by position, relying on BatchResults
                            // coming back in request order; i walks the same first 50 entries that
                            // were sent.
                            int i = 0;
                            foreach (var t in parentGroups.Take(50))
                            {
                                Info.Store.GetAllReturnInfo r = allResult[i];
                                CloudLocalStorableGroup g = t.Item1;

                                _trace.Verbose("Found {count} cloud child storables {key} -> {typeName}", r.CloudStorables?.Count() ?? 0, g.CloudParentPersistentKey, g.TypeName);

                                // CloudStorables may be null here; a null list is replaced with an
                                // empty array before synchronizing.
                                g.Cloud = r.CloudStorables;
                                i += 1;
                            }
                            // Math.Min stops the last, partial batch from removing past the end of
                            // the list, and the emptied list ends the loop.
                            parentGroups.RemoveRange(0, Math.Min(parentGroups.Count, 50));
                        }

                        t0 = Stopwatch.StartNew();

                        // Now that we have the list of grouped cloud and local stores, we can start the synchronization.
                        foreach (var g in groups)
                        {
                            // Groups with nothing on either side are skipped; the rest get empty
                            // arrays in place of null so Synchronize and SynchronizeSingle can
                            // call Any, Count and First without null checks.
                            if ((g.Cloud == null || !g.Cloud.Any()) &&
                                (g.Local == null || !g.Local.Any()))
                            {
                                continue;
                            }

                            if (g.Cloud == null)
                            {
                                g.Cloud = Array.Empty<CloudStorableTypedInfo>();
                            }
                            if (g.Local == null)
                            {
                                g.Local = Array.Empty<StorableWithMetadata>();
                            }

                            // deferOneWayToCloud is true here, so one-way-to-cloud types that have
                            // local items are only exchanged locally; the periodic callback lets
                            // long multiple-instance runs abort partway through a group.
                            this.Synchronize(storeApi, g, true, periodicAction: () =>
                            {
                                // Outside a synchronous or first sync, once the attempt passes the
                                // configured maximum lock time while fewer than
                                // MaximumInitialTimeoutRetries pauses have happened, the throw
                                // releases the lock and the attempt is retried. After that many
                                // pauses the check stops firing and the pass runs to completion.
                                if (!isSynchronous && !isFirstSynchronization)
                                {
                                    if (
                                        t0.Elapsed > ClientLibrary.Settings.StoreSynchronizationService_InitialSynchronizationMaxLockTime &&
                                        timeoutRetries < MaximumInitialTimeoutRetries)
                                    {
                                        throw new RetrySynchronizationException($"Initial synchronization took {t0.Elapsed}. Pausing...", isTimeout: true);
                                    }
                                }
                            });

                            // Check for timeouts, but only for initial sync.
                            if (!isSynchronous && !isFirstSynchronization)
                            {
                                // The same check runs between groups, which also catches slow
                                // single-instance groups, because SynchronizeSingle never calls
                                // the periodic action.
                                if (
                                    t0.Elapsed > ClientLibrary.Settings.StoreSynchronizationService_InitialSynchronizationMaxLockTime &&
                                    timeoutRetries < MaximumInitialTimeoutRetries)
                                {
                                    throw new RetrySynchronizationException($"Initial synchronization took {t0.Elapsed}. Pausing...", isTimeout: true);
                                }
                            }
                        }

                        // Synchronize the children of the existing cloud objects as well.
                        this.SynchronizeAllChildren(true, true, periodicAction: () =>
                        {
                            // Children are synchronized under the same timeout rule and the same
                            // t0, so time already spent on root groups counts here as well.
                            if (!isSynchronous && !isFirstSynchronization)
                            {
                                if (
                                    t0.Elapsed > ClientLibrary.Settings.StoreSynchronizationService_InitialSynchronizationMaxLockTime &&
                                    timeoutRetries < MaximumInitialTimeoutRetries)
                                {
                                    throw new RetrySynchronizationException($"Initial synchronization took {t0.Elapsed}. Pausing...", isTimeout: true);
                                }
                            }
                        });
                    }

                    // Reached only when no exception escaped the attempt.
                    _trace.Information("Initial synchronization complete.");
                },
                delegate (RetryBlock.RetryControl<RetrySynchronizationException> control)
                {
                    // If this is a timeout, then we should retry until we hit the extreme limit.
                    // If not, then the actual number of retries is relative to the actual number
                    // allowed by the retry control loop.
                    if (!control.Exception.IsTimeout)
                    {
                        // Only non-timeout failures count toward the limit of 10; timeouts are
                        // bounded instead by MaximumInitialTimeoutRetries through the checks
                        // above.
                        retries++;
                    }
                    else
                    {
                        _trace.Warning("Synchronization took too long. Pausing.");
                        timeoutRetries++;
                    }

                    // Sleep a bit to give in to forward progress.
                    if (retries < 10)
                    {
                        // Either kind of failure waits one second before the next attempt while
                        // retries is below 10; after 10 ordinary failures this handler no longer
                        // sets ShouldRetry.
                        if (control.Exception.IsTimeout)
                        {
                            // Timeouts are already aggresive while running, let them pause a while.
                            Thread.Sleep(1000);
                        }
                        else
                        {
                            Thread.Sleep(1000);
                        }
                        control.ShouldRetry = true;
                    }
                }
            );
        }

        private void DeleteTemporary()
        {
            // Are there any temporary types?
            if (Settings.EnumerateTemporaryTypes().Any() == false)
            {
                return;
            }

            // Delete them, all, now.
            Api.Store cloudStore = new Api.Store(JsonSerializerSettings);

            // One DeleteAllInfo per temporary type, matching any parent and any key, so every
            // cloud object of those types is removed in a single batch call.
            var deleteResult = cloudStore.DeleteAllBatch(new Info.Store.BatchInfo<Info.Store.DeleteAllInfo>
            {
                Batch = Settings.EnumerateTemporaryTypes().Select(temporaryType => new Info.Store.DeleteAllInfo
                {
                    Type = temporaryType.GetPartialAssemblyQualifiedName(),
                    ParentKeyAny = true,
                    KeyAny = true
                })
            }).BatchResults;

            // The logged total is the sum of the DeletedCount values reported for each type in the
            // batch.
            long totalCount = deleteResult.Sum(r => r.DeletedCount);
            _trace.Information("Deleted {count} temporary objects.", totalCount);
        }

        /// <summary>
        /// Synchronize all instances of the given type.
        /// </summary>
        private void Synchronize(
            Api.Store cloudStore,
            CloudLocalStorableGroup storableGroup,
            bool deferOneWayToCloud = false,
            Action periodicAction = null)
        {
            // Change tracking stays off for the whole method, except inside the forced scope
            // below.
            using var _ = this.UsingNoChangeTracking();

            // Get the type, if we can't then we should skip this.
            var storableType = storableGroup.CreateType();
            // When CreateType yields nothing for the group's type name, the group is left alone:
            // nothing is created, uploaded or deleted.
            if (storableType == null)
            {
                // Type is gone, skip it.
                return;
            }

            // Get the synchronization type of the store.
            var rule = Settings.GetRule(storableType);

            // If cloud type has any local items, save it as this is a good opportunity to
            // upload the correct local data. This is done first to ensure any local changes
            // supersede cloud definitions.
            if (deferOneWayToCloud &&
                storableGroup.Local.Any() &&
                rule.SynchronizationDirection == SynchronizationDirections.OneWayToCloud)
            {
                // Inside a forced change-tracking scope each local storable is exchanged with
                // itself, and the method returns without comparing against the cloud copies;
                // groups with no local items fall through to the switch.
                using var _2 = this.UsingForceChangeTracking();
                foreach (var s in storableGroup.Local)
                {
                    Main.Store.Exchange(s.Storable, s.Storable);
                }
                return;
            }

            // The rule picks the strategy: Single and Multiple are explicit, Auto uses Multiple
            // for root groups and Single for child groups, None only logs, and any other value
            // throws.
            switch (rule.SynchronizationType)
            {
                // Synchronize a single instance of the type.
                case SynchronizationTypes.Single:
                    _trace.Verbose(
                        "Synchronizing SINGLE {cloudParentPersistentKey} -> {typeName}...",
                        storableGroup.CloudParentPersistentKey ?? "[root]",
                        storableGroup.TypeName);
                    _trace.Verbose("  Key: {key}", storableGroup.Key);
                    this.SynchronizeSingle(cloudStore, rule, storableGroup);
                    break;

                // Synchronize all instances of the type.
                case SynchronizationTypes.Multiple:
                    _trace.Verbose(
                        "Synchronizing MULTIPLE {cloudParentPersistentKey} -> {typeName}...",
                        storableGroup.CloudParentPersistentKey ?? "[root]",
                        storableGroup.TypeName);
                    _trace.Verbose("  Key: {key}", storableGroup.Key);
                    this.SynchronizeMultiple(cloudStore, rule, storableGroup, periodicAction);
                    break;

                case SynchronizationTypes.Auto:

                    if (storableGroup.CloudParentPersistentKey == null)
                    {
                        // Root object, we assume there can be many of those.
                        _trace.Verbose(
                            "Synchronizing MULTIPLE {cloudParentPersistentKey} -> {typeName}...",
                            storableGroup.CloudParentPersistentKey ?? "[root]",
                            storableGroup.TypeName);
                        _trace.Verbose("  Key: {key}", storableGroup.Key);
                        this.SynchronizeMultiple(cloudStore, rule, storableGroup, periodicAction);
                    }
                    else
                    {
                        // Not root object, assume there's a single instance of this type.
                        _trace.Verbose(
                            "Synchronizing SINGLE {cloudParentPersistentKey} -> {typeName}...",
                            storableGroup.CloudParentPersistentKey ?? "[root]",
                            storableGroup.TypeName);
                        _trace.Verbose("  Key: {key}", storableGroup.Key);
                        this.SynchronizeSingle(cloudStore, rule, storableGroup);
                    }
                    break;

                case SynchronizationTypes.None:
                    _trace.Verbose(
                        "NOT synchronizing {cloudParentPersistentKey} -> {typeName}...",
                        storableGroup.CloudParentPersistentKey ?? "[root]",
                        storableGroup.TypeName);
                    break;

                default:
                    // An unknown value throws a plain Exception rather than
                    // RetrySynchronizationException.
                    throw new Exception($"Cannot synchronize storables, unknown synchronization type {rule.SynchronizationType}");
            }
        }

        /// <summary>
        /// Synchronize a single instance of the given type.
        /// </summary>
        private void SynchronizeSingle(Api.Store cloudStore, SynchronizationRule rule, CloudLocalStorableGroup g)
        {
            // Make sure we don't have too many instances of the given type.
            if (g.Local.Count() > 1)
            {
                // With more than one local instance, nothing is synchronized for this group in
                // either direction; the group is only logged.
                _trace.Warning(
                    "Unable to synchronize {typeName}, expecting to find 1, found {count} locally",
                    g.TypeName,
                    g.Local.Count());
                return;
            }

            // If there are multiple items in the cloud, keep the newest one and delete the others.
            if (g.Cloud.Count() > 1)
            {
                _trace.Warning(
                    "Synchronizing single {typeName}, expecting to find 1, found {count} in the cloud. Will delete oldest ones.",
                    g.TypeName,
                    g.Cloud.Count());

                // Cloud copies are ordered newest first by CreatedAtUtc, and every copy but the
                // first is deleted; with copies created at t1 < t2 < t3, the one from t3 is kept.
                foreach (var c in g.Cloud.OrderByDescending(c2 => c2.CreatedAtUtc).Skip(1))
                {
                    // The delete uses a copy of the rule switched to Multiple; any result other
                    // than Deleted throws a non-timeout retry exception, which counts toward the
                    // limit of 10 failures.
                    var result = DeleteFromCloud(new SynchronizationRule(rule) { SynchronizationType = SynchronizationTypes.Multiple }, c).Result;
                    if (result != Info.Store.DeleteReturnInfo.DeleteResults.Deleted)
                    {
                        string message = $"Expected to delete type {c.Type}, Key={c.Key} in the cloud store, but it was not deleted";
                        _trace.Warning(message);
                        throw new RetrySynchronizationException(message, false);
                    }
                }
                // After pruning, this call returns without synchronizing the surviving copy
                // against the local one.
                return;
            }

            if (g.Cloud.Any() && g.Local.Any())
            {
                // Already exists on local and cloud.
                _trace.Verbose("Exists on local and cloud");
                // Each side holds exactly one copy here, since larger counts returned above, so
                // First picks the only element.
                var cloud = g.Cloud.First();
                var local = g.Local.First();

                // Run integrated synchronization.
                this.SynchronizeCloudVsLocal(cloudStore, rule, local, cloud);
            }
            else if (g.Cloud.Any())
            {
                // Exists in the cloud.
                if (rule.SynchronizationDirection == SynchronizationDirections.TwoWay)
                {
                    // Cloud-only objects are pulled down only under a two-way rule; for any other
                    // direction the cloud copy is left untouched.
                    _trace.Verbose("Exists on cloud only");
                    _trace.Verbose("Synchronizing cloud -> local");
                    var cloud = g.Cloud.First();
                    SynchronizeSingleCloudToLocal(cloudStore, cloud, null);
                }
            }
            else if (g.Local.Any())
            {
                // Exists locally.
                _trace.Verbose("Exists on local only");
                _trace.Verbose("Synchronizing local -> cloud");
                // A local-only object is pushed to the cloud whatever the rule's direction.
                var local = g.Local.First();
                this.SynchronizeSingleLocalToCloud(cloudStore, null, local);
            }
        }
    }
}
