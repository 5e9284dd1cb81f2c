/*
 * A dictionary whose entries disappear once ExpireAfter has passed since they were inserted or
 * last overwritten. _Data maps each key to its node in _DataByTime, a list kept in timestamp order
 * because new and touched entries are appended at the end. That order means expiry only has to
 * look at the front of the list. Expiry is lazy: most members call ExpireOld first, and time is
 * measured in Stopwatch ticks.
 */
using System.Collections;
using System.Diagnostics;
using System.Linq;

namespace CyleNor.Util.Collections
{
    // Uses Stopwatch for more accurate timing.
    public class ExpiringDictionary<TKey, TValue> : IDictionary<TKey, TValue>
        where TKey : notnull
    {
        public TimeSpan ExpireAfter { get; }

        Dictionary<TKey, LinkedListNode<ItemAt>> _Data;
        LinkedList<ItemAt> _DataByTime;
        ulong _ExpireAfterTicks;

        public ExpiringDictionary(TimeSpan ExpireAfter)
        {
            TouchOnAddExisting = true;
            this.ExpireAfter = ExpireAfter;
            // For example, 2 seconds with a Stopwatch frequency of 10,000,000 gives a window of
            // 20,000,000 ticks.
            _ExpireAfterTicks = (ulong)Math.Round(this.ExpireAfter.TotalSeconds * Timing.GetTicksPerSecond());
            _Data = new();
            _DataByTime = new();
        }

        public ExpiringDictionary(TimeSpan ExpireAfter, int Capacity)
        {
            TouchOnAddExisting = true;
            this.ExpireAfter = ExpireAfter;
            _ExpireAfterTicks = (ulong)Math.Round(this.ExpireAfter.TotalSeconds * Timing.GetTicksPerSecond());
            _Data = new(Capacity);
            _DataByTime = new();
        }

        public void Add(KeyValuePair<TKey, TValue> item)
        {
            ExpireOld();
            // The check runs after expiry, so a key that has just expired can be added again
            // without an exception.
            if (_Data.ContainsKey(item.Key))
                throw new ArgumentException("Key already exists.", nameof(item));

            Set(item.Key, item.Value);
        }

        public void Add(TKey key, TValue value)
        {
            ExpireOld();
            if (_Data.ContainsKey(key))
                throw new ArgumentException("Key already exists.", nameof(key));

            Set(key, value);
        }

        public void Clear()
        {
            // Replaces both collections, so a Keys view obtained earlier stays tied to the old
            // dictionary.
            _Data = new();
            _DataByTime = new();
        }

        public bool Contains(KeyValuePair<TKey, TValue> item)
        {
            ExpireOld();
            return KeyValues.Contains(item);
        }

        public bool ContainsKey(TKey key)
        {
            ExpireOld();
            return _Data.ContainsKey(key);
        }

        public void CopyTo(KeyValuePair<TKey, TValue>[] array, int arrayIndex)
        {
            ExpireOld();
            // ToArray takes a snapshot first, and Array.CopyTo then throws if the array is too
            // short from arrayIndex onward.
            KeyValues.ToArray().CopyTo(array, arrayIndex);
        }

        private void ExpireOld()
        {
            var tc = Timing.GetTickCount64();
            // Skipping when the tick count is below the window avoids unsigned underflow in the
            // subtraction. In that case no entry can be old enough to expire.
            if (tc >= _ExpireAfterTicks)
            {
                var ea = tc - _ExpireAfterTicks;

                // For example, a tick count of 50,000,000 and a 20,000,000-tick window give a
                // cutoff of 30,000,000. An entry inserted at exactly 30,000,000 is removed, while
                // one at 30,000,001 stays and ends the loop.
                while (_DataByTime.Count > 0 && _DataByTime.First!.Value.InsertedAt <= ea)
                {
                    var key = _DataByTime.First.Value.Key;
                    _Data.Remove(key);
                    _DataByTime.RemoveFirst();
                }
            }
        }

        public IEnumerator GetEnumerator()
        {
            ExpireOld();
            return KeyValues.GetEnumerator();
        }

        IEnumerator<KeyValuePair<TKey, TValue>> IEnumerable<KeyValuePair<TKey, TValue>>.GetEnumerator()
        {
            ExpireOld();
            return KeyValues.GetEnumerator();
        }

        public bool Remove(TKey key)
        {
            ExpireOld();

            if (_Data.TryGetValue(key, out var LLN))
            {
                _DataByTime.Remove(LLN);
                _Data.Remove(key);
                return true;
            }

            return false;
        }

        public bool Remove(KeyValuePair<TKey, TValue> item)
        {
            if (_Data.TryGetValue(item.Key, out var LLN))
                _DataByTime.Remove(LLN);

            return _Data.Remove(item.Key);
        }

        public bool Set(TKey key, TValue value)
        {
            ExpireOld();

            // Returns true only when the key was absent, including a key that has just expired.
            if (!_Data.TryGetValue(key, out var LLN))
            {
                var kvat = new ItemAt()
                {
                    Key = key,
                    Value = value,
                    InsertedAt = Timing.GetTickCount64()
                };
                _Data.Add(key, _DataByTime.AddLast(kvat));
                return true;
            }
            else
            {
                if (TouchOnAddExisting)
                {
                    // The same node is unlinked and re-appended, so the _Data entry still points
                    // to it. ItemAt is a struct, so the whole value is replaced rather than edited
                    // in place.
                    _DataByTime.Remove(LLN);
                    var kvat = new ItemAt()
                    {
                        Key = key,
                        Value = value,
                        InsertedAt = Timing.GetTickCount64()
                    };
                    LLN.Value = kvat;
                    _DataByTime.AddLast(LLN);
                }

                return false;
            }
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            ExpireOld();

            if (_Data.TryGetValue(key, out var dict_value))
            {
                value = dict_value.Value.Value;
                return true;
            }

            value = default!;
            return false;
        }

        public int Count
        {
            get
            {
                ExpireOld();
                return _Data.Count;
            }
        }

        public bool IsReadOnly => false;

        public TValue this[TKey key]
        {
            get
            {
                ExpireOld();
                // A missing or expired key throws KeyNotFoundException from the inner dictionary.
                return _Data[key].Value.Value;
            }
            set
            {
                // Unlike Add, the setter goes through Set and does not throw on an existing key.
                Set(key, value);
            }
        }

        public ICollection<TKey> Keys
        {
            get
            {
                ExpireOld();
                // Returns the live key view, which can shrink later when another call expires
                // entries.
                return _Data.Keys;
            }
        }

        private IEnumerable<KeyValuePair<TKey, TValue>> KeyValues
        {
            get
            {
                ExpireOld();
                return
                    _Data.Select(kv => new KeyValuePair<TKey, TValue>(kv.Key, kv.Value.Value.Value));
            }
        }

        /// <summary>
        /// If this setting is enabled, whenever you overwrite and existing value, this class will
        /// consider it to have been accessed, and so will be extended further into the future.
        /// </summary>
        public bool TouchOnAddExisting { get; set; }

        public ICollection<TValue> Values
        {
            get
            {
                ExpireOld();
                // Unlike Keys, this returns a snapshot list that later changes do not affect.
                return _Data.Values.Select(v => v.Value.Value).ToList();
            }
        }

        private struct ItemAt
        {
            public TKey Key;
            public TValue Value;
            public ulong InsertedAt;
        }
    }
}
