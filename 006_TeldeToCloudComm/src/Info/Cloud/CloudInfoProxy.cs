/*
 * Stands in for a store object identified by its id. Each dictionary member looks the object up
 * again through GetStorable and forwards the call to it. If the lookup yields nothing usable as
 * IDictionary<string, object>, the proxy falls back to defaults. Reads return null, empty
 * collections, zero or false, and writes and CopyTo do nothing. A missing target therefore raises
 * no exception from the proxy itself.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using BelviRo.OmniStore;

namespace TeldeTo.Cloud.Comm.Info.Cloud
{
    public class CloudInfoProxy : IDictionary<string, object>
    {
        public Guid ObjectId { get; }

        private readonly Store _store;

        public CloudInfoProxy(Store store, Guid objectId)
        {
            _store = store;
            this.ObjectId = objectId;
        }

        #region IDictionary<string, object>

        public object this[string key]
        {
            get
            {
                // Returns null when the target is missing. When the target exists, a missing key
                // behaves as the target's own indexer does, which for a CloudInfo throws
                // KeyNotFoundException.
                return GetStorable()?[key];
            }

            set
            {
                if (GetStorable() is IDictionary<string, object> storable)
                {
                    storable[key] = value;
                }
            }
        }

        /// <summary>
        /// A missing target yields a new empty collection on each call.
        /// </summary>
        public ICollection<string> Keys => GetStorable()?.Keys ?? [];

        public ICollection<object> Values => GetStorable()?.Values ?? [];

        public int Count => GetStorable()?.Count ?? 0;

        public bool IsReadOnly => GetStorable()?.IsReadOnly ?? false;

        public bool ContainsKey(string key)
        {
            var storable = GetStorable();
            if (storable == null)
            {
                return false;
            }

            return storable.ContainsKey(key);
        }

        public void Add(string key, object value)
        {
            GetStorable()?.Add(key, value);
        }

        public bool Remove(string key)
        {
            var storable = GetStorable();
            if (storable == null)
            {
                return false;
            }

            return storable.Remove(key);
        }

        public bool TryGetValue(string key, out object value)
        {
            // value is assigned first because an out parameter must be set before the early
            // return.
            value = null!;

            var storable = GetStorable();
            if (storable == null)
            {
                return false;
            }

            return storable.TryGetValue(key, out value);
        }

        void ICollection<KeyValuePair<string, object>>.Add(KeyValuePair<string, object> kv)
        {
            (GetStorable() as ICollection<KeyValuePair<string, object>>)?.Add(kv);
        }

        public void Clear()
        {
            GetStorable()?.Clear();
        }

        bool ICollection<KeyValuePair<string, object>>.Contains(KeyValuePair<string, object> kv)
        {
            var storable = GetStorable();
            if (storable == null)
            {
                return false;
            }

            return (storable as ICollection<KeyValuePair<string, object>>).Contains(kv);
        }

        void ICollection<KeyValuePair<string, object>>.CopyTo(KeyValuePair<string, object>[] array, int arrayIndex)
        {
            var storable = GetStorable();
            if (storable == null)
            {
                return;
            }

            (storable as ICollection<KeyValuePair<string, object>>).CopyTo(array, arrayIndex);
        }

        bool ICollection<KeyValuePair<string, object>>.Remove(KeyValuePair<string, object> kv)
        {
            var storable = GetStorable();
            if (storable == null)
            {
                return false;
            }

            return (storable as ICollection<KeyValuePair<string, object>>).Remove(kv);
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            var storable = GetStorable();
            if (storable == null)
            {
                // An empty enumerator stands in for a missing target.
                return Enumerable.Empty<KeyValuePair<string, object>>().GetEnumerator();
            }
            return storable.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion

        /// <summary>
        /// Looks the object up without the lock context that GetStorable uses. It returns the
        /// object even when it is not a dictionary.
        /// </summary>
        public IStorable Storable => _store.GetObjectById(ObjectId);

        private IDictionary<string, object> GetStorable()
        {
            // The context from UsingLockContext is disposed when this method returns. It covers
            // only the lookup, not the operation the caller then performs on the result.
            using var _ = _store.UsingLockContext();
            // A result that is not an IDictionary<string, object> becomes null here, which every
            // caller treats as a missing target.
            return _store.GetObjectById(ObjectId) as IDictionary<string, object>;
        }
    }
}
