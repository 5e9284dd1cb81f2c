/*
 * Exposes one block device from the object store as display-ready values: scan status and progress
 * text, readable and unreadable sector ranges, size, temperature, health visibility flags,
 * controller, volumes and physical location. Almost every getter holds the store's lock context,
 * returns a fallback value when IsEmpty is set, and then looks up the device's child objects
 * (scan, check, settings, health, metrics, volumes) through Store on each read instead of caching
 * them. The constructor pairs store object types with the names of the properties computed from
 * them, so changes to those objects can be reported against the right properties. Three repeatable
 * actions raise LastScanned and LastScannedText again on minute, hour and day intervals, so the
 * relative "last scanned" text keeps aging. Dispose releases those actions.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using BelviRo;
using BelviRo.Actions;
using BelviRo.DataInfo;
using BelviRo.Extensions;
using BelviRo.OmniStore;
using Microsoft.Win32;
using TeldeTo.Cloud.ClientLibrary;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Extensions;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner
{
    /// <summary>
    /// Getters check IsEmpty before touching Item. When it is set they return a neutral value such
    /// as null, false, 0, "E", "na" or an empty array.
    /// </summary>
    public class BlockDeviceDataInfo : BaseSpecificItemDataInfo<BlockDeviceInfo>
    {
        /// <summary>
        /// Cached status object, built on the first read of Status and reused afterwards. Nothing
        /// in this class resets it.
        /// </summary>
        BlockDeviceStatusDataInfo _statusValue;

        /// <summary>
        /// Actions that raise the last-scanned properties again. LastScannedText picks which one to
        /// schedule from how old the oldest readable block is, and Dispose releases all three.
        /// </summary>
        readonly RepeatableAction _updateLastScannedMinute;
        readonly RepeatableAction _updateLastScannedHour;
        readonly RepeatableAction _updateLastScannedDay;

        /// <summary>
        /// Looked up again on every access. Getters that need it more than once copy it into a
        /// local first, so all their checks see the same object.
        /// </summary>
        BlockDeviceScanInfo ScanInfo
        {
            get { return Store.GetFirstObject<BlockDeviceScanInfo>(Item); }
        }

        BlockDeviceCheckInfo CheckInfo
        {
            get { return Store.GetFirstObject<BlockDeviceCheckInfo>(Item); }
        }

        BlockDeviceSettingsInfo DeviceSettingsInfo
        {
            get { return Store.GetFirstObject<BlockDeviceSettingsInfo>(Item); }
        }

        /// <summary>
        /// Unlike the other lookups, this one passes no parent object. It reads store-wide settings
        /// rather than settings attached to this device.
        /// </summary>
        SettingsInfo SettingsInfo
        {
            get { return Store.GetFirstObject<SettingsInfo>(); }
        }

        public string PersistentKey
        {
            get
            {
                // The using declaration keeps the lock context until the getter returns, covering
                // both the IsEmpty check and the key lookup.
                using var _ = Store.UsingLockContext();

                // With no item, a fresh random GUID is returned, so two reads of an empty instance
                // give different keys. "D" formats it as 32 hex digits in hyphenated groups.
                if (IsEmpty)
                    return Guid.NewGuid().ToString("D");

                return Item.GetPersistentKey();
            }
        }

        public string CloudPersistentKey
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return Guid.NewGuid().ToString("D");

                return Item.GetCloudPersistentKey();
            }
        }

        public string MetricsCloudObjectId
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return Guid.Empty.ToString();

                // Only the first MetricsInfo child is used. When there is none, the same fallback
                // as the empty case is returned.
                var deviceMetrics = Store.GetObjects<MetricsInfo>(Item).FirstOrDefault();
                if (deviceMetrics == null)
                    return Guid.Empty.ToString();

                // The metrics object resolves its cloud object id relative to this device item.
                var cloudObjectId = deviceMetrics.GetCloudObjectId(Item);

                return cloudObjectId.ToString();
            }
        }

        public string DeviceId
        {
            get
            {
                if (IsEmpty)
                    return null;

                return Item.Id;
            }
        }

        public string DeviceIdSort
        {
            get
            {
                if (IsEmpty)
                    return null;

                return Item.GetIdSort();
            }
        }

        public string Caption
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                return Item.GetHumanName(Store);
            }
        }

        public string ScanStatus
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                var scanInfo = ScanInfo;
                if (scanInfo == null)
                    return null;

                // The status is cast to long for ToHumanEnum, which turns the ScanStatuses value
                // into display text.
                return BelviRo.Str.ToHumanEnum<BlockDeviceScanInfo.ScanStatuses>((long)scanInfo.ScanStatus);
            }
        }

        public bool IsScanningOrWaiting
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                var scanInfo = ScanInfo;
                if (scanInfo == null)
                    return false;

                return scanInfo.IsScanningOrWaiting;
            }
        }

        public bool IsStoppingScan
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                var scanInfo = ScanInfo;
                if (scanInfo == null)
                    return false;

                return (scanInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Stopping);
            }
        }

        public bool HasReadable
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                var checkInfo = CheckInfo;
                if (checkInfo == null)
                    return false;

                // True when the check ranges hold any readable bytes. A range set with no readable
                // part has size 0 and gives false.
                return checkInfo.Ranges.OfCondition(BlockDeviceRange.Conditions.Readable).Size > 0;
            }
        }

        public bool HasUnreadable
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                var checkInfo = CheckInfo;
                if (checkInfo == null)
                    return false;

                // Same test as HasReadable, for unreadable ranges. A device can report both at
                // once.
                return checkInfo.Ranges.OfCondition(BlockDeviceRange.Conditions.Unreadable).Size > 0;
            }
        }

        public string Size
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                // Size comes from the DeviceIdInfo the item resolves, not from the item itself.
                // When that object is missing, this getter and SizeSort return null and SizeValue
                // returns 0.
                var deviceId = Item.GetDeviceId(Store);
                if (deviceId == null)
                    return null;

                return deviceId.Size.ToHumanSize(true);
            }
        }

        public string SizeSort
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                var deviceId = Item.GetDeviceId(Store);
                if (deviceId == null)
                    return null;

                // Zero-padding to 20 digits, enough for any ulong, makes text order match numeric
                // order. For example, 500107862016 becomes 00000000500107862016 and sorts before
                // 00000001000204886016.
                return deviceId.Size.ToString("D20");
            }
        }

        public ulong SizeValue
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return 0;

                var deviceId = Item.GetDeviceId(Store);
                if (deviceId == null)
                    return 0;

                return deviceId.Size;
            }
        }

        public string SerialNumber
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                var deviceId = Item.GetDeviceId(Store);
                if (deviceId == null)
                    return null;

                return deviceId.SerialNumber;
            }
        }

        public BlockDeviceStatusDataInfo Status
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // Created on the first read whether or not the item is empty, then kept for later
                // reads. The check and the assignment both happen inside the lock context.
                return _statusValue ?? (_statusValue = (new BlockDeviceStatusDataInfo(Store, Item, true)));
            }
        }

        public TimeSpan? LastScanned
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                var scanInfo = ScanInfo;
                var checkInfo = CheckInfo;

                // Both the scan and check objects must exist. Missing either one means there is no
                // elapsed time to report.
                if ((scanInfo == null) || (checkInfo == null))
                    return null;

                // While a scan is running, the elapsed time is withheld so the scan status is
                // shown instead.
                if (
                    scanInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Scanning
                    || scanInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.ScanningThrottling
                    )
                    return null;

                // DateTime.MaxValue is treated here as "no readable timestamp". Any earlier value
                // gives the time elapsed since then; an oldest block read 3 days ago yields about
                // 3 days.
                var oldest = checkInfo.OldestReadableUtc();
                if (oldest < DateTime.MaxValue)
                    return DateTime.UtcNow - oldest;

                return null;
            }
        }

        public string LastScannedText
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                var scanInfo = ScanInfo;
                var checkInfo = CheckInfo;

                if ((scanInfo == null) || (checkInfo == null))
                    return null;

                if ((scanInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Scanning) || (scanInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.ScanningThrottling))
                    // When the disk is being scanned, we show the scan status, not "last scan date".
                    return null;

                // As in LastScanned, DateTime.MaxValue counts as no timestamp and falls through to
                // "Never".
                var oldest = checkInfo.OldestReadableUtc();
                if (oldest < DateTime.MaxValue)
                {
                    var timeSinceLastScan = (DateTime.UtcNow - oldest);
                    // Buckets are based on elapsed time, not calendar date. 30 seconds gives "Just
                    // now"; 5 hours gives "Today" even if that was before midnight; 3 days gives
                    // the human timespan followed by "ago".
                    if (timeSinceLastScan < TimeSpan.FromMinutes(1))
                    {
                        // Schedules the one-minute action so both properties are raised again and
                        // the text can move on from "Just now".
                        _updateLastScannedMinute.CallDelayed();
                        return "Just now";
                    }
                    else if (timeSinceLastScan < TimeSpan.FromDays(1))
                    {
                        // The hourly action lets "Today" be re-evaluated until the elapsed time
                        // passes one day and the day-based text applies.
                        _updateLastScannedHour.CallDelayed();
                        return "Today";
                    }
                    else
                    {
                        // Day-based texts change slowly, so the daily action is used to refresh
                        // them.
                        _updateLastScannedDay.CallDelayed();
                        return $"{(timeSinceLastScan).ToHumanTimespan()} ago";
                    }
                }

                // Reached when the scan and check objects exist but no readable timestamp is
                // known.
                return "Never";
            }
        }

        public string LastScannedSort
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // Fallbacks use DateTime.MinValue so devices with no scan sort as oldest. The "s"
                // format (yyyy-MM-ddTHH:mm:ss) sorts correctly as plain text, for example
                // 0001-01-01T00:00:00.
                if (IsEmpty)
                    return DateTime.MinValue.ToString("s");

                var scanInfo = ScanInfo;
                var checkInfo = CheckInfo;

                if ((scanInfo == null) || (checkInfo == null))
                    return DateTime.MinValue.ToString("s");

                // A device that is being scanned sorts as if it had been scanned right now.
                if ((scanInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Scanning) || (scanInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.ScanningThrottling))
                    return (DateTime.UtcNow).ToString("s");

                if (checkInfo.OldestReadableUtc() < DateTime.MaxValue)
                    return checkInfo.OldestReadableUtc().ToString("s");

                return DateTime.MinValue.ToString("s");
            }
        }

        public string StatusImageName
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return "na";

                // Bad and WarningCritical share the critical image, and Warning and Hot share the
                // warning image. The default label sits with Unknown, so any other value also maps
                // to "na".
                switch (Status.Condition)
                {
                    case BlockDeviceStatusDataInfo.OverallConditions.Bad:
                    case BlockDeviceStatusDataInfo.OverallConditions.WarningCritical:
                        return "critical";
                    case BlockDeviceStatusDataInfo.OverallConditions.Warning:
                    case BlockDeviceStatusDataInfo.OverallConditions.Hot:
                        return "warning";
                    case BlockDeviceStatusDataInfo.OverallConditions.Good:
                        return "good";
                    case BlockDeviceStatusDataInfo.OverallConditions.Progress:
                        return "working";
                    default:
                    case BlockDeviceStatusDataInfo.OverallConditions.Unknown:
                        return "na";
                }
            }
        }

        public string StatusShortText
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                // A set activity other than Scanning replaces the status text: Pinging is shown as
                // "Pinging" and any other activity as its enum name. No activity, or Scanning,
                // falls through to Status.ShortText.
                if ((Item.Activity.HasValue) && (Item.Activity != BlockDeviceInfo.Activities.Scanning))
                    return (
                        (Item.Activity == BlockDeviceInfo.Activities.Pinging)
                        ? "Pinging" : Item.Activity.ToString()
                        );

                return Status.ShortText;
            }
        }

        /// <summary>
        /// Runs the full Temperature lookup on every read.
        /// </summary>
        public bool HasTemperature => Temperature != null;

        public double? Temperature
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                // A temperature is returned when either an NvmeHealthInfo or a SmartHealthInfo
                // child has a reading. If both are missing, the result is null.
                var nvmeHealthInfo = Store.GetFirstObject<NvmeHealthInfo>(Item);
                var smartHealthInfo = Store.GetFirstObject<SmartHealthInfo>(Item);
                if (nvmeHealthInfo == null && smartHealthInfo == null)
                    return null;

                // Meanings are looked up under the SMART object, not the device, and only when
                // SMART data exists.
                var smartMeanings = smartHealthInfo != null ? Store.GetFirstObject<SmartMeaningsInfo>(smartHealthInfo) : null;
                var settings = Store.GetFirstObject<BlockDeviceSettingsInfo>(Item);

                var smartTemp = smartHealthInfo?.GetTemperatureC(smartMeanings, settings);
                var nvmeTemp = nvmeHealthInfo?.TemperatureC;

                // A SMART reading wins over an NVMe reading when both exist. The NVMe value is
                // used only when SMART gives none.
                if (smartTemp is not null)
                    return smartTemp.Value;

                if (nvmeTemp is not null)
                    return nvmeTemp.Value;

                return null;
            }
        }

        public string TemperatureTextKey
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // Joining text and colour with "~" gives one value that changes when either part
                // changes, for example "<text>~BrushOnBackgroundCritical".
                return TemperatureText + "~" + TemperatureColorName;
            }
        }

        public string TemperatureText
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // For an empty item, both the text and the sort key return "E".
                if (IsEmpty)
                    return "E";

                return Temperature.ToTemperatureText();
            }
        }

        public string TemperatureSort
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return "E";

                var temperature = Temperature;

                // Devices without a reading sort as short.MinValue, formatted "-32768.00000". A
                // reading of 42.5 becomes "00042.50000"; the five integer digits let positive
                // readings sort as text.
                if (temperature is null)
                    return short.MinValue.ToString("00000.00000");

                return temperature.Value.ToString("00000.00000");
            }
        }

        public string TemperatureColorName
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return "BrushOnBackground";

                // Hot is checked before warm, so a device that is both gets the critical brush.
                if (IsHot)
                    return "BrushOnBackgroundCritical";

                if (IsWarm)
                    return "BrushOnBackgroundWarning";

                return "BrushOnBackground";
            }
        }

        public bool IsHot
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                // IsHot and IsWarm differ only in the second argument passed to Item.IsHot, 0
                // versus 2. Each reads the Result flag of the returned object.
                return Item.IsHot(Store, 0).Result;
            }
        }

        public bool IsWarm
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                return Item.IsHot(Store, 2).Result;
            }
        }

        public double? WarningTemperatureC
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                // The thresholds come from an IsHot call with argument 2, the same call IsWarm
                // makes. MaximumTemperatureC below reads the other threshold from that result.
                return Item.IsHot(Store, 2).WarningTemperatureC;
            }
        }

        public double? MaximumTemperatureC
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                return Item.IsHot(Store, 2).MaximumTemperatureC;
            }
        }

        public string AgeText
        {
            get
            {
                // Returns an empty string rather than null when no power-on time is known. Age is
                // the power-on time in milliseconds.
                var age = Age;
                if (age == null)
                    return "";
                // Age is in milliseconds and is converted back to a TimeSpan, shown as years and days
                // without a time part.
                return TimeSpan.FromMilliseconds((double)age).ToHumanTimespan(BelviRo.Extensions.Str.TimespanForms.NoTime);
            }
        }

        public double? Age
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                // A missing power-on time gives null through the null-conditional operator.
                var ageTimeSpan = Item.GetPowerOnTime(Store);

                var ageValue = ageTimeSpan?.TotalMilliseconds;

                return ageValue;
            }
        }

        public string? PowerStateText
        {
            get
            {
                return null;
            }
        }

        public bool IsPinging
        {
            get
            {
                return false;
            }
        }

        public string? PingText
        {
            get
            {
                return null;
            }
        }

        public string? PingSort
        {
            get
            {
                return null;
            }
        }

        public string? PingTextColor
        {
            get
            {
                return null;
            }
        }

        public bool IsBurstTesting
        {
            get
            {
                return false;
            }
        }

        public DateTime? BurstTestStartedOnUtc
        {
            get
            {
                return null;
            }
        }

        public int BurstTestErrorCount
        {
            get
            {
                return 0;
            }
        }

        public string? BurstTestRunningTimeText
        {
            get
            {
                return null;
            }
        }

        public string? ControllerId
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                // The controller is the item's parent ControllerInfo. With no parent, both
                // controller getters return null.
                var controller = Store.GetParent<ControllerInfo>(Item);
                if (controller != null)
                    return controller.Id;

                return null;
            }
        }

        public string? ControllerName
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                var controller = Store.GetParent<ControllerInfo>(Item);
                if (controller != null)
                    return controller.Name;

                return null;
            }
        }

        public string? ControllerKey
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // Null parts concatenate as empty strings, so a device with no controller gives
                // "~".
                return (ControllerName + "~" + ControllerId);
            }
        }

        public IEnumerable<BlockDeviceRange> Ranges
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // An empty array, never null, is returned when the item is empty or either the
                // check or the scan object is missing.
                if (IsEmpty)
                    return Array.Empty<BlockDeviceRange>();

                var checkInfo = CheckInfo;
                var scanInfo = ScanInfo;

                if ((checkInfo != null) && (scanInfo != null))
                {
                    // The merge starts from a CloneMe of the check ranges. Union's return value is
                    // not used, so the result depends on Union's effect on that set, not on
                    // checkInfo.Ranges itself.
                    var ranges = checkInfo.Ranges.CloneMe();

                    // Scan ranges are merged into the result second.
                    ranges.Union(scanInfo.Ranges);

                    // Unreadable check ranges are merged last, after the scan ranges, so they are
                    // the final layer applied to the result.
                    var unreadables = checkInfo.Ranges.OfCondition(BlockDeviceRange.Conditions.Unreadable).CloneMe();

                    ranges.Union(unreadables);

                    return ranges.Values;
                }

                return Array.Empty<BlockDeviceRange>();
            }
        }

        public long SectorCountLong
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return 0;

                var deviceId = Item.GetDeviceId(Store);
                if (deviceId == null)
                    return 0;

                // Rounds up so a partial last block counts as a sector. For example, 1,000,000,001
                // bytes at 512 per block is 1,953,125 whole blocks plus 1 byte, giving 1,953,126.
                ulong count = deviceId.Size / Item.LogicalBlockSize;
                if (deviceId.Size % Item.LogicalBlockSize != 0)
                    count++;

                // Counts above long.MaxValue are clamped, so the cast cannot turn them negative.
                return (long)(count > long.MaxValue ? long.MaxValue : count);
            }
        }

        public long BytesPerSector
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // 512 is the fallback block size when there is no item.
                if (IsEmpty)
                    return 512;
                return Item.LogicalBlockSize;
            }
        }

        public double SectorTimeFadeDays
        {
            get
            {
                using var _ = Store.UsingLockContext();

                var settingsInfo = SettingsInfo;
                var deviceSettings = DeviceSettingsInfo;

                // 30 days is used when either the device settings or the global settings are
                // missing, and again below when no interval resolves.
                if ((deviceSettings == null) || (settingsInfo == null))
                    return 30;

                // A per-device RecheckInterval takes priority; for 36 hours this returns 1.5.
                if (deviceSettings.RecheckInterval is { } recheckInterval)
                    return recheckInterval.TotalDays;

                // Otherwise the global settings resolve an interval for this device from its
                // settings.
                var deviceInterval = settingsInfo.GetRecheckInterval(Item, deviceSettings);

                return (deviceInterval != null ? deviceInterval.Value.TotalDays : 30);
            }
        }

        public IEnumerable<VolumeDataInfo> Volumes
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return Array.Empty<VolumeDataInfo>();

                // ToArray materialises the list while the lock context is still held. A lazy query
                // would run the store lookups after the getter returned and the context was
                // released.
                return Store.GetObjects<VolumeInfo>(Item)
                    .OrderBy(v => v.OrderIndex)
                    .Select(v => VolumeDataInfo.Create(Store, v))
                    .ToArray();
            }
        }

        /// <summary>
        /// This and the following flags each build Volumes again, including a new wrapper per
        /// volume.
        /// </summary>
        public bool VolumeHealthVisibility
        {
            get { return Volumes.Any(); }
        }

        public bool IsEnabledMarkAllDamagedVolumesUnchecked
        {
            // Enabled only when some volume is reported Unhealthy. Volumes with no health status
            // do not count.
            get { return Volumes.Any(v => v.Item.HealthStatus?.HealthStatus == VolumeInfo.HealthStatuses.Unhealthy); }
        }

        public bool IsEnabledMarkAllVolumesGood
        {
            get { return Volumes.Any(); }
        }

        public bool IsEnabledMarkAllVolumesUnchecked
        {
            // Enabled when any volume carries a health status at all, whatever its value.
            get { return Volumes.Any(v => v.Item.HealthStatus != null); }
        }

        public object IdentifyInfo
        {
            get { return null; }
        }

        public NvmeHealthDataInfo NvmeHealth
        {
            get
            {
                // A new wrapper is created on every read, unlike the cached Status.
                return new NvmeHealthDataInfo(Store, Item, this);
            }
        }

        public bool NvmeHealthVisibility
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                var nvmeHealth = Store.GetFirstObject<NvmeHealthInfo>(Item);
                // Visible only when an NVMe object exists and its HealthInfo is set.
                if (nvmeHealth?.HealthInfo == null)
                    return false;

                return true;
            }
        }

        public bool NvmeHideWarningsVisibility
        {
            get
            {
                using var _ = Store.UsingLockContext();

                var nvmeHealth = Store.GetFirstObject<NvmeHealthInfo>(Item);
                if (nvmeHealth == null)
                    return false;

                // Returns false when every Critical or Warning attribute is ignored, including
                // when there are none, since All over an empty sequence is true. A single such
                // attribute that is not ignored makes it true.
                if (nvmeHealth.GetAttributes(Store).Where(a => a.HealthCondition is NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Critical or NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Warning).All(a => a.IsIgnored(Store)))
                    return false;
                return true;
            }
        }

        public bool NvmeShowWarningsVisibility
        {
            get
            {
                using var _ = Store.UsingLockContext();

                var nvmeHealth = Store.GetFirstObject<NvmeHealthInfo>(Item);
                if (nvmeHealth == null)
                    return false;

                // True as soon as one Critical or Warning attribute is ignored. Show and hide can
                // both be true when some warnings are ignored and others are not.
                if (nvmeHealth.GetAttributes(Store).Where(a => a.HealthCondition is NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Critical or NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Warning).Any(a => a.IsIgnored(Store)))
                    return true;
                return false;
            }
        }

        public SmartHealthDataInfo SmartHealth
        {
            get
            {
                return new SmartHealthDataInfo(Store, Item, this);
            }
        }

        public bool SmartVisibility
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                var smartHealth = Store.GetFirstObject<SmartHealthInfo>(Item);
                if (smartHealth == null)
                    return false;

                // A SMART object alone is not enough; its IsAvailable flag decides.
                return smartHealth.IsAvailable;
            }
        }

        public bool SmartShowWarningsVisibility
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                var deviceSettings = DeviceSettingsInfo;
                if (deviceSettings == null)
                    return false;

                // Shown when the device settings hold at least one ignored SMART warning. A null
                // or empty list gives false through the null-conditional comparison.
                if (deviceSettings?.SmartWarningIgnores?.Length > 0)
                    return true;
                return false;
            }
        }

        public bool SmartHideWarningsVisibility
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                var deviceSettings = DeviceSettingsInfo;
                if (deviceSettings == null)
                    return false;

                var smartHealth = Store.GetFirstObject<SmartHealthInfo>(Item);
                if (smartHealth == null)
                    return false;

                var smartMeanings = Store.GetFirstObject<SmartMeaningsInfo>(smartHealth);
                // Comparing with == true treats a null result from either check as false. Either a
                // warning or a past-threshold advisory is enough to show the control.
                if (smartHealth.HasWarning(smartMeanings, deviceSettings) == true || smartHealth.IsPastThresholdAdvisory(smartMeanings, deviceSettings) == true)
                    return true;

                return false;
            }
        }

        public bool DiskControlVisibility
        {
            get
            {
                return false;
            }
        }

        public bool DiskSettingsVisibility
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                // Ephemeral devices hide their settings section; DiskIdCloudVisibility applies the
                // same rule to the cloud id.
                return !Item.Ephemeral;
            }
        }

        public bool DiskIdCloudVisibility
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return false;

                return !Item.Ephemeral;
            }
        }

        public string DiskIdCloudDescription
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return "Synchronizing with your TeldeTo Cloud account.";

                // The description ends with the item's DeviceKey on a new line.
                return "Synchronizing with other devices connected to your TeldeTo Cloud account." + Environment.NewLine + "Unique cloud disk ID: " + Item.DeviceKey.ToString();
            }
        }

        public string ScanDetails
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                var scanInfo = ScanInfo;
                var checkInfo = CheckInfo;
                if ((scanInfo == null) || (checkInfo == null))
                    return null;

                // Progress is shown with two decimals, so 37.5 gives "Scanning 37.50%...". A file
                // system pass replaces the percentage in both scanning states.
                switch (scanInfo.ScanStatus)
                {
                    case BlockDeviceScanInfo.ScanStatuses.Scanning:
                        if (scanInfo.IsScanningFileSystem)
                            return "Scanning file system...";

                        return $"Scanning {scanInfo.PercentComplete:F2}%...";
                    case BlockDeviceScanInfo.ScanStatuses.ScanningThrottling:
                        if (scanInfo.IsScanningFileSystem)
                            return "Scanning file system...";

                        return $"Scanning (throttling) {scanInfo.PercentComplete:F2}%...";
                    case BlockDeviceScanInfo.ScanStatuses.NotScanning:
                        // With no readable timestamp, an empty string is returned. Like a null
                        // result, this makes ScanDetailsVisibility false.
                        if (checkInfo.OldestReadableUtc() == DateTime.MaxValue)
                            return "";

                        // The oldest scanned block time is formatted through
                        // ToLocalStringWithTzUtc.
                        return "Oldest scanned block " + checkInfo.OldestReadableUtc().ToLocalStringWithTzUtc() + ".";
                    case BlockDeviceScanInfo.ScanStatuses.Waiting:
                        return "Waiting to scan.";
                    case BlockDeviceScanInfo.ScanStatuses.Measuring:
                        return "Measuring performance...";
                    case BlockDeviceScanInfo.ScanStatuses.SuspendedBusSaturated:
                        return "Scan suspended. Bus saturated.";
                    case BlockDeviceScanInfo.ScanStatuses.SuspendedThrashing:
                        return "Scan suspended. Disk access.";
                    case BlockDeviceScanInfo.ScanStatuses.SuspendedTooHot:
                        return "Scan suspended. Disk too hot.";
                    case BlockDeviceScanInfo.ScanStatuses.Suspended:
                        return "Scan suspended.";
                    // Any status not listed yields null.
                    default:
                        return null;
                }
            }
        }

        public bool ScanDetailsVisibility
        {
            // Runs the whole ScanDetails computation again; null and empty both hide the details.
            get { return !string.IsNullOrEmpty(ScanDetails); }
        }

        public string Case
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // Case and Bay test IsInStore on the item instead of IsEmpty before reading the
                // device settings. A missing settings object gives null.
                if (!Store.IsInStore(Item))
                    return null;

                return DeviceSettingsInfo?.LocationCase;
            }
        }

        public string Bay
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (!Store.IsInStore(Item))
                    return null;

                return DeviceSettingsInfo?.LocationBay;
            }
        }

        public string Location
        {
            get
            {
                using var _ = Store.UsingLockContext();

                if (IsEmpty)
                    return null;

                var settings = DeviceSettingsInfo;
                if (settings == null)
                    return null;

                var ret = "";

                // Gives "Case A, Bay 3" when both parts are set, "Case A" or "Bay 3" when only one
                // is, and an empty string when neither is. Null means there is no settings object.
                if (!string.IsNullOrEmpty(settings.LocationCase))
                    ret += "Case " + settings.LocationCase;
                if (!string.IsNullOrEmpty(settings.LocationBay))
                {
                    if (!string.IsNullOrEmpty(ret))
                        ret += ", ";
                    ret += "Bay " + settings.LocationBay;
                }

                return ret.Trim();
            }
        }

        public BlockDeviceDetailsDataInfo Details
        {
            get { return new BlockDeviceDetailsDataInfo(Store, Item); }
        }

        public BlockDeviceToolsDataInfo Tools
        {
            get { return new BlockDeviceToolsDataInfo(Store, Item); }
        }

        /// <summary>
        /// Used only form UI purposes only, not for comparisons.
        /// </summary>
        public BlockDeviceInfo.Activities? Activity
        {
            get
            {
                using var _ = Store.UsingLockContext();

                // Null for an empty item, otherwise the item's current activity.
                return IsEmpty ? null : Item.Activity;
            }
        }

        public BlockDeviceDataInfo(Store store, BlockDeviceInfo specificItem)
            : base(store, specificItem)
        {
            // Each registration passes a store object type with a list of this class's property
            // names. The lists follow what the getters read: these three controller properties all
            // use GetParent<ControllerInfo>. A getter that starts reading another type belongs in
            // that type's list.
            RegisterParentWatchType<ControllerInfo>(
                nameof(ControllerName),
                nameof(ControllerId),
                nameof(ControllerKey)
                );

            // Properties listed here are raised when the item itself changes.
            RegisterWatchSelf(
                nameof(DeviceId),
                nameof(DeviceIdSort),
                nameof(Size),
                nameof(SizeSort),
                nameof(SizeValue),
                nameof(ScanStatus),
                nameof(IsScanningOrWaiting),
                nameof(IsStoppingScan),
                nameof(HasReadable),
                nameof(HasUnreadable),
                nameof(Caption),
                nameof(Status),
                nameof(LastScanned),
                nameof(LastScannedText),
                nameof(ControllerName),
                nameof(ControllerId),
                nameof(ControllerKey),
                nameof(SectorCountLong),
                nameof(BytesPerSector),
                nameof(DiskIdCloudDescription),
                nameof(DiskIdCloudVisibility),
                nameof(DiskSettingsVisibility),
                nameof(Activity),
                nameof(StatusShortText),
                nameof(StatusImageName)
                );

            // Size, SizeSort, SizeValue, SectorCountLong and SerialNumber all read the item's
            // DeviceIdInfo.
            RegisterWatchType<DeviceIdInfo>(
                nameof(Size),
                nameof(SizeSort),
                nameof(SizeValue),
                nameof(SectorCountLong),
                nameof(SerialNumber)
                );

            // Besides the scan-state properties, this list carries Volumes and the volume flags.
            RegisterChildWatchType<BlockDeviceScanInfo>(
                nameof(ScanStatus),
                nameof(IsScanningOrWaiting),
                nameof(IsStoppingScan),
                nameof(HasReadable),
                nameof(HasUnreadable),
                nameof(LastScanned),
                nameof(LastScannedText),
                nameof(LastScannedSort),
                nameof(StatusShortText),
                nameof(StatusImageName),
                nameof(Ranges),
                nameof(ScanDetails),
                nameof(ScanDetailsVisibility),
                nameof(Volumes),
                nameof(VolumeHealthVisibility),
                nameof(IsEnabledMarkAllDamagedVolumesUnchecked),
                nameof(IsEnabledMarkAllVolumesGood),
                nameof(IsEnabledMarkAllVolumesUnchecked)
                );

            RegisterChildWatchType<BlockDeviceCheckInfo>(
                nameof(LastScanned),
                nameof(LastScannedText),
                nameof(LastScannedSort),
                nameof(StatusShortText),
                nameof(StatusImageName),
                nameof(Ranges),
                nameof(ScanDetails),
                nameof(ScanDetailsVisibility),
                nameof(HasReadable),
                nameof(HasUnreadable)
                );

            RegisterChildWatchType<BlockDeviceSettingsInfo>(
                nameof(Caption),
                nameof(StatusShortText),
                nameof(StatusImageName),
                nameof(SectorTimeFadeDays),
                nameof(Case),
                nameof(Bay),
                nameof(Location),
                nameof(HasTemperature),
                nameof(Temperature),
                nameof(TemperatureText),
                nameof(TemperatureTextKey),
                nameof(TemperatureSort),
                nameof(TemperatureColorName),
                nameof(IsHot),
                nameof(IsWarm),
                nameof(WarningTemperatureC),
                nameof(MaximumTemperatureC),
                nameof(SmartHideWarningsVisibility),
                nameof(SmartShowWarningsVisibility)
                );

            RegisterChildWatchType<MetricsInfo>(
                nameof(MetricsCloudObjectId)
                );

            // The NVMe, SMART and SMART meanings lists all carry the temperature properties,
            // because Temperature reads both kinds of health data.
            RegisterChildWatchType<NvmeHealthInfo>(
                nameof(HasTemperature),
                nameof(Temperature),
                nameof(TemperatureText),
                nameof(TemperatureTextKey),
                nameof(TemperatureSort),
                nameof(TemperatureColorName),
                nameof(IsHot),
                nameof(IsWarm),
                nameof(WarningTemperatureC),
                nameof(MaximumTemperatureC),
                nameof(Age),
                nameof(AgeText),
                nameof(NvmeHealthVisibility),
                nameof(NvmeHideWarningsVisibility),
                nameof(NvmeShowWarningsVisibility),
                nameof(StatusShortText),
                nameof(StatusImageName)
                );

            // The NVMe warning visibility getters call IsIgnored on each attribute, so changes to
            // ignore entries re-raise them.
            RegisterWatchType<NvmeHealthIgnoreAttributeInfo>(
                nameof(NvmeShowWarningsVisibility),
                nameof(NvmeHideWarningsVisibility),
                nameof(StatusShortText),
                nameof(StatusImageName)
                );

            RegisterWatchType<SettingsInfo>(
                nameof(SectorTimeFadeDays),
                nameof(HasTemperature),
                nameof(Temperature),
                nameof(TemperatureText),
                nameof(TemperatureTextKey),
                nameof(TemperatureSort),
                nameof(TemperatureColorName),
                nameof(IsHot),
                nameof(IsWarm),
                nameof(WarningTemperatureC),
                nameof(MaximumTemperatureC),
                nameof(StatusShortText),
                nameof(StatusImageName)
                );

            RegisterChildWatchType<SmartHealthInfo>(
                nameof(HasTemperature),
                nameof(Temperature),
                nameof(TemperatureText),
                nameof(TemperatureTextKey),
                nameof(TemperatureSort),
                nameof(TemperatureColorName),
                nameof(IsHot),
                nameof(IsWarm),
                nameof(WarningTemperatureC),
                nameof(MaximumTemperatureC),
                nameof(SmartVisibility),
                nameof(Age),
                nameof(AgeText),
                nameof(SmartHideWarningsVisibility),
                nameof(SmartShowWarningsVisibility),
                nameof(StatusShortText),
                nameof(StatusImageName)
                );
            RegisterChildWatchType<SmartMeaningsInfo>(
                nameof(Age),
                nameof(AgeText),
                nameof(HasTemperature),
                nameof(Temperature),
                nameof(TemperatureText),
                nameof(TemperatureTextKey),
                nameof(TemperatureSort),
                nameof(TemperatureColorName),
                nameof(IsHot),
                nameof(IsWarm),
                nameof(WarningTemperatureC),
                nameof(MaximumTemperatureC),
                nameof(SmartHideWarningsVisibility),
                nameof(SmartShowWarningsVisibility),
                nameof(StatusShortText),
                nameof(StatusImageName)
                );
            RegisterChildWatchType<VolumeInfo>(
                nameof(Volumes),
                nameof(VolumeHealthVisibility),
                nameof(IsEnabledMarkAllDamagedVolumesUnchecked),
                nameof(IsEnabledMarkAllVolumesGood),
                nameof(IsEnabledMarkAllVolumesUnchecked),
                nameof(StatusShortText),
                nameof(StatusImageName)
                );

            RegisterWatchType<ControllerInfo>(
                nameof(StatusShortText),
                nameof(StatusImageName)
                );

            CoalescePropertyChanges = true;

            NoFilter = true;

            // All three actions raise the same two properties and differ only in their interval:
            // one minute, one hour or one day, matching the three branches of LastScannedText.
            _updateLastScannedMinute = new RepeatableAction(() => { RaiseChanged(nameof(LastScanned), nameof(LastScannedText)); }, TimeSpan.FromMinutes(1));
            _updateLastScannedHour = new RepeatableAction(() => { RaiseChanged(nameof(LastScanned), nameof(LastScannedText)); }, TimeSpan.FromHours(1));
            _updateLastScannedDay = new RepeatableAction(() => { RaiseChanged(nameof(LastScanned), nameof(LastScannedText)); }, TimeSpan.FromDays(1));
        }

        protected override void Dispose(bool disposing)
        {
            // Base disposal runs first. The actions are released only when disposing is true.
            base.Dispose(disposing);

            if (disposing)
            {
                _updateLastScannedMinute.Dispose();
                _updateLastScannedHour.Dispose();
                _updateLastScannedDay.Dispose();
            }
        }

    }
}
