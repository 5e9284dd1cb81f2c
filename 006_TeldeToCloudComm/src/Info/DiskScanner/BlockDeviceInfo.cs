using System;
using BelviRo.OmniStore;
using Newtonsoft.Json;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.Comm.Extensions;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner;

/// <summary>
/// Represents information about a block device (e.g., a physical disk or storage device) detected by the system.
/// </summary>
[CloudChildSynchronizationRule(typeof(BlockDeviceCheckInfo), typeof(BlockDeviceSettingsInfo), typeof(VolumeInfo), typeof(MetricsInfo))]
public class BlockDeviceInfo : StorableParentInfo
{
    /// <summary>
    /// Gets the unique ID for the device that is stable between plugging in and out the device.
    /// </summary>
    public required string Id { get; init; }

    /// <summary>
    /// Gets or sets a value indicating whether the device is ready for use.
    /// </summary>
    public bool IsReady { get; set; }

    /// <summary>
    /// Gets the Linux-specific information for the block device.
    /// </summary>
    public LinuxSpecificFields? LinuxSpecific { get; init; }

    /// <summary>
    /// Gets the Windows-specific information for the block device.
    /// </summary>
    public WindowsSpecificFields? WindowsSpecific { get; init; }

    /// <summary>
    /// Gets the macOS-specific information for the block device.
    /// </summary>
    public MacOSSpecificFields? MacOSSpecific { get; init; }

    /// <summary>
    /// Gets the logical block size of the block device.
    /// </summary>
    public required uint LogicalBlockSize { get; init; }

    /// <summary>
    /// Gets a value indicating whether the device is a recognized cloud drive.
    /// </summary>
    public required bool IsCloudDrive { get; init; }

    /// <summary>
    /// Gets a value indicating whether the device is removable media.
    /// </summary>
    public required bool IsRemovable { get; init; }

    /// <summary>
    /// Gets the time when the device was plugged in.
    /// </summary>
    public required TimeSpan PluggedInAt { get; init; }

    /// <summary>
    /// Holds the raw value; readers should go through the GetIncursSeekPenalty extension rather
    /// than the property.
    /// </summary>
    private bool _incursSeekPenalty;

    /// <summary>
    /// Gets or sets a value indicating whether the device incurs a seek penalty (i.e., HDD vs SSD).
    /// Use BlockDeviceInfo.GetIncursSeekPenalty() extension method instead.
    /// </summary>
    [Obsolete("Use BlockDeviceInfo.GetIncursSeekPenalty() extension method instead.")]
    public required bool IncursSeekPenalty
    {
        get => _incursSeekPenalty;
        set
        {
            // The compare and the write happen under WriteLock so two writers cannot both see a
            // difference and both notify; OnChanged runs after the lock is released.
            lock (WriteLock)
            {
                // Setting the same value again returns early, so no change notification is raised.
                if (_incursSeekPenalty == value)
                    return;

                _incursSeekPenalty = value;
            }

            OnChanged();
        }
    }

    /// <summary>
    /// Gets the bus type. 
    /// </summary>
    public required BusTypes BusType { get; init; }

    /// <summary>
    /// Gets the USB hardware IDs.
    /// </summary>
    public required UsbIds UsbHardwareIds { get; init; }

    /// <summary>
    /// Updates the device key of this block device and of the given device ID.
    /// The device key can only be changed while the block device is not in the store.
    /// </summary>
    public void UpdateDeviceKey(Store store, DeviceIdInfo deviceId, Guid value)
    {
        // Only an actual change of key is checked against the store; passing the current key
        // always succeeds and still forwards to the device ID.
        if (value != DeviceKey)
        {
            // The key backs PersistentKey, so changing it after the object is stored would leave
            // the stored entry under the old key.
            if (store.IsInStore(this))
                throw new InvalidOperationException("Cannot change the device key of an object that is already in the store.");

            DeviceKey = value;
        }

        // This runs even when the key is unchanged, so the device ID is brought to the same key in
        // both cases.
        deviceId.UpdateDeviceKey(store, value);
    }

    /// <summary>
    /// Ephemeral starts false and, like the other setters here, notifies only when the value really
    /// changes.
    /// </summary>
    private bool _ephemeral = false;

    /// <summary>
    /// Gets a value indicating whether the device is ephemeral.
    /// </summary>
    public bool Ephemeral
    {
        get => _ephemeral;
        set
        {
            lock (WriteLock)
            {
                if (_ephemeral == value)
                    return;

                _ephemeral = value;
            }

            OnChanged();
        }
    }

    private byte[]? _nvmeControllerIdentifyData;

