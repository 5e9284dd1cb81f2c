using CyriLio.Acs;
using static CyriLio.Acs.PassThrough;
using CyriLio.Info.Acs;
using CyriLio.Info.Nvme;

using BelviRo.OmniStore;

using Serilog;

using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;

using System.Text.RegularExpressions;

using static TeldeTo.Cloud.Comm.Info.DiskScanner.SettingsInfo;

namespace TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;

public static class BlockDeviceInfoExtensions
{
    private static readonly ILogger _logger = Log.ForContext(typeof(BlockDeviceInfoExtensions));

    /// <summary>
    /// Matches Windows physical drive paths and captures the trailing drive number as "index".
    /// </summary>
    static Regex __deviceIdNumberRegexWindows = new Regex(@"\\\\.\\PhysicalDrive(?<index>\d+)", RegexOptions.IgnoreCase | RegexOptions.Compiled);

    /// <summary>
    /// Returns the cached DeviceIdInfo for the device.
    /// </summary>
    public static DeviceIdInfo? GetDeviceId(this BlockDeviceInfo blockDeviceInfo, Store store)
    {
        // The match is on DeviceKey only, so several ids can share one key.
        var deviceIdInfos = store.GetObjects<DeviceIdInfo>()
            .Where(d => d.DeviceKey == blockDeviceInfo.DeviceKey)
            .ToArray();

        if (deviceIdInfos.Count() > 1)
        {
            _logger.Warning("Multiple ({Count}) DeviceIdInfo objects found for BlockDeviceInfo ({Id}) with DeviceKey {DeviceKey}.",
                deviceIdInfos.Count(), blockDeviceInfo.Id, blockDeviceInfo.DeviceKey);
        }

        // With duplicates, the first in store order wins; the warning above is the only other
        // effect.
        return deviceIdInfos.FirstOrDefault();
    }

    /// <summary>
    /// Returns the name suitable for UI display.
    /// </summary>
    public static string GetHumanName(this BlockDeviceInfo info, Store store)
    {
        // If we have a user-provided alias, use that first and last.

        var deviceSettingsInfo = store.GetFirstObject<BlockDeviceSettingsInfo>(info);

        // An empty alias counts as no alias, so it never blanks out the name.
        if (deviceSettingsInfo != null && !string.IsNullOrEmpty(deviceSettingsInfo.NameAlias))
            return deviceSettingsInfo.NameAlias;

        var deviceIdInfo = GetDeviceId(info, store);

        if (deviceIdInfo == null)
        {
            // Without a device id, the raw Id is returned even for a cloud drive.
            return info.Id;
        }

        var model = deviceIdInfo.Model?.Trim();

        if (info.IsCloudDrive)
        {
            // A cloud drive always shows this fixed model label instead of the reported model.
            model = "TeldeTo CloudDrive";
        }

        if (OperatingSystem.IsWindows())
        {
            // On Windows a matching path is shortened to "Disk N"; on other systems, or without a
            // match, the full Id is kept.
            var m = __deviceIdNumberRegexWindows.Match(info.Id);

            if (m.Success)
            {
                if (!string.IsNullOrEmpty(model))
                {
                    return $"Disk {m.Groups["index"].Value} [{model}]";
                }
                else
                {
                    return $"Disk {m.Groups["index"].Value}";
                }
            }
        }

        if (!string.IsNullOrEmpty(model))
        {
            return $"{info.Id} [{model}]";
        }
        else
        {
            return info.Id;
        }
    }

    /// <summary>
    /// Returns a string suitable for sorting by device number, with the whole name, zero padded to 20 characters.
    /// </summary>
    public static string GetIdSort(this BlockDeviceInfo info)
    {
        if (OperatingSystem.IsWindows())
        {
            var m = __deviceIdNumberRegexWindows.Match(info.Id);

            if (m.Success)
            {
                // A uint parse fails on a non-numeric or too-large index; for example "7" becomes
                // "00000000000000000007".
                if (uint.TryParse(m.Groups["index"].Value, out var index))
                {
                    // Twenty digits sort numerically as text; uint has at most ten, so the padding
                    // never truncates.
                    return index.ToString("D20"); // Zero padded to 20 digits for sorting.
                }
                else
                {
                    // Some people wonder why we do this. But as it turns out on some configurations
                    // the device index can be something other than a number, like "F18-0.1-0.2" or somesuch.
                    // In this case we just return the Id as is and let the sort be alphabetical.
                    return info.Id;
                }
            }
        }

        return info.Id; // otherwise, just return the Id as is
    }

