/*
 * Describes one available update per release channel: versions, download and signature data, and
 * server details. Several of these objects are synchronized with the cloud, keyed by
 * ReleaseChannel. Every setter compares and writes under WriteLock and returns early when the
 * value is unchanged; only a real change reaches OnChange. OnChange draws a new ChangeId before
 * raising Changed, but only when someone is subscribed. UpdateInfoEqualityComparer gives value
 * equality over the data fields, so two objects can be matched by content rather than by
 * reference.
 */
using BelviRo.OmniStore;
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
        SynchronizationType = SynchronizationTypes.Multiple)]
    internal class UpdateInfo : ICloudStorable, ICloudStorableParent
    {
        #region Members

        /// <summary>
        /// The lock field is not serialized and is null after deserialization, so code must go
        /// through WriteLock, which recreates it.
        /// </summary>
        [NonSerialized]
        private object _writeLock = new object();

        public object WriteLock
        {
            get { return _writeLock ?? (_writeLock = new object()); }
        }

        private Guid _changeId = Guid.NewGuid();

        /// <summary>
        /// Writing ChangeId raises no event, so OnChange can set it without recursion.
        /// </summary>
        public Guid ChangeId
        {
            get => _changeId;
            set
            {
                lock (WriteLock)
                    _changeId = value;
            }
        }

        private string _releaseChannel;
        public string ReleaseChannel
        {
            get => _releaseChannel;
            // The setter pattern shared by every property below: compare and assign inside the
            // lock, and return before OnChange when nothing changed. So assigning an equal string,
            // for example "BETA" over "BETA", neither raises Changed nor alters ChangeId.
            set
            {
                lock (WriteLock)
                {
                    if (_releaseChannel == value)
                        return;

                    _releaseChannel = value;
                }

                // Changed is raised after the lock is released, so handlers never run while
                // holding WriteLock.
                OnChange();
            }
        }

        private string _currentVersion;
        public string CurrentVersion
        {
            get => _currentVersion;
            set
            {
                lock (WriteLock)
                {
                    if (_currentVersion == value)
                        return;

                    _currentVersion = value;
                }

                OnChange();
            }
        }

        private string _cpuArchitecture;
        public string CpuArchitecture
        {
            get => _cpuArchitecture;
            set
            {
                lock (WriteLock)
                {
                    if (_cpuArchitecture == value)
                        return;

                    _cpuArchitecture = value;
                }

                OnChange();
            }
        }

        private string _latestVersion;
        public string LatestVersion
        {
            get => _latestVersion;
            set
            {
                lock (WriteLock)
                {
                    if (_latestVersion == value)
                        return;

                    _latestVersion = value;
                }

                OnChange();
            }
        }

        private string _downloadUrl;
        public string DownloadUrl
        {
            get => _downloadUrl;
            set
            {
                lock (WriteLock)
                {
                    if (_downloadUrl == value)
                        return;

                    _downloadUrl = value;
                }

                OnChange();
            }
        }

        private string _downloadDelay;
        public string DownloadDelay
        {
            get => _downloadDelay;
            set
            {
                lock (WriteLock)
                {
                    if (_downloadDelay == value)
                        return;

                    _downloadDelay = value;
                }

                OnChange();
            }
        }

        private string _updateSignature;
        public string UpdateSignature
        {
            get => _updateSignature;
            set
            {
                lock (WriteLock)
                {
                    if (_updateSignature == value)
                        return;

                    _updateSignature = value;
                }

                OnChange();
            }
        }

        private string _updateSignatureRsa1;
        public string UpdateSignatureRsa1
        {
            get => _updateSignatureRsa1;
            set
            {
                lock (WriteLock)
                {
                    if (_updateSignatureRsa1 == value)
                        return;

                    _updateSignatureRsa1 = value;
                }

                OnChange();
            }
        }

        private string _updateSignatureRsa2;
        public string UpdateSignatureRsa2
        {
            get => _updateSignatureRsa2;
            set
            {
                lock (WriteLock)
                {
                    if (_updateSignatureRsa2 == value)
                        return;

                    _updateSignatureRsa2 = value;
                }

                OnChange();
            }
        }

        private string _whatsNewUrl;
        public string WhatsNewUrl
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

        private bool _rebootRequired;
        public bool RebootRequired
        {
            get => _rebootRequired;
            set
            {
                lock (WriteLock)
                {
                    // For a bool, only a flip from false to true or back raises Changed.
                    if (_rebootRequired == value)
                        return;

                    _rebootRequired = value;
                }

                OnChange();
            }
        }

        private string _cloudHost;
        /// <summary>
        /// The hostname of the cloud server since this data is cloud synchronized but cloud servers can change per user.
        /// </summary>
        public string CloudHost
        {
            get => _cloudHost;
            set
            {
                lock (WriteLock)
                {
                    if (_cloudHost == value)
                        return;

                    _cloudHost = value;
                }

                OnChange();
            }
        }

        private string _updaterUpdateInfoUrl;
        /// <summary>
        /// The URL to the updater's UpdateInfo.xml file.
        /// </summary>
        public string UpdaterUpdateInfoUrl
        {
            get => _updaterUpdateInfoUrl;

            set
            {
                lock (WriteLock)
                {
                    if (_updaterUpdateInfoUrl == value)
                        return;

                    _updaterUpdateInfoUrl = value;
                }

                OnChange();
            }
        }

        private bool _isDev;
        /// <summary>
        /// Whether the updater is operating on dev builds.
        /// </summary>
        public bool IsDev
        {
            get => _isDev;

            set
            {
                lock (WriteLock)
                {
                    if (_isDev == value)
                        return;

                    _isDev = value;
                }

                OnChange();
            }
        }

        #endregion

        #region Events

        [field: NonSerialized]
        public event IStorable.ChangedEventHandler Changed;

        /// <summary>
        /// ChangeId is refreshed only while there is a subscriber; an unobserved change leaves the
        /// id as it was.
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

        #region UpdateInfoEqualityComparer

        /// <summary>
        /// Handles equality comparision and hash code generation for <see cref="UpdateInfo"/> objects.
        /// </summary>
        public class UpdateInfoEqualityComparer : IEqualityComparer<UpdateInfo>
        {
            /// <summary>
            /// A shared stateless instance, so callers need not allocate a comparer.
            /// </summary>
            public static IEqualityComparer<UpdateInfo> Instance { get; } = new UpdateInfoEqualityComparer();

            public bool Equals(UpdateInfo x, UpdateInfo y)
            {
                // Two nulls are equal, and one null against a non-null is unequal. Strings use
                // ordinal ==, so null and "" differ here.
                if (x == null && y == null)
                    return true;

                if (x == null || y == null)
                    return false;

                // All data fields except IsDev and ChangeId are compared. Objects that differ only
                // in IsDev or ChangeId count as equal.
                return
                    x.ReleaseChannel == y.ReleaseChannel &&
                    x.CurrentVersion == y.CurrentVersion &&
                    x.CpuArchitecture == y.CpuArchitecture &&
                    x.LatestVersion == y.LatestVersion &&
                    x.DownloadUrl == y.DownloadUrl &&
                    x.DownloadDelay == y.DownloadDelay &&
                    x.UpdateSignature == y.UpdateSignature &&
                    x.UpdateSignatureRsa1 == y.UpdateSignatureRsa1 &&
                    x.UpdateSignatureRsa2 == y.UpdateSignatureRsa2 &&
                    x.WhatsNewUrl == y.WhatsNewUrl &&
                    x.RebootRequired == y.RebootRequired &&
                    x.CloudHost == y.CloudHost &&
                    x.UpdaterUpdateInfoUrl == y.UpdaterUpdateInfoUrl;
            }

            public int GetHashCode(UpdateInfo obj)
            {
                // XORs the field hashes, with null strings hashed as "". obj must not be null,
                // since its properties are read directly. Equal objects always get equal hashes,
                // because every field compared in Equals is hashed.
                return
                  (obj.ReleaseChannel ?? "").GetHashCode() ^
                  (obj.CurrentVersion ?? "").GetHashCode() ^
                  (obj.CpuArchitecture ?? "").GetHashCode() ^
                  (obj.LatestVersion ?? "").GetHashCode() ^
                  (obj.DownloadUrl ?? "").GetHashCode() ^
                  (obj.DownloadDelay ?? "").GetHashCode() ^
                  (obj.UpdateSignature ?? "").GetHashCode() ^
                  (obj.UpdateSignatureRsa1 ?? "").GetHashCode() ^
                  (obj.UpdateSignatureRsa2 ?? "").GetHashCode() ^
                  (obj.WhatsNewUrl ?? "").GetHashCode() ^
                  obj.RebootRequired.GetHashCode() ^
                  (obj.CloudHost ?? "").GetHashCode() ^
                  (obj.UpdaterUpdateInfoUrl ?? "").GetHashCode();
            }
        }

        #endregion

        /// <summary>
        /// Makes a shallow copy under the lock. The clone keeps the same ChangeId, lock object and
        /// event subscribers.
        /// </summary>
        public object Clone()
        {
            lock (WriteLock)
                return MemberwiseClone();
        }

        #region ICloudStorable

        public string GetCloudPersistentKey()
        {
            // ReleaseChannel is the key; a null channel becomes "", so all channel-less objects
            // share one key. For example, channel "BETA" gives the key "BETA".
            return ReleaseChannel ?? "";
        }

        public string GetParentLocalPersistentKeyFromCloudPersistentKey(string cloudPersistentKey)
        {
            // The cloud key is used unchanged as the parent's local key.
            return cloudPersistentKey;
        }

        #endregion
    }
}
