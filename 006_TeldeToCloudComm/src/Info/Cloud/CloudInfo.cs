/*
 * Keeps named values in a private dictionary guarded by a reader-writer lock and exposes them in
 * three ways: as an IDictionary<string, object>, through dynamic member access, and as a
 * cloud-storable object with its own identifier. Each write that changes the entries calls
 * RaiseChanged after the lock is released. RaiseChanged gives ChangeId a fresh Guid when Changed
 * has subscribers, then notifies them. Constructors write a "CloudObjectId" entry and, when given
 * a CloudInfo parent, a "ParentCloudObjectId" entry. Derived classes then add null entries for the
 * properties they mirror.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Dynamic;
using System.Linq;
using System.Threading;
using Newtonsoft.Json;
using BelviRo.OmniStore;

namespace TeldeTo.Cloud.Comm.Info.Cloud
{
    /// <summary>
    /// Implement IDictionary so that existing callers of the various OmniStore
    /// info classes didn't have to be changed.
    /// This synchronizes with the cloud, if appropriate.
    /// </summary>
    public class CloudInfo : DynamicObject, TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.ICloudStorable, TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.ICloudStorableParent, IDictionary<string, object>, ICloneable
    {
        #region Synchronization

        /// <summary>
        /// Object read/write lock.
        /// This is overkill and may have problematic scaling,
        /// but it never really did before and would make for
        /// a messier code so leave it for now.
        /// </summary>
        [JsonIgnore]
        public ReaderWriterLockSlim Lock
        {
            // The lock is created on first access, so every member enters and leaves it through
            // this getter rather than through the field.
            get
            {
                if (lockValue == null)
                {
                    lockValue = new ReaderWriterLockSlim();
                }
                return lockValue;
            }
        }
        private ReaderWriterLockSlim lockValue;

        /// <summary>
        /// Change identifier. because we hold an update lock when the cloud resource is being updated,
        /// we need a separate variable that the cloud synchronizer can use to see if our object has
        /// been changed during the cloud update. We can't use OmniStore versions because while an update
        /// lock is being held versions don't change.
        /// </summary>
        public Guid ChangeId
        {
            get
            {
                return changeIdValue;
            }
            set
            {
                lock (Lock)
                {
                    changeIdValue = value;
                }
            }
        }
        /// <summary>
        /// Starts as a random Guid and is replaced only by RaiseChanged, and only while Changed has
        /// subscribers.
        /// </summary>
        private Guid changeIdValue = Guid.NewGuid();
        /// <summary>
        /// Fixed for the object's lifetime. Its string form is stored under "CloudObjectId" and is
        /// also returned by GetCloudPersistentKey.
        /// </summary>
        private readonly Guid _objectId = Guid.NewGuid();
        private Guid? _parentObjectId;

        #endregion

        /// <summary>
        /// Backing store for the indexer, the dynamic members and enumeration. Members of this
        /// class touch it only while Lock is held: reads take read mode and changes take write
        /// mode.
        /// </summary>
        [JsonIgnore]
        private readonly Dictionary<string, object> _members = [];

        /// <summary>
        /// Goes through the indexer for each name. A name that already holds null is left alone and
        /// raises nothing. A missing name is added with null and raises Changed once for that name.
        /// </summary>
        protected void InitializePropertiesToNull(params string[] properties)
        {
            foreach (string propertyName in properties)
            {
                this[propertyName] = null!;
            }
        }

        protected void InitializePropertiesToNullFromType<T>()
        {
            var type = typeof(T);
            // Takes only public instance properties declared directly on T. The DeclaringType
            // check drops inherited ones, so a derived data type contributes just its own property
            // names as keys.
            var properties = type.GetProperties(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public).Where(p => p.DeclaringType == type);
            this.InitializePropertiesToNull(properties.Select(p => p.Name).ToArray());
        }

        /// <summary>
        /// Field initializers have already set _objectId, so this entry matches CloudObjectId.
        /// Changed has no subscribers yet, so this write leaves ChangeId as initialized.
        /// </summary>
        public CloudInfo()
        {
            this["CloudObjectId"] = _objectId.ToString();
        }

        public CloudInfo(CloudInfo parent)
        {
            this["CloudObjectId"] = _objectId.ToString();

            // A null parent leaves both the field and the "ParentCloudObjectId" entry unset. This
            // includes a storable that is not a CloudInfo, which the derived constructors' 'as'
            // cast turns into null.
            if (parent != null)
            {
                _parentObjectId = parent.CloudObjectId;
                this["ParentCloudObjectId"] = parent.CloudObjectId.ToString();
            }
        }

        #region IDictionary<string, object>
        #region String keys
        public object this[string key]
        {
            get
            {
                // A null key fails here, before the lock is taken. A missing key throws
                // KeyNotFoundException only after the finally block has released the read lock.
                ArgumentNullException.ThrowIfNull(key, nameof(key));

                Lock.EnterReadLock();
                try
                {
                    if (_members.TryGetValue(key, out object? value))
                    {
                        return value;
                    }
                }
                finally
                {
                    Lock.ExitReadLock();
                }

                throw new KeyNotFoundException();
            }

            set
            {
                Lock.EnterWriteLock();
                try
                {
                    // Storing a value equal to the current one returns without storing or raising
                    // Changed, and the finally block still releases the lock. For example,
                    // assigning the string "a" twice raises Changed once, because strings compare
                    // by content.
                    if (_members.TryGetValue(key, out object? current) &&
                        Object.Equals(current, value))
                    {
                        // Preserve ChangeId and timestamps.
                        // NOTE: equals override may not be defined, so this may just be reference equality.
                        return;
                    }

                    // ICloneable values are stored as clones, so later edits to the caller's
                    // object don't show through. An array is stored as a shallow copy, and arrays
                    // compare by reference. Assigning the same array again therefore counts as a
                    // change.
                    if (value is ICloneable cloneable)
                    {
                        _members[key] = cloneable.Clone();
                    }
                    else
                    {
                        _members[key] = value!;
                    }

                }
                finally
                {
                    Lock.ExitWriteLock();
                }

                // Changed is raised after the write lock is released. The lock uses the default
                // non-recursive policy, so a handler that read this object while the lock was
                // still held would throw LockRecursionException.
                this.RaiseChanged();
            }
        }

        public ICollection<string> Keys
        {
            get
            {
                Lock.EnterReadLock();
                try
                {
                    return _members.Keys;
                }
                finally
                {
                    Lock.ExitReadLock();
                }
            }
        }

        public ICollection<object> Values
        {
            get
            {
                Lock.EnterReadLock();
                try
                {
                    return _members.Values;
                }
                finally
                {
                    Lock.ExitReadLock();
                }
            }
        }

        public int Count
        {
            get
            {
                Lock.EnterReadLock();
                try
                {
                    return _members.Count;
                }
                finally
                {
                    Lock.ExitReadLock();
                }
            }
        }

        public bool IsReadOnly
        {
            get { return false; }
        }

        public bool ContainsKey(string key)
        {
            Lock.EnterReadLock();
            try
            {
                return _members.ContainsKey(key);
            }
            finally
            {
                Lock.ExitReadLock();
            }
        }

        /// <summary>
        /// Unlike the indexer, a duplicate key throws ArgumentException, and the value is stored as
        /// given, without cloning or an equality check.
        /// </summary>
        public void Add(string key, object value)
        {
            Lock.EnterWriteLock();
            try
            {
                if (_members.ContainsKey(key))
                {
                    throw new ArgumentException(key + " already exists.", nameof(key));
                }

                _members[key] = value!;
            }
            finally
            {
                Lock.ExitWriteLock();
            }

            this.RaiseChanged();
        }

        /// <summary>
        /// Changed is raised only when a key was actually removed.
        /// </summary>
        public bool Remove(string key)
        {
            Lock.EnterWriteLock();
            try
            {
                if (!_members.Remove(key))
                {
                    return false;
                }
            }
            finally
            {
                Lock.ExitWriteLock();
            }

            this.RaiseChanged();
            return true;
        }

        public bool TryGetValue(string key, out object value)
        {
            Lock.EnterReadLock();
            try
            {
                return _members.TryGetValue(key, out value!);
            }
            finally
            {
                Lock.ExitReadLock();
            }
        }
        #endregion
        #region KeyValuePair<string, object>

        void ICollection<KeyValuePair<string, object>>.Add(KeyValuePair<string, object> toAdd)
        {
            this.Add(toAdd.Key, toAdd.Value);
        }

        public void Clear()
        {
            Lock.EnterWriteLock();
            try
            {
                // Clearing an object that is already empty returns early and raises no change.
                if (_members.Count == 0)
                {
                    return;
                }

                _members.Clear();
            }
            finally
            {
                Lock.ExitWriteLock();
            }

            this.RaiseChanged();
        }
        /// <summary>
        /// Matches only when the key exists and its value equals kv.Value under the default
        /// equality comparer.
        /// </summary>
        bool ICollection<KeyValuePair<string, object>>.Contains(KeyValuePair<string, object> kv)
        {
            Lock.EnterReadLock();
            try
            {
                return _members.Contains(kv);
            }
            finally
            {
                Lock.ExitReadLock();
            }
        }
        void ICollection<KeyValuePair<string, object>>.CopyTo(KeyValuePair<string, object>[] array, int arrayIndex)
        {
            Lock.EnterReadLock();
            try
            {
                (_members as ICollection<KeyValuePair<string, object>>).CopyTo(array, arrayIndex);
            }
            finally
            {
                Lock.ExitReadLock();
            }
        }
        /// <summary>
        /// Removes the entry only when both key and value match. Otherwise it returns false without
        /// raising Changed.
        /// </summary>
        bool ICollection<KeyValuePair<string, object>>.Remove(KeyValuePair<string, object> toRemove)
        {
            Lock.EnterWriteLock();
            try
            {
                if (!(_members as ICollection<KeyValuePair<string, object>>).Remove(toRemove))
                {
                    return false;
                }
            }
            finally
            {
                Lock.ExitWriteLock();
            }

            this.RaiseChanged();
            return true;
        }

        #endregion
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            Lock.EnterReadLock();
            try
            {
                // Copies the entries into a new dictionary under the read lock and returns that
                // copy's enumerator. Iteration then runs after the lock is released and is
                // unaffected by later writes.
                return new Dictionary<string, object>(_members).GetEnumerator();
            }
            finally
            {
                Lock.ExitReadLock();
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
        #endregion

        #region DynamicObject
        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            // When the binder ignores case, the name is upper-cased, so lookups match only keys
            // stored in upper case. TrySetMember stores keys that way under the same binder.
            string name = binder.IgnoreCase ? binder.Name.ToUpperInvariant() : binder.Name;

            Lock.EnterReadLock();
            try
            {
                return _members.TryGetValue(name, out result!);
            }
            finally
            {
                Lock.ExitReadLock();
            }
        }

        public override bool TrySetMember(SetMemberBinder binder, object value)
        {
            string name = binder.IgnoreCase ? binder.Name.ToUpperInvariant() : binder.Name;

            Lock.EnterWriteLock();
            try
            {
                // Uses the same equality skip and ICloneable copying as the indexer setter. It
                // returns true on every path, so a dynamic assignment never fails at the binder.
                if (_members.TryGetValue(name, out object? current) && Object.Equals(current, value))
                {
                    // Preserve ChangeId and timestamps.
                    // NOTE: equals override may not be defined, so this may just be reference equality.
                    return true;
                }

                if (value is ICloneable cloneable)
                {
                    _members[name] = cloneable.Clone();
                }
                else
                {
                    _members[name] = value!;
                }
            }
            finally
            {
                Lock.ExitWriteLock();
            }

            this.RaiseChanged();
            return true;
        }
        #endregion

        public Guid CloudObjectId => _objectId;

        public Guid? ParentCloudObjectId => _parentObjectId;

        public event IStorable.ChangedEventHandler? Changed; // Allow omni store to detect changes

        public string GetCloudPersistentKey()
        {
            return _objectId.ToString();
        }

        /// <summary>
        /// Returns the cloud key unchanged: the mapping is the identity.
        /// </summary>
        public string GetParentLocalPersistentKeyFromCloudPersistentKey(string cloudPersistentKey)
        {
            return cloudPersistentKey;
        }

        /// <summary>
        /// ChangeId is renewed before the handlers run, so they see the new value. With no handlers
        /// attached, ChangeId keeps its old value.
        /// </summary>
        protected void RaiseChanged()
        {
            if (this.Changed != null)
            {
                ChangeId = Guid.NewGuid();
            }
            this.Changed?.Invoke(this);
        }

        #region ICloneable
        public object Clone()
        {
            Lock.EnterReadLock();
            try
            {
                // MemberwiseClone copies fields shallowly. The copy shares this object's _members
                // dictionary, its lock (already created by the EnterReadLock above) and its
                // Changed subscribers, and it keeps the same CloudObjectId.
                return this.MemberwiseClone();
            }
            finally
            {
                Lock.ExitReadLock();
            }

        }
        #endregion
    }
}
