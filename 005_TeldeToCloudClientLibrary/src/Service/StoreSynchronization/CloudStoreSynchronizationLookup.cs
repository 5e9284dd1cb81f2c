/*
 * Keeps an in-memory map from a composite "type~parent~key" string to
 * CloudStoreSynchronizationInfo records, and mirrors that map into the object store. Each map
 * entry is the head of a chain of NodeInfo versions: the head matches what is persisted, and Set,
 * Clear, ClearAll and Cleanup only append newer versions and mark the key in _toSync. SyncToStore
 * later compares each marked head with its newest version, then adds, removes or exchanges the
 * store object and moves the head forward. A one-shot timer stamps records whose storables still
 * exist and clears those left unstamped for longer than the expiry span. Static SetSync calls made
 * before an instance exists are queued and replayed by the constructor.
 */
using BelviRo.Actions;
using BelviRo.Extensions;
using BelviRo.OmniStore;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;

internal class CloudStoreSynchronizationLookup : BelviRo.Disposable.IDisposableSafe
{
    /// <summary>
    /// Cleanup runs about twice within one expiry span, so a record whose storable still exists is
    /// re-stamped well before its age can pass CloudStoreSynchronizationExpireAfter.
    /// </summary>
    private static readonly TimeSpan CleanupInterval = TimeSpan.FromMinutes(10);
    private static readonly TimeSpan CloudStoreSynchronizationExpireAfter = TimeSpan.FromMinutes(20);

    private static ILogger _trace = Log.ForContext<CloudStoreSynchronizationLookup>();

    /// <summary>
    /// _initializationLock guards _instance and _toSetAfterInitialize together, so a SetSync call
    /// either reaches a live instance or is queued before the constructor drains the queue, never
    /// in between.
    /// </summary>
    private static object _initializationLock = new object();
    private static CloudStoreSynchronizationLookup _instance;
    private static Queue<Tuple<CloudStoreSynchronizationInfo, string>> _toSetAfterInitialize = new();

    private System.Timers.Timer _cleanupTimer;
    private BelviRo.Actions.RepeatableAction _syncToStoreAction;

    private BelviRo.Disposable.DisposableSafe _disposableSafe;

    private object _lock = new object();
    /// <summary>
    /// Maps each composite key to the oldest NodeInfo of its chain, the version the store is
    /// assumed to hold; newer, unpersisted versions hang off NodeInfo.Newer.
    /// </summary>
    private Dictionary<string, NodeInfo> _lookup = new();
    /// <summary>
    /// Keys whose chain gained a version since the last SyncToStore; it is read and emptied only
    /// under _lock.
    /// </summary>
    private HashSet<string> _toSync = new();

    public CloudStoreSynchronizationLookup(Store store)
    {
        lock (_initializationLock)
        {
            // _instance is published at the start, but the whole constructor runs inside
            // _initializationLock, so concurrent SetSync callers wait until loading and the
            // pending replay below are done.
            _instance = this;
            _disposableSafe = new(this);
            _syncToStoreAction = new(SyncToStore, 1000);
            var loadTime = DateTime.UtcNow;
            using (store.UsingLockContext())
            {
                var allSyncInfos = store.GetObjects<CloudStoreSynchronizationInfo>();
                // Records with a blank Key or Type are removed from the store, because Set rejects
                // such records and they could not be handled later.
                var invalidSyncInfos = allSyncInfos.Where(s => string.IsNullOrWhiteSpace(s.Key) || string.IsNullOrWhiteSpace(s.Type)).ToArray();
                store.RemoveAll(invalidSyncInfos);
                foreach (var sync in allSyncInfos.Except(invalidSyncInfos).ToList())
                {
                    var key = GetKeyFor(sync);
                    // When two stored records produce the same composite key, only the first is
                    // loaded; the duplicate is logged and left in the store.
                    if (_lookup.ContainsKey(key))
                    {
                        _trace.Warning("Cannot load CloudStoreSynchronizationInfo, duplicate key. (Key={key})", key);
                        continue;
                    }

                    // Stamping with the load time gives loaded records a full expiry span before
                    // Cleanup can drop them, even if their storables are only checked on a later
                    // run.
                    sync.TouchedAtUtc = loadTime;
                    // Loaded records become the chain head directly, with no null placeholder,
                    // because they are already persisted.
                    _lookup.Add(key, new NodeInfo(key, sync));
                    _trace.Verbose("Load. (Key={key}, ObjectId={objectId})", key, Main.Store.GetObjectId(sync));
                }

            }
            _cleanupTimer = new();
            // AutoReset is false and the Elapsed handler restarts the timer in its finally block,
            // so cleanup runs never overlap.
            _cleanupTimer.AutoReset = false;
            _cleanupTimer.Elapsed += _cleanupTimer_Elapsed;
            _cleanupTimer.Interval = CleanupInterval.TotalMilliseconds;
            _cleanupTimer.Start();

            // Replays SetSync calls that arrived before any instance existed, in arrival order.
            while (_toSetAfterInitialize.Count > 0)
            {
                var pending = _toSetAfterInitialize.Dequeue();
                Set(pending.Item1, pending.Item2);
            }
        }
    }

