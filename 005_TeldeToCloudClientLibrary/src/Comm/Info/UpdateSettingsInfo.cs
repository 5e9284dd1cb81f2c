/*
 * Holds the user's update preferences as a single per-type object synchronized both ways with the
 * cloud. Setters are internal, so outside this assembly the values are read-only. [JsonProperty]
 * makes Json.NET include both the internal setters and the internal properties. Each setter writes
 * under WriteLock, skips unchanged values, and then calls OnChange, which refreshes ChangeId and
 * raises Changed when subscribed. ReleaseChannelComparer orders channel names through the
 * ReleaseChannels enum.
 */
using BelviRo.OmniStore;
using Newtonsoft.Json;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using System;
using System.Collections.Generic;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
    [Serializable]
    [CloudSynchronizationRule(
        LocalNoLongerExistsBehavior = LocalNoLongerExistsBehaviors.RemoveFromCloud,
        CloudNoLongerExistsBehavior = CloudNoLongerExistsBehaviors.KeepLocal,
        ConflictResolution = SynchronizationConflictResolutions.LocalWins,
        SynchronizationDirection = SynchronizationDirections.TwoWay,
        SynchronizationType = SynchronizationTypes.Single)]
    public class UpdateSettingsInfo : ICloudStorable, ICloudStorableParent
    {
        #region Members

        /// <summary>
        /// Only one behavior exists, and it is also the default value (0) of the field.
        /// </summary>
        public enum UpdateBehaviors
        {
            DownloadAndInstall = 0
        }

        /// <summary>
        /// Declaration order sets the comparer's ranking: RELEASE (0) &lt; BETA (1) &lt; DEV (2).
        /// </summary>
        public enum ReleaseChannels
        {
            RELEASE,
            BETA,
            DEV
        }

        public class ReleaseChannelComparer : IComparer<string>
        {
            public static ReleaseChannelComparer Instance = new ReleaseChannelComparer();

            /// <summary>
            /// Names that Enum.TryParse rejects, including null and differently cased text, are
            /// treated as null. Null sorts before every valid channel, and two invalid names
            /// compare equal. For example, Compare("BETA", "DEV") is negative, Compare("foo",
            /// "RELEASE") is -1, and Compare("x", null) is 0.
            /// </summary>
            public int Compare(string x, string y)
            {
                ReleaseChannels xChannel, yChannel;

                if (!Enum.TryParse(x, out xChannel))
                    x = null;

                if (!Enum.TryParse(y, out yChannel))
                    y = null;

                if (x == null && y == null)
                    return 0;
                else if (x == null)
                    return -1;
                else if (y == null)
                    return 1;
                else
                    return xChannel.CompareTo(yChannel);
            }
        }

        #endregion

        /// <summary>
        /// The lock field is not serialized, so WriteLock recreates it after deserialization;
        /// always lock through the property.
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
            set
            {
                // Writing ChangeId raises no event, which lets OnChange assign it safely.
                lock (WriteLock)
                    _changeId = value;
            }
        }

        private UpdateBehaviors _updateBehavior;
        /// <summary>
        /// What the updater should automatically do when an update is available.
        /// </summary>
        [JsonProperty]
        public UpdateBehaviors UpdateBehavior
        {
            get => _updateBehavior;

            // The setter is internal, so only this assembly can change the behavior. The
            // JsonProperty attribute still lets Json.NET write it during deserialization.
            internal set
            {
                lock (WriteLock)
                {
                    // Returning inside the lock skips OnChange, so assigning the current value
                    // raises nothing and keeps ChangeId.
                    if (_updateBehavior == value)
                        return;

                    _updateBehavior = value;
                }

                OnChange();
            }
        }

        private string _releaseChannel;
        /// <summary>
        /// Which release channel to notify the user about.
        /// </summary>
        [JsonProperty]
        public string ReleaseChannel
        {
            get => _releaseChannel;
            internal set
            {
                lock (WriteLock)
                {
                    if (_releaseChannel == value)
                        return;

                    _releaseChannel = value;
                }

                // OnChange runs after the lock is released, so handlers do not hold WriteLock.
                OnChange();
            }
        }

        private string _defaultReleaseChannel;
        /// <summary>
        /// Which release channel is the default. If null, the server-side will determine a default supported channel automatically.
        /// </summary>
        [JsonProperty]
        public string DefaultReleaseChannel
        {
            get => _defaultReleaseChannel;

            internal set
            {
                lock (WriteLock)
                {
                    if (_defaultReleaseChannel == value)
                        return;

                    _defaultReleaseChannel = value;
                }

                OnChange();
            }
        }

        /// <summary>
        /// The property itself is internal, yet [JsonProperty] keeps it in Json.NET output and
        /// input.
        /// </summary>
        private bool _autoTransitionReleaseChannels;
        /// <summary>
        /// Whether we should automatically determine which release channel is the owner should be using by informing us if we are using a new release channel.
        /// </summary>
        [JsonProperty]
        internal bool AutoTransitionReleaseChannels
        {
            get => _autoTransitionReleaseChannels;
            set
            {
                lock (WriteLock)
                {
                    if (_autoTransitionReleaseChannels == value)
                        return;

                    _autoTransitionReleaseChannels = value;
                }

                OnChange();
            }
        }

        private string _whatsNewUrl;
        [JsonProperty]
        internal string WhatsNewUrl
        {
            get => _whatsNewUrl;
            set
            {
                lock (WriteLock)
                {
                    if (_whatsNewUrl == value)
                        return;

                    _whatsNewUrl = value;
                }

                OnChange();
            }
        }

        private bool _noWindowsNotification;
        /// <summary>
        /// Whether Windows notifications should be suppressed.
        /// </summary>
        [JsonProperty]
        public bool NoWindowsNotification
        {
            get => _noWindowsNotification;

            internal set
            {
                lock (WriteLock)
                {
                    if (_noWindowsNotification == value)
                        return;

                    _noWindowsNotification = value;
                }

                OnChange();
            }
        }

        private bool _allowAutomaticUpdateInstallations;
        /// <summary>
        /// Whether automatic update installations are allowed.
        /// </summary>
        [JsonProperty]
        public bool AllowAutomaticUpdateInstallations
        {
            get => _allowAutomaticUpdateInstallations;

            internal set
            {
                lock (WriteLock)
                {
                    if (_allowAutomaticUpdateInstallations == value)
                        return;

                    _allowAutomaticUpdateInstallations = value;
                }

                OnChange();
            }
        }

        #region Events

        [field: NonSerialized]
        public event IStorable.ChangedEventHandler Changed;

        /// <summary>
        /// A new ChangeId is drawn only when someone is subscribed; otherwise the call does
        /// nothing.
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
        /// Makes a shallow copy under the lock; the clone shares the lock object and event
        /// subscribers.
        /// </summary>
        public object Clone()
        {
            lock (WriteLock)
                return MemberwiseClone();
        }

        #region ICloudStorable

        public string GetCloudPersistentKey()
        {
            // Uses the type name, "UpdateSettingsInfo", as the only cloud key for this type.
            return this.GetType().Name;
        }

        public string GetParentLocalPersistentKeyFromCloudPersistentKey(string cloudPersistentKey)
        {
            // The cloud key is used unchanged as the parent's local key.
            return cloudPersistentKey;
        }

        #endregion
    }
}
