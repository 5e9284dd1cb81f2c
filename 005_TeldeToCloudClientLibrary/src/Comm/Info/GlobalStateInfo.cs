/*
 * Holds the cloud-synchronized global state of enabled features and the Plus subscription or
 * trial, kept as one object per type in the store. GetInstance is the read path: it checks the
 * stored ConnectInfo and returns a fresh all-defaults object when disconnected or when nothing is
 * stored. WriteLock guards ChangeId and Clone. OnChange draws a new ChangeId before notifying
 * subscribers. The property setters shown do not call OnChange.
 */
using BelviRo.OmniStore;
using Newtonsoft.Json;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
    [Serializable]
    [CloudSynchronizationRule(
        LocalNoLongerExistsBehavior = LocalNoLongerExistsBehaviors.KeepInCloud,
        CloudNoLongerExistsBehavior = CloudNoLongerExistsBehaviors.RemoveLocal,
        ConflictResolution = SynchronizationConflictResolutions.CloudWins,
        SynchronizationDirection = SynchronizationDirections.TwoWay,
        SynchronizationType = SynchronizationTypes.Single)]
    public class GlobalStateInfo : ICloudStorable, ICloudStorableParent, ICloudStorableActions
    {
        #region Members

        public const int CurrentLocalVersion = 3;

        /// <summary>
        /// The lock field is not serialized, so it is null after deserialization. Always use
        /// WriteLock, whose getter recreates the lock on first use, rather than the field.
        /// </summary>
        [NonSerialized]
        private object _writeLock = new object();

        public object WriteLock
        {
            get { return _writeLock ?? (_writeLock = new object()); }
        }

        private Guid _changeId = Guid.NewGuid();

        public Guid ChangeId
        {
            get => _changeId;
            // Setting ChangeId does not raise Changed, so OnChange can assign it without recursing
            // into itself.
            set
            {
                lock (WriteLock)
                    _changeId = value;
            }
        }

        public int SubVersion { get; set; }

        public int LocalVersion { get; set; }

        public FeaturesInfo Features { get; set; }

        public PlusInfo Plus { get; set; }

        #endregion

        #region Events

        [field: NonSerialized]
        public event IStorable.ChangedEventHandler Changed;

        /// <summary>
        /// A new ChangeId is drawn only when there is a subscriber; with none, both the id and the
        /// event are skipped.
        /// </summary>
        private void OnChange()
        {
            if (Changed != null)
            {
                ChangeId = Guid.NewGuid();
                Changed(this);
            }
        }

        #endregion

        /// <summary>
        /// Makes a shallow copy under the lock: the clone shares Features, Plus, the lock object
        /// and the event's subscribers with the original.
        /// </summary>
        public object Clone()
        {
            lock (WriteLock)
                return MemberwiseClone();
        }

        #region ICloudStorable

        /// <summary>
        /// Returns the type name, "GlobalStateInfo", so this type has a single cloud key.
        /// </summary>
        public string GetCloudPersistentKey()
        {
            return GetType().Name;
        }

        public string GetParentLocalPersistentKeyFromCloudPersistentKey(string cloudPersistentKey)
        {
            return cloudPersistentKey;
        }

        #endregion

        #region Instance

        /// <summary>
        /// Builds a new object on every access, so a caller may change it without affecting others.
        /// All flags are false and the trial date is null.
        /// </summary>
        private static GlobalStateInfo DisconnectedInstance
        {
            get
            {
                return new GlobalStateInfo()
                {
                    Features = new FeaturesInfo(),
                    Plus = new PlusInfo()
                };
            }
        }

        public static GlobalStateInfo GetInstance(Store store)
        {
            // Connection state and the stored object are read inside one store lock context.
            // Without a connected ConnectInfo, any stored values are ignored.
            using (store.UsingLockContext())
            {
                // Are we disconnected? If so this information is not valid.
                var connectInfo = store.GetFirstObject<ConnectInfo>();
                if (connectInfo == null || !connectInfo.IsConnected)
                    return DisconnectedInstance;

                // Otherwise return the object or defaults.
                return store.GetFirstObject<GlobalStateInfo>() ?? DisconnectedInstance;
            }
        }

        #endregion

        #region Features

        [Serializable]
        public class FeaturesInfo
        {
            public bool Plus { get; set; }
            public bool DiskScanner { get; set; }

            public bool AnyFeatureEnabled => this.Plus || this.DiskScanner;
        }

        #endregion

        #region Plus

        [Serializable]
        public class PlusInfo
        {
            /// <summary>
            /// The date when the Plus trial expires. Set to null when not needed.
            /// </summary>
            public DateTime? TrialExpiresAtUtc { get; set; }

            /// <summary>
            /// Whether Plus is subscribed.
            /// </summary>
            public bool IsSubscribed { get; set; }

            /// <summary>
            /// The date when the user unsubscribed.
            /// </summary>
            public DateTime? UnsubscribedAtUtc { get; set; }

            public bool IsSubscribedOrInTrial
            {
                get
                {
                    // && binds before ||, so a subscription wins outright; otherwise the trial
                    // must end after now. For example, now + 1 day gives true, and null gives
                    // false.
                    return
                        this.IsSubscribed ||
                        this.TrialExpiresAtUtc.HasValue && this.TrialExpiresAtUtc.Value > DateTime.UtcNow;
                }
            }
        }

        public void OnDeserialized()
        {
            // Every deserialized instance reports CurrentLocalVersion (3), whatever value was
            // stored.
            this.LocalVersion = GlobalStateInfo.CurrentLocalVersion;
        }

        #endregion
    }
}
