using System;
using BelviRo.OmniStore;
using Newtonsoft.Json;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner;

/// <summary>
/// Represents the settings for a block device, such as nickname, scan settings, and location information.
/// </summary>
[CloudSynchronizationRule(SynchronizationType = SynchronizationTypes.Auto)]
public class BlockDeviceSettingsInfo : CloudStorableChildInfo<BlockDeviceInfo>
{
    /// <summary>
    /// Schema version of the stored settings; SetDefaults raises it one step at a time.
    /// </summary>
    [JsonProperty] protected int Version { get; set; }

    /// <summary>
    /// Represents a device's SMART (Self-Monitoring, Analysis and Reporting Technology) warning ignore.
    /// </summary>
    public class SmartWarningIgnore
    {
        public enum IgnoreTypes
        {
            IgnoreAllValues,
            IgnoreCurrentValue,
            IgnoreThreshold,
        }

        public int AttributeId { get; set; }

        public string WarningValue { get; set; } = string.Empty;

        /// <summary>
        /// The type of ignore.
        /// </summary>
        public IgnoreTypes IgnoreType { get; set; }

        /// <summary>
        /// At the point of ignore, the threshold value that existed. We will ignore the warning on this threshold value or lower (thresholds are only used by older drives for attributes whose raw values we don't support).
        /// </summary>
        public byte ThresholdValue { get; set; } = 0xFF;
    }

    private string? _nameAlias;

    /// <summary>
    /// Gets or sets the nickname for the block device.
    /// </summary>
    public string? NameAlias
    {
        get => _nameAlias;
        set
        {
            lock (WriteLock)
            {
                if (_nameAlias == value)
                    return;

                _nameAlias = value;
            }

            OnChanged();
        }
    }

    private bool _neverAutoScanSurface;

    /// <summary>
    /// Gets or sets a value indicating whether the block device should never be automatically surface scanned.
    /// </summary>
    public bool NeverAutoScanSurface
    {
        get => _neverAutoScanSurface;
        set
        {
            lock (WriteLock)
            {
                if (_neverAutoScanSurface == value)
                    return;

                _neverAutoScanSurface = value;
            }

            OnChanged();
        }
    }

    private bool _neverScanFilesystems;

    /// <summary>
    /// Gets or sets a value indicating whether the block device should never be scanned when its drive letters are mounted.
    /// </summary>
    public bool NeverScanFilesystems
    {
        get => _neverScanFilesystems;
        set
        {
            lock (WriteLock)
            {
                if (_neverScanFilesystems == value)
                    return;

                _neverScanFilesystems = value;
            }

            OnChanged();
        }
    }

    private TimeSpan? _recheckInterval;

    /// <summary>
    /// Gets or sets the recheck interval for the block device.
    /// This is the interval at which the block device should be rechecked for performance, issues, etc.
    /// </summary>
    public TimeSpan? RecheckInterval
    {
        get => _recheckInterval;
        set
        {
            lock (WriteLock)
            {
                if (_recheckInterval == value)
                    return;

                _recheckInterval = value;
            }

            OnChanged();
        }
    }

    private bool? _incursSeekPenalty;

    /// <summary>
    /// Gets or sets a value indicating whether the device incurs a seek penalty (i.e., HDD vs SSD).
    /// Use BlockDeviceInfo.GetIncursSeekPenalty() extension method instead.
    /// </summary>
    [Obsolete("Use BlockDeviceInfo.GetIncursSeekPenalty() extension method instead.")]
    public bool? IncursSeekPenalty
    {
        get => _incursSeekPenalty;
        set
        {
            lock (WriteLock)
            {
                if (_incursSeekPenalty == value)
                    return;

                _incursSeekPenalty = value;
            }

            OnChanged();
        }
    }

    private string? _locationCase;

    /// <summary>
    /// Gets or sets the physical case location of the block device.
    /// </summary>
    public string? LocationCase
    {
        get => _locationCase;
        set
        {
            lock (WriteLock)
            {
                if (_locationCase == value)
                    return;

                _locationCase = value;
            }

            OnChanged();
        }
    }