    #region Key Management
    private static string GetKeyFor(CloudStoreSynchronizationInfo sync)
    {
        // Example: Type "T", ParentKey null and Key "k" give "T~~k", because a null interpolates
        // as empty; the storable-based overloads must produce the same layout so that lookups
        // match loaded records.
        return $"{sync.Type}~{sync.ParentKey}~{sync.Key}";
    }

    private static string GetKeyFor(ICloudStorable storable, ICloudStorableParent parent)
    {
        return $"{storable.GetType().GetPartialAssemblyQualifiedName()}~{parent?.GetCloudPersistentKey()}~{storable.GetCloudPersistentKey()}";
    }

    private static string GetKeyFor(ICloudStorable storable, string parentCloudPersistentKey)
    {
        return $"{storable.GetType().GetPartialAssemblyQualifiedName()}~{parentCloudPersistentKey}~{storable.GetCloudPersistentKey()}";
    }

    private static string GetKeyFor(Type storableType, string cloudPersistentKey, string parentCloudPersistentKey)
    {
        return $"{storableType.GetPartialAssemblyQualifiedName()}~{parentCloudPersistentKey}~{cloudPersistentKey}";
    }

    private static string GetKeyFor(string storableTypePartialAssemblyQualifiedName, string cloudPersistentKey, string parentCloudPersistentKey)
    {
        return $"{storableTypePartialAssemblyQualifiedName}~{parentCloudPersistentKey}~{cloudPersistentKey}";
    }

    private string LookupKeyFor(ICloudStorable storable)
    {
        // Uses the storable's actual parent in the store, and is used by Cleanup to find which
        // keys still have live storables.
        return GetKeyFor(storable, Main.Store.GetParent(storable) as ICloudStorableParent);
    }

    public CloudStoreSynchronizationInfo[] GetAll()
    {
        lock (_lock)
        {
            // Reports the newest version of each entry, including ones not yet persisted; entries
            // whose newest version is cleared are left out.
            return _lookup.Select(kv => kv.Value.GetNewest()).Where(node => node.CloudStoreSynchronization != null).Select(node => node.CloudStoreSynchronization).ToArray();
        }
    }

    public CloudStoreSynchronizationInfo Get(ICloudStorable storable, ICloudStorableParent parent)
        => Get(GetKeyFor(storable, parent));

    public CloudStoreSynchronizationInfo Get(ICloudStorable storable, string parentCloudPersistentKey)
        => Get(GetKeyFor(storable, parentCloudPersistentKey));

    public CloudStoreSynchronizationInfo Get(Type storableType, string cloudPersistentKey, string parentCloudPersistentKey)
        => Get(GetKeyFor(storableType, cloudPersistentKey, parentCloudPersistentKey));

    public CloudStoreSynchronizationInfo Get(string storableTypePartialAssemblyQualifiedName, string cloudPersistentKey, string parentCloudPersistentKey)
        => Get(GetKeyFor(storableTypePartialAssemblyQualifiedName, cloudPersistentKey, parentCloudPersistentKey));

    private CloudStoreSynchronizationInfo Get(string key)
    {
        lock (_lock)
        {
            if (_lookup.TryGetValue(key, out var node))
            {
                // Returns the newest version rather than the persisted head, so a Set or Clear is
                // visible at once; a cleared key yields null, the same as an unknown key.
                return node.GetNewest().CloudStoreSynchronization;
            }
            else
            {
                return null;
            }
        }
    }

    public void Set(CloudStoreSynchronizationInfo sync, ICloudStorable storable, ICloudStorableParent parent)
        => Set(sync, GetKeyFor(storable, parent));

    public void Set(CloudStoreSynchronizationInfo sync, ICloudStorable storable, string parentCloudPersistentKey)
        => Set(sync, GetKeyFor(storable, parentCloudPersistentKey));

