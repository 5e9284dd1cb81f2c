/*
 * Describes a disk device by its size, model, serial number, signature and file-system signatures,
 * and stores it under a Guid key. The key can change only while the object is not in the store.
 * The Ephemeral flag is set under the write lock and raises a change notification. The nested
 * comparer matches records by their identifying values, and MergeUpdateWith builds a new record
 * that keeps this key and takes fields from the newer record where they are better.
 */
using BelviRo.OmniStore;

using Newtonsoft.Json;

using TeldeTo.Cloud.ClientLibrary.Service.DeviceIds;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner
{
    public class DeviceIdInfo : StorableInfo, IDeviceInfo
    {
        /// <summary>
        /// New instances start with this value as their Version.
        /// </summary>
        public const int CurrentVersion = 3;

        private bool _ephemeral;

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Populate)]
        public int Version { get; private set; } = CurrentVersion;

        [JsonProperty]
        public Guid DeviceKey { get; private set; } = Guid.NewGuid();

        /// <summary>
        /// Explicit interface implementation lets IDeviceInfo object initializers set the privately
        /// settable key.
        /// </summary>
        Guid IDeviceInfo.DeviceKey { get => DeviceKey; init => DeviceKey = value; }
        internal void UpdateDeviceKey(Store store, Guid value)
        {
            // Passing the current key returns early, so it succeeds even for stored objects.
            if (value == DeviceKey)
                return;
            // The key can only be replaced while the object is not yet in the store.
            if (store.IsInStore(this))
                throw new InvalidOperationException("Cannot change the device key of an object that is already in the store.");
            DeviceKey = value;
        }

        public required ulong Size { get; init; }
        public required string Model { get; init; }
        public IDeviceInfo.SerialNumberConfidenceLevels SerialNumberConfidence { get; init; }
        public required string SerialNumber { get; init; }
        public IDeviceInfo.SignatureUniquenessLevels SignatureUniqueness { get; init; }
        public required string Signature { get; init; }
        public required IDeviceInfo.FileSystemSignature[] FileSystemSignatures { get; init; }
        public bool Ephemeral
        {
            get => _ephemeral;
            set
            {
                // The comparison and assignment happen under the lock so that concurrent setters
                // agree on whether anything changed.
                lock (WriteLock)
                {
                    if (_ephemeral == value)
                        return;
                    _ephemeral = value;
                }
                // OnChanged runs after the lock is released, and only when the value actually
                // changed.
                OnChanged();
            }
        }

        public class DeviceIdInfoValueEqualityComparer : IEqualityComparer<DeviceIdInfo>
        {
            public static readonly DeviceIdInfoValueEqualityComparer Instance = new();

            public bool Equals(DeviceIdInfo x, DeviceIdInfo y)
            {
                // Reference equality also covers the case where both are null.
                if ((object)x == (object)y)
                    return true;
                if (x == null || y == null)
                    return false;
                // DeviceKey, Version and Ephemeral are ignored, so records with different keys can
                // compare equal. File-system signatures are compared element by element, in order.
                return x.Size == y.Size &&
                       x.Model == y.Model &&
                       x.SerialNumber == y.SerialNumber &&
                       x.Signature == y.Signature &&
                       (x.FileSystemSignatures == y.FileSystemSignatures || x.FileSystemSignatures.AsSpan().SequenceEqual(y.FileSystemSignatures)) &&
                       x.SerialNumberConfidence == y.SerialNumberConfidence &&
                       x.SignatureUniqueness == y.SignatureUniqueness;
            }

            public int GetHashCode(DeviceIdInfo obj)
            {
                var hash = new HashCode();
                hash.Add(obj.Size);
                hash.Add(obj.Model);
                hash.Add(obj.SerialNumber);
                hash.Add(obj.Signature);
                hash.Add(obj.SerialNumberConfidence);
                hash.Add(obj.SignatureUniqueness);
                // Elements are hashed in order, matching the order-sensitive comparison in Equals.
                foreach (var fsSig in obj.FileSystemSignatures)
                    hash.Add(fsSig);
                return hash.ToHashCode();
            }
        }

        public DeviceIdInfo MergeUpdateWith(DeviceIdInfo deviceId)
        {
            // Merge the device ID objects according to confidence.
            // The deviceId object is likely to have more data or higher confidence
            // but we're not guaranteed that.
            bool useNewSerialNumber = deviceId.SerialNumber is not null && deviceId.SerialNumberConfidence > SerialNumberConfidence;
            bool useNewSignature = deviceId.Signature is not null && deviceId.SignatureUniqueness > SignatureUniqueness;

            // A size of 0 or an empty file-system signature array keeps the existing value. The
            // result keeps this DeviceKey, while Version and Ephemeral revert to their defaults.
            return new DeviceIdInfo
            {
                Size = deviceId.Size == 0 ? Size : deviceId.Size,
                Model = deviceId.Model ?? Model,
                SerialNumberConfidence = useNewSerialNumber ? deviceId.SerialNumberConfidence : SerialNumberConfidence,
                SerialNumber = useNewSerialNumber ? deviceId.SerialNumber : SerialNumber,
                SignatureUniqueness = useNewSignature ? deviceId.SignatureUniqueness : SignatureUniqueness,
                Signature = useNewSignature ? deviceId.Signature : Signature,
                FileSystemSignatures = deviceId.FileSystemSignatures.Length > 0 ? deviceId.FileSystemSignatures : FileSystemSignatures,
                DeviceKey = DeviceKey,
            };
        }
    }
}