    /// <summary>
    /// Gets the NVMe controller identify data.
    /// </summary>
    public byte[]? NvmeControllerIdentifyData
    {
        get => _nvmeControllerIdentifyData;
        set
        {
            lock (WriteLock)
            {
                // This compares array references, not contents: assigning a new array with equal
                // bytes still notifies, and changing the bytes of the current array in place does
                // not.
                if (_nvmeControllerIdentifyData == value)
                    return;

                _nvmeControllerIdentifyData = value;
            }

            OnChanged();
        }
    }

    private byte[]? _acsIdentifyData;

    /// <summary>
    /// Gets the ATA (ACS) identify data.
    /// </summary>
    public byte[]? AcsIdentifyData
    {
        get => _acsIdentifyData;
        set
        {
            lock (WriteLock)
            {
                // This is a reference comparison; only assigning a different array instance counts
                // as a change.
                if (_acsIdentifyData == value)
                    return;

                _acsIdentifyData = value;
            }

            OnChanged();
        }
    }

    private string? _acsLastSuccessfulPassThroughMethod;

    /// <summary>
    /// Gets or sets the last successful ATA (ACS) pass-through method that was used.
    /// </summary>
    public string? AcsLastSuccessfulPassThroughMethod
    {
        get => _acsLastSuccessfulPassThroughMethod;
        set
        {
            lock (WriteLock)
            {
                // String equality here is by value, so assigning an equal string does not notify.
                if (_acsLastSuccessfulPassThroughMethod == value)
                    return;

                _acsLastSuccessfulPassThroughMethod = value;
            }

            OnChanged();
        }
    }

    /// <summary>
    /// Represents activities that can be performed on a block device.
    /// </summary>
    public enum Activities
    {
        Scanning,
        Pinging
    }

    /// <summary>
    /// Null means no activity is being performed on the device.
    /// </summary>
    private Activities? _activity;

    /// <summary>
    /// Gets or sets the current activity being performed on the block device.
    /// </summary>
    public Activities? Activity
    {
        get => _activity;
        set
        {
            lock (WriteLock)
            {
                // Nullable comparison: moving from null to a value, or from a value to null,
                // counts as a change.
                if (_activity == value)
                    return;

                _activity = value;
            }

            OnChanged();
        }
    }

    /// <summary>
    /// Represents the different types of buses that can be used for storage devices.
    /// </summary>
    public enum BusTypes
    {
        /// <summary>
        /// Other is the first member, so it is the default value of an unset bus type.
        /// </summary>
        Other,
        Nvme,
        Usb,
    }

    /// <summary>
    /// Linux-specific fields for the block device.
    /// </summary>
    /// <param name="ScsiGenericId">SCSI ANSI identifier.</param>
    /// <param name="SysFsPath">Sys filesystem path.</param>
    public record LinuxSpecificFields(string ScsiGenericId, string SysFsPath);

    /// <summary>
    /// Windows-specific fields for the block device.
    /// </summary>
    /// <param name="DriveIndex">SCSI drive index.</param>
    /// <param name="PnpDeviceId">PNP device ID.</param>
    public record WindowsSpecificFields(int DriveIndex, string PnpDeviceId);

    /// <summary>
    /// macOS-specific fields for the block device.
    /// </summary>
    /// <param name="BacksActiveMacOSDataVolume">Indicates whether the data volume backing macOS is using this device.</param>
    public record MacOSSpecificFields(bool BacksActiveMacOSDataVolume);

    /// <summary>
    /// USB identifiers for the block device.
    /// </summary>
    /// <param name="VendorId">Gets the USB vendor ID.</param>
    /// <param name="ProductId">Gets the USB product ID.</param>
    /// <param name="Revision">Gets the USB revision.</param>
    public record UsbIds(string VendorId, string ProductId, string Revision)
    {
        /// <inheritdoc />
        public override string ToString() => $"VID=0x{VendorId}, PID=0x{ProductId}, REV=0x{Revision}";
    }

    /// <inheritdoc />
    protected override string PersistentKey => DeviceKey.ToString("D");

    /// <summary>
    /// Gets the device key. 
    /// 
    /// String format: {PersistentKey}.DeviceKey
    /// JSON: "DeviceKey":"7e630a98-7e2c-4850-8c82-9c4d52db7d24"
    /// Valid data types to update the device when the value changes: BlockDeviceCache
    ///
    /// The device key is a globally unique identifier for the block device 
    /// and is used throughout the system to make sure we have matching device data.
    /// </summary>
    [JsonProperty]
    public Guid DeviceKey { get; private set; } = Guid.NewGuid();
}