    public void Set(CloudStoreSynchronizationInfo sync, Type storableType, string cloudPersistentKey, string parentCloudPersistentKey)
        => Set(sync, GetKeyFor(storableType, cloudPersistentKey, parentCloudPersistentKey));

    public void Set(CloudStoreSynchronizationInfo sync, string storableTypePartialAssemblyQualifiedName, string cloudPersistentKey, string parentCloudPersistentKey)
        => Set(sync, GetKeyFor(storableTypePartialAssemblyQualifiedName, cloudPersistentKey, parentCloudPersistentKey));

    private void Set(CloudStoreSynchronizationInfo sync, string key)
    {
        // Only the record's own Key and Type are checked; the lookup key passed in is built
        // separately by the caller and is not compared with them.
        if (string.IsNullOrEmpty(sync.Key) || string.IsNullOrWhiteSpace(sync.Type))
        {
            throw new ArgumentException("CloudStoreSynchronizationInfo must have a key and type.", "sync");
        }

        _trace.Verbose("Set. (Key={key})", key);

        lock (_lock)
        {
            _toSync.Add(key);

            if (_lookup.TryGetValue(key, out var node))
            {
                node.AddNewer(new NodeInfo(key, sync));
            }
            else
            {
                // A new key gets a null head so that SyncToStore sees a null-to-record change and
                // adds the record to the store.
                var newNode = new NodeInfo(key, null);
                newNode.AddNewer(new NodeInfo(key, sync));
                _lookup.Add(key, newNode);
            }
        }
        // Persistence is deferred to SyncToStore through _syncToStoreAction; Set itself never
        // touches the store.
        _syncToStoreAction.CallThrottled();
    }

    public void Clear(ICloudStorable storable, ICloudStorableParent parent)
        => Clear(GetKeyFor(storable, parent));

    public void Clear(ICloudStorable storable, string parentCloudPersistentKey)
        => Clear(GetKeyFor(storable, parentCloudPersistentKey));

    public void Clear(Type storableType, string cloudPersistentKey, string parentCloudPersistentKey)
        => Clear(GetKeyFor(storableType, cloudPersistentKey, parentCloudPersistentKey));

    public void Clear(string storableTypePartialAssemblyQualifiedName, string cloudPersistentKey, string parentCloudPersistentKey)
        => Clear(GetKeyFor(storableTypePartialAssemblyQualifiedName, cloudPersistentKey, parentCloudPersistentKey));

    private void Clear(string key)
    {
        _trace.Verbose("Clear. (Key={key})", key);
        lock (_lock)
        {
            if (_lookup.TryGetValue(key, out var node))
            {
                // Clearing an unknown key does nothing; for a known key, a null version is
                // appended, which SyncToStore turns into a removal.
                node.AddNewer(new NodeInfo(key, null));
                _toSync.Add(key);
            }
        }
        _syncToStoreAction.CallThrottled();
    }

    public void ClearAll()
    {
        _trace.Verbose("Clear all.");
        lock (_lock)
        {
            foreach (var kv in _lookup)
            {
                var node = kv.Value.GetNewest();
                // Entries already cleared in their newest version are skipped, so repeated
                // ClearAll calls do not grow chains.
                if (node.CloudStoreSynchronization != null)
                {
                    node.AddNewer(new NodeInfo(kv.Key, null));
                    _toSync.Add(kv.Key);
                }
            }
        }
        _syncToStoreAction.CallThrottled();
    }
    #endregion

    #region Static shortcut methods
    public static void SetExpiredSync(ICloudStorable cloudStorable, ICloudStorableParent parent)
    {
        // ExpiresAtUtc is set to the current time, so the record counts as expired as soon as it
        // is stored; Key, ParentKey and Type are filled from the same values the lookup key is
        // built from.
        SetSync(new CloudStoreSynchronizationInfo()
        {
            ExpiresAtUtc = DateTime.UtcNow,
            Key = cloudStorable.GetCloudPersistentKey(),
            ParentKey = parent?.GetCloudPersistentKey(),
            Type = cloudStorable.GetType().GetPartialAssemblyQualifiedName()
        },
        GetKeyFor(cloudStorable, parent));
    }

    public static void SetSync(CloudStoreSynchronizationInfo sync, ICloudStorable cloudStorable, ICloudStorableParent parent)
    {
        SetSync(sync, GetKeyFor(cloudStorable, parent));
    }

    private static void SetSync(CloudStoreSynchronizationInfo sync, string key)
    {
        lock (_initializationLock)
        {
            if (_instance != null)
            {
                _instance.Set(sync, key);
            }
            else
            {
                _toSetAfterInitialize.Enqueue(new Tuple<CloudStoreSynchronizationInfo, string>(sync, key));
            }
        }
    }
    #endregion

