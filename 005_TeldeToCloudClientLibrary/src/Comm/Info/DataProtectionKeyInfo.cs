/*
 * Stores one named string value as a storable, serializable object. It follows the same setter
 * pattern as the other info objects: take WriteLock, skip unchanged values, store the new value
 * and raise Changed after the lock is released.
 */
using BelviRo.OmniStore;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
    [Serializable]
    public class DataProtectionKeyInfo : IStorable, ICloneable
    {
        [NonSerialized]
        object _writeLock = new object();
        public object WriteLock
        {
            get
            {
                // Rebuilt on demand because the NonSerialized field is null after binary
                // deserialization.
                if (_writeLock == null) _writeLock = new object();
                return _writeLock;
            }
        }

        [Newtonsoft.Json.JsonProperty]
        internal string Name
        {
            get
            {
                return _name;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_name == value)
                    {
                        return;
                    }

                    _name = value;
                }
                OnChange();
            }
        }
        string _name;

        [Newtonsoft.Json.JsonProperty]
        public string Value
        {
            get
            {
                return _value;
            }
            // Only code in this assembly can change the value. An equal string, compared by value,
            // raises no event.
            internal set
            {
                lock (WriteLock)
                {
                    if (_value == value)
                    {
                        return;
                    }

                    _value = value;
                }
                OnChange();
            }
        }
        string _value;

        [field: NonSerialized]
        public event IStorable.ChangedEventHandler Changed;
        private void OnChange()
        {
            if (Changed != null) Changed(this);
        }

        public object Clone()
        {
            lock (WriteLock)
            {
                // This is a shallow copy made under the lock, so the clone shares the lock object
                // and the Changed handlers with the original.
                return MemberwiseClone();
            }
        }
    }
}