    /// <summary>
    /// Returns the LBA count rounded up, or 0 when the block size is zero or the size is below one
    /// block.
    /// </summary>
    public static ulong GetSectorCount(
        this BlockDeviceInfo info,
        DeviceIdInfo deviceIdInfo)
    {
        if (info.LogicalBlockSize == 0)
        {
            _logger.Warning("BlockDeviceInfo ({Id}) has no valid logical block size.", info.Id);
            return 0;
        }

        // Calculate the number of sectors based on the device size and logical block size.

        var sectorCount = deviceIdInfo.Size / info.LogicalBlockSize;

        // For a good time, let's check for a few things from the output above...

        if (sectorCount == 0)
        {
            // A size smaller than one block gives 0 here and is not rounded up to one sector.
            _logger.Warning("Zero sector count calculated for BlockDeviceInfo ({Id}) with DeviceKey {DeviceKey}. Size: {Size}, LogicalBlockSize: {LogicalBlockSize}.",
                info.Id, info.DeviceKey, deviceIdInfo.Size, info.LogicalBlockSize);
            return 0; // No sectors, no data.
        }

        if (deviceIdInfo.Size % info.LogicalBlockSize != 0)
        {
            _logger.Warning("Size ({Size}) is not a multiple of LogicalBlockSize ({LogicalBlockSize}) for BlockDeviceInfo ({Id}) with DeviceKey {DeviceKey}.",
                deviceIdInfo.Size, info.LogicalBlockSize, info.Id, info.DeviceKey);
            // A partial trailing block counts as a whole sector; for example 1000 bytes at 512
            // gives 2, matching the Ceiling used for the ratios.
            sectorCount++; // Increment sector count to account for the extra data.
        }

        return sectorCount;
    }

    /// <summary>
    /// True if the disk exceeds any of the specified temperature limits.
    /// </summary>
    public static IsHotResult IsHot(
        this BlockDeviceInfo blockDeviceInfo,
        Store store,
        double diskTemperatureOffsetC = 0)
    {
        // The lock stays held for the whole check so the settings, scan and health objects are
        // read from one consistent store.
        using var _ = store.UsingLockContext();

        var deviceSettings = store.GetFirstObject<BlockDeviceSettingsInfo>(blockDeviceInfo);
        // The null-forgiving operators only silence the compiler; the null check below still
        // covers a missing object.
        var settingsInfo = store.GetFirstObject<SettingsInfo>()!;
        var deviceScanInfo = store.GetFirstObject<BlockDeviceScanInfo>(blockDeviceInfo)!;

        // A missing per-disk settings, global settings or scan record counts as not hot, not as an
        // error.
        if (deviceSettings == null || settingsInfo == null || deviceScanInfo == null)
        {
            return new IsHotResult(); // Not hot if we don't have the data to check.
        }

        var smartHealthInfo = store.GetFirstObject<SmartHealthInfo>(blockDeviceInfo);
        var smartMeaningsInfo = smartHealthInfo != null ? store.GetFirstObject<SmartMeaningsInfo>(smartHealthInfo) : null;
        var nvmeHealthInfo = store.GetFirstObject<NvmeHealthInfo>(blockDeviceInfo);

        if (smartHealthInfo != null)
        {
            // SMART is tried first; its result is kept only when it found a temperature source.
            var result = smartHealthInfo.IsHot(blockDeviceInfo, smartMeaningsInfo, deviceSettings, deviceScanInfo, settingsInfo, diskTemperatureOffsetC);

            if (result.TemperatureSource != IsHotResult.TemperatureSources.NotAvailable)
            {
                return result;
            }
        }

        if (nvmeHealthInfo != null)
        {
            // NVMe health is the fallback when SMART is missing or gave no temperature.
            var result = nvmeHealthInfo.IsHot(blockDeviceInfo, deviceSettings, deviceScanInfo, settingsInfo, diskTemperatureOffsetC);

            if (result.TemperatureSource != IsHotResult.TemperatureSources.NotAvailable)
            {
                return result;
            }
        }

        return new IsHotResult(); // Not hot if we can't determine the temperature.
    }

    /// <summary>
    /// Returns a human-readable string for the bus type.
    /// </summary>
    public static string ToHumanString(
        this BlockDeviceInfo.BusTypes busType)
    {
        // Only these three names differ from the enum name; every other value prints as the enum
        // name.
        return
            busType switch
            {
                BlockDeviceInfo.BusTypes.Other => "Other",
                BlockDeviceInfo.BusTypes.Nvme => "NVMe",
                BlockDeviceInfo.BusTypes.Usb => "USB",
                _ => busType.ToString(),
            };
    }