    #region Cleanup
    private void _cleanupTimer_Elapsed(object sender, ElapsedEventArgs e)
    {
        try
        {
            Cleanup();
        }
        catch (Exception ex)
        {
            _trace.Warning(ex, "Error cleaning up.");
        }
        finally
        {
            // The timer is restarted even after a failed cleanup, but not once the instance is
            // disposed.
            if (!_disposableSafe.IsDisposed)
            {
                _cleanupTimer.Start();
            }
        }
    }

    private void Cleanup()
    {
        string[] keysOfStorables;
        using (Main.Store.UsingLockContext())
        {
            // Builds keys for all ICloudStorable objects in the store while holding its lock
            // context; the call to GetObjects passes true.
            keysOfStorables = Main.Store.GetObjects(true).OfType<ICloudStorable>().Select(LookupKeyFor).ToArray();
        }

        // Get all nodes for the storables
        var nodes = new Queue<NodeInfo>();
        lock (_lock)
        {
            foreach (var key in keysOfStorables)
            {
                if (_lookup.TryGetValue(key, out var nodeInfo))
                {
                    // Stamps the newest version, which may not yet be persisted.
                    nodes.Enqueue(nodeInfo.GetNewest());
                }
            }
        }

        // Touch the objects, so we know they're still in use
        var touchTime = DateTime.UtcNow;
        while (nodes.Count > 0)
        {
            var node = nodes.Dequeue();
            if (node.CloudStoreSynchronization != null)
            {
                // Stamping happens outside _lock; it writes to record objects that are also
                // referenced by the chain.
                node.CloudStoreSynchronization.TouchedAtUtc = touchTime;
            }
        }

        nodes = new Queue<NodeInfo>();
        bool setAnyToSync = false;
        lock (_lock)
        {
            foreach (var kv in _lookup.ToArray())
            {
                var node = kv.Value.GetNewest();
                if (node.CloudStoreSynchronization == null)
                    continue;

                // Records stamped later than touchTime are reset to touchTime after the scan.
                // Others are cleared once their stamp is more than 20 minutes old: a stamp 25
                // minutes before touchTime gives 25 > 20, so a null version is appended; at 15
                // minutes the record is kept.
                if (node.CloudStoreSynchronization.TouchedAtUtc > touchTime) // Just touched, queue for next Cleanup
                {
                    nodes.Enqueue(node);
                }
                else if ((touchTime - node.CloudStoreSynchronization.TouchedAtUtc) > CloudStoreSynchronizationExpireAfter)
                {
                    node.AddNewer(new NodeInfo(kv.Key, null));
                    _toSync.Add(kv.Key);
                    setAnyToSync = true;
                }
            }
        }

        while (nodes.Count > 0)
        {
            var node = nodes.Dequeue();
            if (node.CloudStoreSynchronization != null)
            {
                node.CloudStoreSynchronization.TouchedAtUtc = touchTime;
            }
        }

        if (setAnyToSync)
        {
            _syncToStoreAction.CallThrottled();
        }
    }

