/*
 * Stores the Guid that identifies this installation in the store, raising Changed on each
 * assignment. WriteLock guards the write and Clone.
 */
using BelviRo.OmniStore;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
    // Used to identify this installation.
    [Serializable]
    public class InstallationIdInfo : IStorable
    {
        #region Data

        [NonSerialized]
        private object _writeLock = new object();

        private Guid _installationId;

        public object WriteLock
        {
            get { return _writeLock ?? (_writeLock = new object()); }
        }

        public Guid InstallationId
        {
            get { return _installationId; }
            // Every assignment raises Changed, even when the value is the same. The event fires
            // after the lock is released, so handlers never run while holding it.
            set
            {
                lock (WriteLock)
                    _installationId = value;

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
