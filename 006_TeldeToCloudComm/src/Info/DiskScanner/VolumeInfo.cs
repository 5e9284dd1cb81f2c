/*
 * Holds one volume's state as a child record of a BlockDeviceInfo, keyed by Id. Every mutable
 * property follows the same setter pattern: take WriteLock, return early if the value is
 * unchanged, store it, then call OnChanged after the lock is released. UpdateFrom copies another
 * instance's public read/write properties through those setters by reflection, skipping Id,
 * deriving UnmountedAt from the change in mount state, and optionally keeping the current
 * HealthStatus.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Reflection;
using System.Text.Json.Serialization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner;

[CloudSynchronizationRule(SynchronizationType = SynchronizationTypes.Auto)]
public class VolumeInfo : CloudStorableChildInfo<BlockDeviceInfo>
{
    public required string Id { get; init; }
    string[] _mountPoints = [];
    public required string[] MountPoints
    {
        get => _mountPoints;
        set
        {
            lock (WriteLock)
            {
                // Arrays compare by reference here, so a new array with the same mount points
                // still counts as a change and raises OnChanged.
                if (_mountPoints == value)
                {
                    return;
                }

                _mountPoints = value;
            }
            // Runs only when the value really changed, and outside the lock, so change handlers do
            // not run while WriteLock is held.
            OnChanged();
        }
    }
    string? _filesystemName;
    public string? FilesystemName
    {
        get => _filesystemName;
        set
        {
            lock (WriteLock)
            {
                if (_filesystemName == value)
                {
                    return;
                }

                _filesystemName = value;
            }
            OnChanged();
        }
    }
    WindowsSpecificFields? _windowsSpecific;
    public WindowsSpecificFields? WindowsSpecific
    {
        get => _windowsSpecific;
        set
        {
            lock (WriteLock)
            {
                // Records compare by value, so assigning a new WindowsSpecificFields with the same
                // VolumeGuidPath is treated as no change.
                if (_windowsSpecific == value)
                {
                    return;
                }

                _windowsSpecific = value;
            }
            OnChanged();
        }
    }
    public record WindowsSpecificFields(string VolumeGuidPath);
    LinuxSpecificFields? _linuxSpecific;
    public LinuxSpecificFields? LinuxSpecific 
    { 
        get => _linuxSpecific;
        set
        {
            lock (WriteLock)
            {
                // Value equality of the record means DevicePath and MountPoint must both match for
                // the assignment to be skipped.
                if (_linuxSpecific == value)
                {
                    return;
                }

                _linuxSpecific = value;
            }
            OnChanged();
        }
    }
    public record LinuxSpecificFields(string DevicePath, string MountPoint);
    HealthStatusValue? _healthStatus;
    public HealthStatusValue? HealthStatus
    {
        get => _healthStatus;
        set
        {
            lock (WriteLock)
            {
                // HealthStatusValue is a class with no Equals override shown, so this compares
                // references: a new instance with identical fields still triggers OnChanged, while
                // null against null is skipped.
                if (Equals(_healthStatus, value))
                {
                    return;
                }

                _healthStatus = value;
            }
            OnChanged();
        }
    }
    /// <summary>
    /// Constructors that take no time stamp use DateTime.UtcNow; the reason-only constructor also
    /// fixes HealthStatus to CannotBeChecked.
    /// </summary>
    public class HealthStatusValue
    {
        public HealthStatuses HealthStatus { get; init; }
        public CannotBeCheckedReasons? CannotBeCheckedReason { get; init; }
        public DateTime CheckedAtUtc { get; init; }
        public HealthStatusValue()
        {
        }
        public HealthStatusValue(HealthStatuses healthStatus, DateTime checkedAtUtc)
        {
            HealthStatus = healthStatus;
            CheckedAtUtc = checkedAtUtc;
        }
        public HealthStatusValue(HealthStatuses healthStatus) : this(healthStatus, DateTime.UtcNow)
        {
        }
        public HealthStatusValue(CannotBeCheckedReasons cannotBeCheckedReason) : this(HealthStatuses.CannotBeChecked, DateTime.UtcNow)
        {
            CannotBeCheckedReason = cannotBeCheckedReason;
        }
    }
    public enum HealthStatuses
    {
        CannotBeChecked = 0,
        Healthy = 1,
        Unhealthy = 2,
    }
    public enum CannotBeCheckedReasons
    {
        Other = 0,
        MountedFilesystem = 1,
        TooSoonAfterUnmount = 2,
        ScanFailed = 3,
    }
    /// <summary>
    /// The backing field is public, so writing it directly bypasses both WriteLock and OnChanged;
    /// the same holds for _orderIndex and _unmountedAt.
    /// </summary>
    public ulong _size;
    public ulong Size
    {
        get => _size;
        set
        {
            lock (WriteLock)
            {
                if (_size == value)
                {
                    return;
                }

                _size = value;
            }
            OnChanged();
        }
    }
    public int _orderIndex;
    public int OrderIndex
    {
        get => _orderIndex;
        set
        {
            lock (WriteLock)
            {
                if (_orderIndex == value)
                {
                    return;
                }

                _orderIndex = value;
            }
            OnChanged();
        }
    }
    public DateTime? _unmountedAt;
    public DateTime? UnmountedAt
    {
        get => _unmountedAt;
        set
        {
            lock (WriteLock)
            {
                if (_unmountedAt == value)
                {
                    return;
                }

                _unmountedAt = value;
            }
            OnChanged();
        }
    }
    /// <summary>
    /// Because Id is the persistent key, UpdateFrom deliberately never overwrites it.
    /// </summary>
    protected override string PersistentKey => Id;
    public void UpdateFrom(VolumeInfo other, bool preserveCheckStatus = false)
    {
        if (other == null)
        {
            throw new ArgumentNullException(nameof(other));
        }
        if (ReferenceEquals(this, other))
        {
            return;
        }

        var properties = typeof(VolumeInfo).GetProperties(BindingFlags.Instance | BindingFlags.Public);
        var wasMounted = MountPoints.Any();
        foreach (var property in properties)
        {
            // An init accessor still reports CanWrite as true, which is why Id has to be excluded
            // by name.
            if (!property.CanWrite || !property.CanRead || property.Name == nameof(Id))
            {
                continue;
            }
            // MountPoints may already have been copied from other before this property comes up,
            // because reflection order is not guaranteed, so the mount state of this volume is
            // taken before the loop.
            if (property.Name == nameof(UnmountedAt))
            {
                // Special handling.
                //   The rule is that if this volume is no longer mounted and the other volume is mounted, we need to set the UnmountedAt to the current time.
                //   If this volume is mounted and the other volume is not, we need to clear the UnmountedAt.
                if (wasMounted && 
                    !other.MountPoints.Any())
                {
                    // Example: this volume had ["/"] and other has [], so UnmountedAt becomes now;
                    // if both are mounted or both unmounted, UnmountedAt stays as it was and
                    // other's UnmountedAt value is never copied.
                    UnmountedAt = DateTime.UtcNow;
                }
                else if (!wasMounted && 
                    other.MountPoints.Any())
                {
                    UnmountedAt = null;
                }
                continue;
            }
            // With preserveCheckStatus set, this volume keeps its own HealthStatus even when other
            // carries a different one.
            var preservedByEspecialCondition = preserveCheckStatus && property.Name == nameof(HealthStatus);
            var value = property.GetValue(other);
            if (!preservedByEspecialCondition)
            {
                // SetValue goes through the property setters, so each copied property is locked
                // and compared separately and may raise its own OnChanged call.
                property.SetValue(this, value);
            }
        }
    }
}