    private string? _locationBay;

    /// <summary>
    /// Gets or sets the physical case bay location of the block device.
    /// </summary>
    public string? LocationBay
    {
        get => _locationBay;
        set
        {
            lock (WriteLock)
            {
                if (_locationBay == value)
                    return;

                _locationBay = value;
            }

            OnChanged();
        }
    }

    private double? _temperatureOverrideC;

    /// <summary>
    /// Gets or sets the temperature override for the block device.
    /// </summary>
    public double? TemperatureOverrideC
    {
        get => _temperatureOverrideC;
        set
        {
            lock (WriteLock)
            {
                if (_temperatureOverrideC == value)
                    return;

                _temperatureOverrideC = value;
            }

            OnChanged();
        }
    }

    private SmartWarningIgnore[] _smartWarningIgnores = Array.Empty<SmartWarningIgnore>();

    /// <summary>
    /// Gets or sets device's SMART warning ignores.
    /// </summary>
    public SmartWarningIgnore[] SmartWarningIgnores
    {
        get => _smartWarningIgnores;
        set
        {
            lock (WriteLock)
            {
                // Only a different array instance counts as a change; editing elements in place is
                // not notified.
                if (_smartWarningIgnores == value)
                    return;

                _smartWarningIgnores = value;
            }

            OnChanged();
        }
    }

    /// <inheritdoc />
    protected override string PersistentKey => GetType().GetPartialAssemblyQualifiedName()!;

    /// <inheritdoc />
    public override void SetDefaults(Store store)
    {
        base.SetDefaults(store);

        // Kept so a single notification can be raised only if a migration step ran.
        int origVersion = Version;

        // Each block applies the defaults added at that version. A stored version of 3 skips
        // blocks 1 to 3 and runs 4 and 5, ending at 5. Any new step must go after the last block
        // so older data gets every step in order.
        int minVersion = 1;
        if (Version < minVersion)
        {
            #region 1

            RecheckInterval = null;
            NeverAutoScanSurface = false;

            Version = minVersion;

            #endregion
        }

        minVersion++;
        if (Version < minVersion)
        {
            #region 2

            IncursSeekPenalty = null;

            Version = minVersion;

            #endregion
        }

        minVersion++;
        if (Version < minVersion)
        {
            #region 3

            // Three nullable strings are reset together at this version.
            NameAlias = null!;
            LocationCase = null!;
            LocationBay = null!;

            Version = minVersion;

            #endregion
        }

        minVersion++;
        if (Version < minVersion)
        {
            #region 4

            TemperatureOverrideC = null;

            Version = minVersion;

            #endregion
        }

        minVersion++;
        if (Version < minVersion)
        {
            #region 5

            SmartWarningIgnores = Array.Empty<SmartWarningIgnore>();

            Version = minVersion;

            #endregion
        }

        // This leaves minVersion one past the last step, ready for a sixth block.
        minVersion++;
        // The property setters already notify on their own; this also reports a change when only
        // the version moved.
        if (Version != origVersion)
            OnChanged();
    }

    /// <summary>
    /// Updates the current settings object with values from another settings object.
    /// </summary>
    /// <param name="settings">The source settings object.</param>
    public void UpdateWith(BlockDeviceSettingsInfo settings)
    {
        // SmartWarningIgnores and Version are not copied, so the target keeps its own values for
        // both.
        NameAlias = settings.NameAlias;
        NeverAutoScanSurface = settings.NeverAutoScanSurface;
        NeverScanFilesystems = settings.NeverScanFilesystems;
        RecheckInterval = settings.RecheckInterval;
        IncursSeekPenalty = settings.IncursSeekPenalty;
        LocationCase = settings.LocationCase;
        LocationBay = settings.LocationBay;
        TemperatureOverrideC = settings.TemperatureOverrideC;
    }
}