    /// <summary>
    /// Helper.
    /// </summary>
    /// <param name="blockDeviceInfo"></param>
    /// <returns></returns>
    public static ControllerIdentifyInfo? GetNvmeControllerIdentify(this BlockDeviceInfo blockDeviceInfo)
    {
        var rawIdentifyData = blockDeviceInfo.NvmeControllerIdentifyData;

        if (rawIdentifyData == null)
        {
            return null; // No identify data available
        }

        // Each call parses the raw identify data again into a new object.
        return new ControllerIdentifyInfo(rawIdentifyData);
    }

    /// <summary>
    /// Helper.
    /// </summary>
    /// <param name="blockDeviceInfo"></param>
    /// <returns></returns>
    public static IdentifyDeviceInfo? GetAcsIdentifyDevice(this BlockDeviceInfo blockDeviceInfo)
    {
        var rawIdentifyData = blockDeviceInfo.AcsIdentifyData;

        if (rawIdentifyData == null)
        {
            return null; // No identify data available
        }

        return new IdentifyDeviceInfo(rawIdentifyData);
    }

    /// <summary>
    /// Helper.
    /// </summary>
    /// <param name="blockDeviceInfo"></param>
    /// <returns></returns>
    public static PassThroughMethods? GetAcsLastSuccessfulPassThroughMethod(this BlockDeviceInfo blockDeviceInfo)
    {
        // A missing value becomes an empty string so that TryParse fails and null is returned.
        var str = blockDeviceInfo.AcsLastSuccessfulPassThroughMethod ?? string.Empty;

        if (Enum.TryParse<PassThroughMethods>(str, out var method))
        {
            return method;
        }

        return null;
    }

    public static string GetPassthroughId(this BlockDeviceInfo blockDeviceInfo)
    {
        // On Linux the SCSI generic id, when present, is used for passthrough instead of the block
        // device Id.
        return blockDeviceInfo.LinuxSpecific?.ScsiGenericId ?? blockDeviceInfo.Id;
    }

    public static bool GetIncursSeekPenalty(
        this BlockDeviceInfo blockDeviceInfo,
        BlockDeviceSettingsInfo blockDeviceSettingsInfo)
    {
        // A per-disk setting overrides the value detected for the device.
        return blockDeviceSettingsInfo.IncursSeekPenalty ?? blockDeviceInfo.IncursSeekPenalty;
    }

