using BelviRo.Messaging.Args;
using Newtonsoft.Json;
using TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner;

/// <summary>
/// Represents the information about a block device scan operation. 
/// This includes details about the scan status, ranges being scanned, and scan statistics.
/// </summary>
public class BlockDeviceScanInfo : StorableInfo
{
    /// <summary>
    /// Represents the different statuses of a block device scan operation. 
    /// </summary>
    public enum ScanStatuses
    {
        NotScanning,
        Stopping,
        Waiting,
        Starting,

        /// <summary>
        /// Measuring the scan operation performance.
        /// </summary>
        Measuring,
        /// <summary>
        /// ScanningThrottling is counted as actively scanning, not as waiting.
        /// </summary>
        ScanningThrottling,
        Scanning,
        Suspended,
        SuspendedTooHot,
        SuspendedThrashing,
        SuspendedBusSaturated,
    }

    private ScanStatuses _scanStatus;

    /// <summary>
    /// Gets or sets the current scan status of the block device.
    /// </summary>
    public ScanStatuses ScanStatus
    {
        get => _scanStatus;
        set
        {
            lock (WriteLock)
            {
                if (_scanStatus == value)
                    return;

                _scanStatus = value;
            }

            OnChanged();
        }
    }

    /// <summary>
    /// Gets a value indicating whether the block device is currently waiting to start a scan.
    /// </summary>
    public bool IsWaiting
    {
        get
        {
            switch (ScanStatus)
            {
                // The suspended states count as waiting, so a suspended scan still reports
                // IsScanningOrWaiting as true.
                case ScanStatuses.Waiting:
                case ScanStatuses.SuspendedTooHot:
                case ScanStatuses.SuspendedThrashing:
                case ScanStatuses.SuspendedBusSaturated:
                case ScanStatuses.Suspended:
                    return true;

                default:
                    return false;
            }
        }
    }

    /// <summary>
    /// Gets a value indicating whether the block device is currently scanning or waiting to start a scan.
    /// </summary>
    public bool IsScanningOrWaiting => IsActivelyScanning || IsWaiting;

    /// <summary>
    /// Gets a value indicating whether the block device is currently scanning.
    /// </summary>
    public bool IsActivelyScanning
    {
        get
        {
            switch (ScanStatus)
            {
                // Stopping is still counted as active until the status moves on; NotScanning
                // falls through to false.
                case ScanStatuses.Stopping:
                case ScanStatuses.Starting:
                case ScanStatuses.Measuring:
                case ScanStatuses.ScanningThrottling:
                case ScanStatuses.Scanning:
                    return true;

                default:
                    return false;
            }
        }
    }

    /// <summary>
    /// The field is serialized directly and the Ranges property is ignored, so deserialization
    /// fills the same instance the constructor listens to.
    /// </summary>
    [JsonProperty]
    private BlockDeviceRanges _ranges = new(); // should not be null

    /// <summary>
    /// Gets the ranges of the block device being scanned.
    /// </summary>
    [JsonIgnore]
    public BlockDeviceRanges Ranges => _ranges;

    /// <summary>
    /// Gets the progress percentage of the scan.
    /// </summary>
    public float PercentComplete => Ranges.WithRanges(static ranges =>
    {
        // An empty device reports 0 instead of dividing by zero.
        if (ranges.Size == 0)
            return 0f;

        // The clone keeps the unions below from changing the shared condition set.
        var coveredRanges = ranges.OfCondition(BlockDeviceRange.Conditions.CurrentlyScanningScanned).CloneMe();

        coveredRanges.Union(ranges.OfCondition(BlockDeviceRange.Conditions.Readable));
        coveredRanges.Union(ranges.OfCondition(BlockDeviceRange.Conditions.Unreadable));

        // Covered is scanned plus readable plus unreadable. For example, 250 covered out of 1000
        // gives 0.25, which becomes 25 after the multiply.
        return (float)coveredRanges.Size / ranges.Size;
    }) * 100; // as percentage

    public BlockDeviceScanInfo()
    {
        // Changes to the ranges are forwarded as changes of this scan info, so consumers are
        // notified when progress moves.
        BlockDeviceRanges.OnChanged.AttachListener(this, Ranges, _ => OnChanged());
    }

    private bool _isScanningFileSystem;
    private string? _scanningFilesystemId;
    private string? _fileSystemScanStatus;
    private double? _fileSystemScanPercentComplete;

    /// <summary>
    /// Gets a value indicating whether the block device is currently scanning the file system.
    /// </summary>
    public bool IsScanningFileSystem
    {
        get => _isScanningFileSystem;
        set
        {
            lock (WriteLock)
            {
                if (_isScanningFileSystem == value)
                    return;

                _isScanningFileSystem = value;
            }

            OnChanged();
        }
    }

    /// <summary>
    /// Gets the ID of the file system being scanned.
    /// </summary>
    public string? ScanningFilesystemId
    {
        get => _scanningFilesystemId;
        set
        {
            lock (WriteLock)
            {
                if (_scanningFilesystemId == value)
                    return;

                _scanningFilesystemId = value;
            }

            OnChanged();
        }
    }

    /// <summary>
    /// Gets the file system scanning status incoming from the file system (f.e., NTFS).
    /// </summary>
    public string? FileSystemScanStatus
    {
        get => _fileSystemScanStatus;
        set
        {
            lock (WriteLock)
            {
                if (_fileSystemScanStatus == value)
                    return;

                _fileSystemScanStatus = value;
            }

            OnChanged();
        }
    }

    /// <summary>
    /// Gets the file system scanning progress percentage incoming from the file system (f.e., NTFS).
    /// </summary>
    public double? FileSystemScanPercentComplete
    {
        get => _fileSystemScanPercentComplete;
        set
        {
            lock (WriteLock)
            {
                // Nullable double equality: null to 0 counts as a change, and NaN never equals
                // itself, so assigning NaN always notifies.
                if (_fileSystemScanPercentComplete == value)
                    return;

                _fileSystemScanPercentComplete = value;
            }

            OnChanged();
        }
    }
}