    private void SyncToStore()
    {
        var syncedList = new Queue<ToSync>();

        // Initialize our list of objects to sync
        lock (_lock)
        {
            // The snapshot pairs each marked head with its current newest version; versions
            // appended after this point stay chained beyond NewNode and their keys are marked
            // again for the next run.
            foreach (var key in _toSync)
            {
                var oldNode = _lookup[key];
                // A marked key whose head has no newer version has nothing to persist and is
                // dropped from _toSync.
                if (oldNode.Newer != null)
                {
                    syncedList.Enqueue(new ToSync(oldNode, oldNode.GetNewest()));
                }
            }
            _toSync.Clear();
        }

        try
        {
            using (Main.Store.UsingLockContext())
            {
                foreach (var sync in syncedList)
                {
                    // Head holds a record and newest is null: the persisted record is removed from
                    // the store.
                    if (sync.OldNode.CloudStoreSynchronization != null && sync.NewNode.CloudStoreSynchronization == null)
                    {
                        _trace.Verbose("Remove. (Key={key}, ObjectId={objectId})", sync.OldNode.Key, Main.Store.IsInStore(sync.OldNode.CloudStoreSynchronization) ? Main.Store.GetObjectId(sync.OldNode.CloudStoreSynchronization).ToString() : "?");
                        Main.Store.Remove(sync.OldNode.CloudStoreSynchronization, true);
                    }
                    else if (sync.OldNode.CloudStoreSynchronization == null && sync.NewNode.CloudStoreSynchronization != null)
                    {
                        Main.Store.AddPersistent(sync.NewNode.CloudStoreSynchronization);
                        _trace.Verbose("Add. (Key={key}, ObjectId={objectId})", sync.NewNode.Key, Main.Store.IsInStore(sync.NewNode.CloudStoreSynchronization) ? Main.Store.GetObjectId(sync.NewNode.CloudStoreSynchronization).ToString() : "?");
                    }
                    else if (sync.OldNode.CloudStoreSynchronization != null && sync.NewNode.CloudStoreSynchronization != null && !ReferenceEquals(sync.OldNode.CloudStoreSynchronization, sync.NewNode.CloudStoreSynchronization))
                    {
                        _trace.Verbose("Exchanging... (Key={key}, OldObjectId={oldObjectId})", sync.OldNode.Key, Main.Store.IsInStore(sync.OldNode.CloudStoreSynchronization) ? Main.Store.GetObjectId(sync.OldNode.CloudStoreSynchronization).ToString() : "?");
                        Main.Store.Exchange(sync.OldNode.CloudStoreSynchronization, sync.NewNode.CloudStoreSynchronization, false);
                        _trace.Verbose("Exchanged. (Key={key}, NewObjectId={newObjectId})", sync.OldNode.Key, Main.Store.IsInStore(sync.NewNode.CloudStoreSynchronization) ? Main.Store.GetObjectId(sync.NewNode.CloudStoreSynchronization).ToString() : "?");
                    }
                }
            }

            lock (_lock)
            {
                while (syncedList.Count > 0)
                {
                    var sync = syncedList.Dequeue();
                    // The entry is dropped only when its newest version is null and nothing newer
                    // arrived during persistence; otherwise NewNode becomes the head, which keeps
                    // later versions chained.
                    if (sync.NewNode.CloudStoreSynchronization == null && sync.NewNode.Newer == null)
                    {
                        _lookup.Remove(sync.OldNode.Key);
                    }
                    else
                    {
                        _lookup[sync.OldNode.Key] = sync.NewNode;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            _trace.Warning(ex, "Error persisting CloudStoreSynchronizationInfos.");
            lock (_lock)
            {
                // On failure the heads were not moved, so re-marking the keys makes the next run
                // compare the same heads with whatever is newest by then.
                foreach (var toSync in syncedList)
                {
                    _toSync.Add(toSync.OldNode.Key);
                }
            }
            _syncToStoreAction.CallThrottled();
        }
    }
    #endregion

    /// <summary>
    /// One version in a key's history; Newer links to the next version, and a null
    /// CloudStoreSynchronization marks the key as cleared.
    /// </summary>
    private class NodeInfo
    {
        public string Key { get; private set; }
        public CloudStoreSynchronizationInfo CloudStoreSynchronization { get; private set; }
        public NodeInfo Newer { get; set; }

        public NodeInfo(string key, CloudStoreSynchronizationInfo cloudStoreSynchronization)
        {
            Key = key;
            CloudStoreSynchronization = cloudStoreSynchronization;
        }

        /// <summary>
        /// Walks Newer links recursively to the last version, so a long unpersisted chain costs one
        /// call per version.
        /// </summary>
        public NodeInfo GetNewest()
        {
            if (Newer != null)
                return Newer.GetNewest();

            return this;
        }

        /// <summary>
        /// Always appends at the end of the chain, whatever node it is called on.
        /// </summary>
        public void AddNewer(NodeInfo newer)
        {
            GetNewest().Newer = newer;
        }
    }

    /// <summary>
    /// Pairs a head with the newest version taken at snapshot time, so the store changes and the
    /// later head update use the same two nodes.
    /// </summary>
    private struct ToSync
    {
        public NodeInfo OldNode;
        public NodeInfo NewNode;

        public ToSync(NodeInfo oldNode, NodeInfo newNode)
        {
            OldNode = oldNode;
            NewNode = newNode;
        }
    }

    #region Dispose
    public void Dispose()
    {
        _disposableSafe.Dispose();
    }

    public void DisposeManaged()
    {
        // The handler is detached before the timer stops, so an Elapsed call already in flight
        // after disposal cannot restart the timer.
        _cleanupTimer.Elapsed -= _cleanupTimer_Elapsed;
        _cleanupTimer.Stop();
        _cleanupTimer.Dispose();
        _syncToStoreAction.Dispose();
    }

    public void DisposeNative()
    {
    }
    #endregion
}
