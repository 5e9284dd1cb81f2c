/*
 * Presents one volume held in a BelviRo OmniStore store as display text, an icon name, a tooltip,
 * a health status and parent keys. Most getters find the volume's parent BlockDeviceInfo and that
 * device's first BlockDeviceScanInfo. Apart from OrderIndex, each getter holds the store's lock
 * context for its whole read and first checks that the volume is still in the store, returning a
 * fallback such as "na", "N/A", null, an empty string or a fresh GUID if it is not. Instances come
 * only from Create, which caches one per VolumeInfo, and the constructor registers watches on the
 * item and on three related info types.
 */
using BelviRo;
using BelviRo.DataInfo;
using BelviRo.Extensions;
using TeldeTo.Cloud.Comm.Extensions;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using System;
using System.Linq;
using System.Runtime.CompilerServices;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

// ---------------------------------------------------------------------------

public class VolumeDataInfo : BaseSpecificItemDataInfo<VolumeInfo>
{
    /// <summary>
    /// If the volume is no longer in the store, each read returns a different random GUID, so that
    /// value is not stable. If the volume is stored but has no parent block device, the getter
    /// throws InvalidOperationException instead of falling back.
    /// </summary>
    public string ParentPersistentKey
    {
        get
        {
            using var LockContext = this.Store.UsingLockContext();

            if (!this.Store.IsInStore(this.Item))
                return Guid.NewGuid().ToString();

            var BlockDeviceInfo = this.Store.GetParent<BlockDeviceInfo>(this.Item);
            if (BlockDeviceInfo == null)
            {
                throw new InvalidOperationException(
                    $"Volume's parent BlockDeviceInfo not found in store.");
            }
            return BlockDeviceInfo.GetPersistentKey();
        }
    }

    /// <summary>
    /// Uses the same lookup as ParentPersistentKey, but a missing parent also produces a fresh
    /// GUID, so this getter never throws for absent data.
    /// </summary>
    public string ParentCloudPersistentKey
    {
        get
        {
            using var LockContext = this.Store.UsingLockContext();

            if (!this.Store.IsInStore(this.Item))
                return Guid.NewGuid().ToString();

            var BlockDeviceInfo = this.Store.GetParent<BlockDeviceInfo>(this.Item);
            if (BlockDeviceInfo == null)
                return Guid.NewGuid().ToString();

            return BlockDeviceInfo.GetCloudPersistentKey();
        }
    }

    /// <summary>
    /// Pads the index to eight digits so it sorts correctly as text, for example 42 becomes
    /// "00000042". A null item gives eight zeros. Unlike the other getters, this one neither takes
    /// the lock nor checks store membership.
    /// </summary>
    public string OrderIndex
        => this.Item?.OrderIndex.ToString("D8") ?? "00000000";

    private string VolumeId
    {
        get
        {
            using var LockContext = this.Store.UsingLockContext();

            // Returns an empty string rather than the stale Id once the volume has left the store.
            if (!this.Store.IsInStore(this.Item))
                return string.Empty;

            return this.Item.Id;
        }
    }

    /// <summary>
    /// The icon is chosen in order of precedence: a scan currently running on this exact volume
    /// beats any stored health status, and a missing status gives "na".
    /// </summary>
    public string ImageName
    {
        get
        {
            using var LockContext = this.Store.UsingLockContext();

            if (!this.Store.IsInStore(this.Item))
                return "na";

            var BlockDeviceInfo = this.Store.GetParent<BlockDeviceInfo>(this.Item);

            if (BlockDeviceInfo == null)
                return "na";

            var DeviceScanInfo =
                this.Store.GetFirstObject<BlockDeviceScanInfo>(BlockDeviceInfo);

            if (DeviceScanInfo == null)
                return "na";

            // The scan is matched by volume Id, so a file system scan running on another volume of
            // the same device leaves this icon unchanged.
            if (DeviceScanInfo.IsScanningFileSystem &&
                DeviceScanInfo.ScanningFilesystemId == this.Item.Id)
            {
                return "scanning";
            }

            if (this.Item.HealthStatus == null)
                return "na";

            switch (this.Item.HealthStatus.HealthStatus)
            {
                case VolumeInfo.HealthStatuses.Healthy:
                    return "healthy";

                case VolumeInfo.HealthStatuses.Unhealthy:
                    return "warning";

                // A ScanFailed reason shows as "warning", the same as Unhealthy. Every other
                // reason shows as "info".
                case VolumeInfo.HealthStatuses.CannotBeChecked:
                    if (this.Item.HealthStatus.CannotBeCheckedReason ==
                        VolumeInfo.CannotBeCheckedReasons.ScanFailed)
                    {
                        return "warning";
                    }
                    return "info";

                default:
                    return "na";
            }
        }
    }

    /// <summary>
    /// A null result from GetDeviceId yields "N/A", even though the id itself never appears in the
    /// text.
    /// </summary>
    public string Text
    {
        get
        {
            using var LockContext = this.Store.UsingLockContext();

            if (!this.Store.IsInStore(this.Item))
                return "N/A";

            var BlockDeviceInfo = this.Store.GetParent<BlockDeviceInfo>(this.Item);

            if (BlockDeviceInfo == null)
                return "N/A";

            var DeviceId = BlockDeviceInfo.GetDeviceId(this.Store);
            if (DeviceId == null)
                return "N/A";

            // Linux volumes use DevicePath (e.g., "/dev/nvme0n1p1") as the visible name.
            if (this.Item.LinuxSpecific?.DevicePath is { } DevicePath)
                return DevicePath + " - " + this.Item.Size.ToHumanSize();
            else if (this.Item.MountPoints?.Any() == true)
            {
                // The mount points are sorted with the default string comparer, so the result does
                // not depend on list order. For example, "/data" and "/boot" produce "/boot - "
                // followed by the human-readable size.
                var FirstMountPoint = this.Item.MountPoints
                    .OrderBy(AP => AP)
                    .First();

                return FirstMountPoint + " - " + this.Item.Size.ToHumanSize();
            }

            // With neither a Linux device path nor any mount point, only the size is shown.
            return this.Item.Size.ToHumanSize();
        }
    }