    public static bool IsOfThrashingDeviceType(this BlockDeviceInfo blockDeviceInfo,
        SettingsInfo.ThrashingDeviceTypesFlags thrashingDeviceTypes,
        BlockDeviceSettingsInfo deviceSettings)
    {
        // Each flag that is set adds one more device type, so setting both seek flags matches
        // every device.
        if (thrashingDeviceTypes.HasFlag(SettingsInfo.ThrashingDeviceTypesFlags.SeekPenalty) &&
            blockDeviceInfo.GetIncursSeekPenalty(deviceSettings))
        {
            return true;
        }

        if (thrashingDeviceTypes.HasFlag(SettingsInfo.ThrashingDeviceTypesFlags.NonSeekPenalty) &&
            !blockDeviceInfo.GetIncursSeekPenalty(deviceSettings))
        {
            return true;
        }

        if (thrashingDeviceTypes.HasFlag(SettingsInfo.ThrashingDeviceTypesFlags.Removable) &&
            blockDeviceInfo.IsRemovable)
        {
            return true;
        }

        if (thrashingDeviceTypes.HasFlag(ThrashingDeviceTypesFlags.CloudDrive) &&
            blockDeviceInfo.IsCloudDrive)
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Returns the power-on time for the device.
    /// </summary>
    public static TimeSpan? GetPowerOnTime(this BlockDeviceInfo deviceInfo, Store store)
    {
        // SMART data takes priority; when it exists, NVMe health is never consulted, even if SMART
        // yields no time.
        var smartHealthInfo = store.GetFirstObject<SmartHealthInfo>(deviceInfo);

        if (smartHealthInfo != null)
        {
            var meanings = store.GetFirstObject<SmartMeaningsInfo>(smartHealthInfo);

            var deviceSettings = store.GetFirstObject<BlockDeviceSettingsInfo>(deviceInfo);

            // Without per-disk settings, null is returned even though SMART data exists.
            if (deviceSettings == null)
            {
                _logger.Warning("DeviceSettingsInfo not found for BlockDeviceInfo ({Id}) when getting PowerOnTime.", deviceInfo.Id);
                return null;
            }

            return smartHealthInfo.GetPowerOnTime(meanings, deviceSettings);
        }

        var nvmeHealthInfo = store.GetFirstObject<NvmeHealthInfo>(deviceInfo);

        if (nvmeHealthInfo != null)
        {
            // Null when the NVMe record has no parsed health log.
            return nvmeHealthInfo.HealthInfo?.PowerOnTime;
        }

        return null;
    }

    /// <summary>
    /// Result is set by the producer; the exceeded flags below are computed from the temperatures
    /// and can disagree with it.
    /// </summary>
    public class IsHotResult
    {
        /// <summary>
        /// True if the device is hot, false if not.
        /// </summary>
        public bool Result { get; set; } = false;

        /// <summary>
        /// True if the device has exceeded the maximum temperature.
        /// </summary>
        public bool ExceededMaximumTemperature =>
            CurrentTemperatureC.HasValue &&
            MaximumTemperatureC.HasValue &&
            CurrentTemperatureC.Value > MaximumTemperatureC.Value;

        /// <summary>
        /// True if the device has exceeded the warning temperature.
        /// </summary>
        public bool ExceededWarningTemperature =>
            CurrentTemperatureC.HasValue &&
            WarningTemperatureC.HasValue &&
            CurrentTemperatureC.Value > WarningTemperatureC.Value;

        /// <summary>
        /// The current temperature in Celsius, if available.
        /// May be null if the device can not report its temperature.
        /// </summary>
        public double? CurrentTemperatureC { get; set; } = null;

        /// <summary>
        /// The maximum temperature in Celsius, if available.
        /// May be null if the device can not report its temperature.
        /// </summary>
        public double? MaximumTemperatureC { get; set; } = null;

        /// <summary>
        /// The warning temperature in Celsius, if available.
        /// May be null if the device can not report its temperature.
        /// </summary>
        public double? WarningTemperatureC { get; set; } = null;

        /// <summary>
        /// The source of the temperature information.
        /// </summary>
        public TemperatureSources TemperatureSource { get; set; } = TemperatureSources.NotAvailable;

        /// <summary>
        /// Default result: not hot and no temperature source, which the callers above treat as "try
        /// the next source".
        /// </summary>
        public IsHotResult() { }

        public IsHotResult(bool result, double currentTemperatureC, TemperatureSources temperatureSource)
        {
            Result = result;
            CurrentTemperatureC = currentTemperatureC;
            TemperatureSource = temperatureSource;
        }

        /// <summary>
        /// The last argument is stored as the general temperature source.
        /// </summary>
        public IsHotResult(bool result, double currentTemperatureC, double maximumTemperatureC, TemperatureSources maximumTemperatureSource)
        {
            Result = result;
            CurrentTemperatureC = currentTemperatureC;
            MaximumTemperatureC = maximumTemperatureC;
            TemperatureSource = maximumTemperatureSource;
        }

        /// <summary>
        /// The warning temperature may be null, in which case ExceededWarningTemperature is always
        /// false.
        /// </summary>
        public IsHotResult(bool result, double currentTemperatureC, double maximumTemperatureC, double? warningTemperatureC, TemperatureSources temperatureSource)
        {
            Result = result;
            CurrentTemperatureC = currentTemperatureC;
            MaximumTemperatureC = maximumTemperatureC;
            WarningTemperatureC = warningTemperatureC;
            TemperatureSource = temperatureSource;
        }

        public enum TemperatureSources
        {
            /// <summary>
            /// No temperature information available.
            /// </summary>
            NotAvailable,

            /// <summary>
            /// SMART temperature attribute (0xC2 / 194).
            /// </summary>
            TemperatureAttribute,

            /// <summary>
            /// A global setting from the scanner settings.
            /// </summary>
            ScannerSettings,

            /// <summary>
            /// A per-disk setting from the disk settings.
            /// </summary>
            DiskSettings,

            /// <summary>
            /// Additional Temperature Sensor readings, usually from <see cref="SmartMeaningsInfo"/>.
            /// </summary>
            MeaningsTemperatureC,

            /// <summary>
            /// Temperature from SCT for various sensors.
            /// </summary>
            SctTemperatureC,

            /// <summary>
            /// Composite Temperature from NVMe Health Log.
            /// </summary>
            NvmeHealthLog,

            /// <summary>
            /// Enclosure Temperature 1 from ATA Device Statistics log.
            /// </summary>
            DeviceStatisticsLog,
        }
    }
}
