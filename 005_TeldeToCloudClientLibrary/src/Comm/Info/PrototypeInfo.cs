/*
 * Minimal store object with one string property. It shows the pattern used by these info types: a
 * lazily recreated lock, a locked write, then a Changed event.
 */
using BelviRo.OmniStore;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
    [Serializable]
    internal class PrototypeInfo : IStorable
    {
        #region Data

        [NonSerialized]
        private object _writeLock = new object();

        private string _property;

        public object WriteLock
        {
            get { return _writeLock ?? (_writeLock = new object()); }
        }

        public string Property
        {
            get { return _property; }
            // Each assignment raises Changed, even when the value is unchanged. The event fires
            // outside the lock.
            set
            {
                lock (WriteLock)
                    _property = value;

                OnChange();
            }
        }

        #endregion

        #region Events

        [field: NonSerialized]
        public event IStorable.ChangedEventHandler Changed;

        private void OnChange()
        {
            Changed?.Invoke(this);
        }

        #endregion

        public object Clone()
        {
            lock (WriteLock)
                return MemberwiseClone();
        }
    }
}