    /// <summary>
    /// Follows the same lookup chain as ImageName, but returns null where ImageName returns "na".
    /// </summary>
    public string ToolTip
    {
        get
        {
            using var LockContext = this.Store.UsingLockContext();

            if (!this.Store.IsInStore(this.Item))
                return null;

            var BlockDeviceInfo = this.Store.GetParent<BlockDeviceInfo>(this.Item);
            if (BlockDeviceInfo == null)
                return null;

            var DeviceScanInfo =
                this.Store.GetFirstObject<BlockDeviceScanInfo>(BlockDeviceInfo);

            if (DeviceScanInfo == null)
                return null;

            if (DeviceScanInfo.IsScanningFileSystem &&
                DeviceScanInfo.ScanningFilesystemId == this.Item.Id)
            {
                var Builder = new System.Text.StringBuilder();

                Builder.AppendLine("The file system on this volume is being scanned for problems.");

                // A zero percentage is left out, so a scan that has just started shows only the
                // headline and the status text.
                if (DeviceScanInfo.FileSystemScanPercentComplete > 0)
                    Builder.AppendLine($"{DeviceScanInfo.FileSystemScanPercentComplete:0}% complete.");

                if (!string.IsNullOrEmpty(DeviceScanInfo.FileSystemScanStatus))
                    Builder.AppendLine(DeviceScanInfo.FileSystemScanStatus);

                // AppendLine leaves a newline after the last line, and this trim removes it.
                return Builder.ToString().TrimEnd('\r', '\n');
            }

            // A null HealthStatus is treated as meaning the volume was never scanned.
            if (this.Item.HealthStatus == null)
                return "The file system on this volume was never scanned for problems.";

            switch (this.Item.HealthStatus.HealthStatus)
            {
                case VolumeInfo.HealthStatuses.Healthy:
                    return "The file system on this volume is healthy.\n" +
                        "Last scanned on: " + this.Item.HealthStatus.CheckedAtUtc.ToLocalStringWithTzUtc();

                case VolumeInfo.HealthStatuses.Unhealthy:
                    return "The file system on this volume is not healthy.\n" +
                        "Last scanned on: " + this.Item.HealthStatus.CheckedAtUtc.ToLocalStringWithTzUtc();

                case VolumeInfo.HealthStatuses.CannotBeChecked:
                    // Reasons without a case of their own fall through to the generic message
                    // after this switch.
                    switch (this.Item.HealthStatus.CannotBeCheckedReason)
                    {
                        case VolumeInfo.CannotBeCheckedReasons.TooSoonAfterUnmount:
                            return "The file system on this volume cannot be scanned for problems because it was recently unmounted.\n" +
                                "Last tried on: " + this.Item.HealthStatus.CheckedAtUtc.ToLocalStringWithTzUtc();

                        case VolumeInfo.CannotBeCheckedReasons.MountedFilesystem:
                            return "The file system on this volume cannot be scanned for problems because it is currently mounted.\n" +
                                "Last tried on: " + this.Item.HealthStatus.CheckedAtUtc.ToLocalStringWithTzUtc();

                        case VolumeInfo.CannotBeCheckedReasons.ScanFailed:
                            return "The file system on this volume could not be scanned for problems due to a previous scan failure.\n" +
                                "Last tried on: " + this.Item.HealthStatus.CheckedAtUtc.ToLocalStringWithTzUtc();
                    }

                    return "The file system on this volume cannot be scanned for problems at this time.\n" +
                        "Last tried on: " + this.Item.HealthStatus.CheckedAtUtc.ToLocalStringWithTzUtc();

                // An unrecognised status gives no tooltip at all.
                default:
                    return null;
            }
        }
    }

    /// <summary>
    /// Returns null both when the volume has left the store and when it has no health status yet,
    /// so callers cannot tell these two cases apart.
    /// </summary>
    public VolumeInfo.HealthStatuses? HealthStatus
    {
        get
        {
            using var LockContext = this.Store.UsingLockContext();

            if (!this.Store.IsInStore(this.Item))
                return null;

            return this.Item.HealthStatus?.HealthStatus;
        }
    }

    // ---------------------------------------------------------------------------

    private VolumeDataInfo(BelviRo.OmniStore.Store store, VolumeInfo specificItem)
        : base(store, specificItem)
    {
        // Registers a watch on the item itself and on the block device, check and scan info types
        // that the getters above read.
        this.RegisterWatchSelf();
        this.RegisterWatchType<BlockDeviceInfo>();
        this.RegisterWatchType<BlockDeviceCheckInfo>();
        this.RegisterWatchType<BlockDeviceScanInfo>();
    }

    /// <summary>
    /// The ConditionalWeakTable holds each VolumeInfo key weakly, so a cached entry is dropped once
    /// its volume object is garbage collected.
    /// </summary>
    private static ConditionalWeakTable<VolumeInfo, VolumeDataInfo> _cache = new();

    public static VolumeDataInfo Create(BelviRo.OmniStore.Store store, VolumeInfo specificItem)
        => _cache.GetValue(specificItem, vi => new VolumeDataInfo(store, vi));
}
