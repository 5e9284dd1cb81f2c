/*
 * Decodes the raw byte buffers held by a SmartHealthInfo (SMART attributes and thresholds, summary
 * error log, device statistics log pages, SCT status and SCT temperature history) into native
 * structures, and derives disk health readings from them. Temperature, power-on time, SSD life
 * used and bytes written or read each try the device statistics log or SCT data first, then fall
 * back to SMART attributes interpreted through the meanings built from SmartMeaningsInfo and
 * BlockDeviceSettingsInfo. IsHot compares the temperature against a per-disk override, then the
 * drive-reported maximum operating temperatures, then the scanner's HDD or SSD limit. The warning
 * and threshold queries all go through GetSmartAttributeThresholdData, which returns null unless
 * both the attribute and threshold buffers decode. Nothing is cached, so every call decodes the
 * buffers again.
 */
using Serilog;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;
using System;
using System.Collections.Generic;
using System.Linq;
using static CyriLio.Smart;
using TeldeTo.Cloud.Comm.Plumbing.Services;
using CyriLio.Info.Acs.Smart;

namespace TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth
{
    /// <summary>
    /// Stateless extension methods over SmartHealthInfo; apart from the logger, no state is shared
    /// between calls.
    /// </summary>
    public static class SmartHealthInfoExtensions
    {
        /// <summary>
        /// Logger scoped to this class; the only statements that use it are inside the device
        /// statistics getters.
        /// </summary>
        private static readonly ILogger _logger = Log.ForContext(typeof(SmartHealthInfoExtensions));

        /// <summary>
        /// Returns null when no attribute buffer was captured; otherwise fills a fresh struct with
        /// FromBytes. No length check is done here, so a short buffer is left for FromBytes to
        /// handle.
        /// </summary>
        public static SMART_ATTRIBUTE_DATA? GetAttributesNative(this SmartHealthInfo info)
        {
            var data = info.AttributesData;
            if (data == null)
                return null;
            var native = new SMART_ATTRIBUTE_DATA();
            native.FromBytes(data);
            return native;
        }

        /// <summary>
        /// Same pattern as GetAttributesNative, applied to the threshold buffer;
        /// GetSmartAttributeThresholdData needs both of them.
        /// </summary>
        public static SMART_THRESHOLD_DATA? GetThresholdsNative(this SmartHealthInfo info)
        {
            var data = info.ThresholdsData;
            if (data == null)
                return null;
            var native = new SMART_THRESHOLD_DATA();
            native.FromBytes(data);
            return native;
        }

        /// <summary>
        /// Requires the buffer to hold at least SizeOf() bytes and then reads the struct straight
        /// from pinned memory. A null buffer or a buffer one byte shorter than the struct yields
        /// null rather than a partial read.
        /// </summary>
        public static unsafe SUMMARY_ERROR_LOG? GetSummaryErrorLogNative(this SmartHealthInfo info)
        {
            var data = info.SummaryErrorLogData;
            if (data == null)
                return null;
            var native = new SUMMARY_ERROR_LOG();
            if (data.Length < native.SizeOf()) { return null; }
            // fixed pins the array so the garbage collector cannot move it while FromNative reads
            // through the raw pointer; the pointer is only valid inside this statement.
            fixed (byte* pData = data)
                native.FromNative((IntPtr)pData);
            return native;
        }

        /// <summary>
        /// True when any of the seven device statistics page buffers is present. Lengths and header
        /// revisions are not checked, so a true result does not guarantee that any of the getters
        /// below returns a value.
        /// </summary>
        public static bool HasDeviceStatisticsLogs(this SmartHealthInfo info)
            => 
                info.DeviceStatisticsLogGeneralData != null ||
                info.DeviceStatisticsLogFreeFallData != null ||
                info.DeviceStatisticsLogRotatingMediaData != null ||
                info.DeviceStatisticsLogGeneralErrorsData != null ||
                info.DeviceStatisticsLogTemperatureData != null ||
                info.DeviceStatisticsLogTransportData != null ||
                info.DeviceStatisticsLogSolidStateDeviceData != null;

        /// <summary>
        /// The device statistics getters share one rule: the page is returned only if its buffer
        /// exists, is at least as long as the struct, and its header revision is greater than zero.
        /// Any other case returns null.
        /// </summary>
        public static DEVICE_STATISTICS_GENERAL_LOG? GetDeviceStatisticsLogGeneral(this SmartHealthInfo info)
        {
            var data = info.DeviceStatisticsLogGeneralData;

            // Starts from default so TryGetDeviceStatisticsLog can fill this variable in place
            // through its ref parameter and report its size before reading.
            DEVICE_STATISTICS_GENERAL_LOG native = default;
            // The revision test treats a page whose header revision is zero as absent, even though
            // the bytes were decoded.
            if (info.TryGetDeviceStatisticsLog(ref native, data) && native.Header.Revision > 0)
            {
                // That doesn't mean that there's no log, this just means that 
                // the drive returned by the log yet we can't take the revision number. Better safe than sorry.
                if (native.Header.Revision == 0)
                    _logger.Warning("Device Statistics General Log has no valid revision.");
                return native;
            }
            return null;
        }

        /// <summary>
        /// Free fall page, with the same null, length and revision rules as the general page.
        /// </summary>
        public static DEVICE_STATISTICS_FREE_FALL_LOG? GetDeviceStatisticsLogFreeFall(this SmartHealthInfo info)
        {
            var data = info.DeviceStatisticsLogFreeFallData;

            DEVICE_STATISTICS_FREE_FALL_LOG native = default;
            if (info.TryGetDeviceStatisticsLog(ref native, data) && native.Header.Revision > 0)
            {
                // That doesn't mean that there's no log, this just means that 
                // the drive returned by the log yet we can't take the revision number. Better safe than sorry.
                if (native.Header.Revision == 0)
                    _logger.Warning("Device Statistics Free Fall Log has no valid revision.");
                return native;
            }
            return null;
        }

        /// <summary>
        /// Rotating media page, with the same null, length and revision rules as the general page.
        /// </summary>
        public static DEVICE_STATISTICS_ROTATING_MEDIA_LOG? GetDeviceStatisticsLogRotatingMedia(this SmartHealthInfo info)
        {
            var data = info.DeviceStatisticsLogRotatingMediaData;

            DEVICE_STATISTICS_ROTATING_MEDIA_LOG native = default;
            if (info.TryGetDeviceStatisticsLog(ref native, data) && native.Header.Revision > 0)
            {
                // That doesn't mean that there's no log, this just means that 
                // the drive returned by the log yet we can't take the revision number. Better safe than sorry.
                if (native.Header.Revision == 0)
                    _logger.Warning("Device Statistics Rotating Media Log has no valid revision.");
                return native;
            }
            return null;
        }

        /// <summary>
        /// General errors page, with the same null, length and revision rules as the general page.
        /// </summary>
        public static DEVICE_STATISTICS_GENERAL_ERRORS_LOG? GetDeviceStatisticsLogGeneralErrors(this SmartHealthInfo info)
        {
            var data = info.DeviceStatisticsLogGeneralErrorsData;

            DEVICE_STATISTICS_GENERAL_ERRORS_LOG native = default;
            if (info.TryGetDeviceStatisticsLog(ref native, data) && native.Header.Revision > 0)
            {
                // That doesn't mean that there's no log, this just means that 
                // the drive returned by the log yet we can't take the revision number. Better safe than sorry.
                if (native.Header.Revision == 0)
                    _logger.Warning("Device Statistics General Errors Log has no valid revision.");
                return native;
            }
            return null;
        }

        /// <summary>
        /// Temperature page; GetTemperatureC and IsHot read its current temperature and its
        /// specified maximum operating temperature.
        /// </summary>
        public static DEVICE_STATISTICS_TEMPERATURE_LOG? GetDeviceStatisticsLogTemperature(this SmartHealthInfo info)
        {
            var data = info.DeviceStatisticsLogTemperatureData;

            DEVICE_STATISTICS_TEMPERATURE_LOG native = default;
            if (info.TryGetDeviceStatisticsLog(ref native, data) && native.Header.Revision > 0)
            {
                // That doesn't mean that there's no log, this just means that 
                // the drive returned by the log yet we can't take the revision number. Better safe than sorry.
                if (native.Header.Revision == 0)
                    _logger.Warning("Device Statistics Temperature Log has no valid revision.");
                return native;
            }
            return null;
        }

        /// <summary>
        /// Transport page, with the same null, length and revision rules as the general page.
        /// </summary>
        public static DEVICE_STATISTICS_TRANSPORT_LOG? GetDeviceStatisticsLogTransport(this SmartHealthInfo info)
        {
            var data = info.DeviceStatisticsLogTransportData;

            DEVICE_STATISTICS_TRANSPORT_LOG native = default;
            if (info.TryGetDeviceStatisticsLog(ref native, data) && native.Header.Revision > 0)
            {
                // That doesn't mean that there's no log, this just means that 
                // the drive returned by the log yet we can't take the revision number. Better safe than sorry.
                if (native.Header.Revision == 0)
                    _logger.Warning("Device Statistics Transport Log has no valid revision.");
                return native;
            }
            return null;
        }

        /// <summary>
        /// Solid state device page; GetSsdLifePercentUsed reads its endurance indicator. It returns
        /// null on a zero revision without logging anything.
        /// </summary>
        public static DEVICE_STATISTICS_SOLID_STATE_DEVICE_LOG? GetDeviceStatisticsLogSolidStateDevice(this SmartHealthInfo info)
        {
            var data = info.DeviceStatisticsLogSolidStateDeviceData;

            DEVICE_STATISTICS_SOLID_STATE_DEVICE_LOG native = default;
            if (info.TryGetDeviceStatisticsLog(ref native, data) && native.Header.Revision > 0)
                return native;
            return null;
        }

        /// <summary>
        /// Shared decoder for the device statistics pages. Because native is passed by ref and T is
        /// a value type, FromNative writes into the caller's variable; without ref the decoded
        /// fields would land in a copy and be lost.
        /// </summary>
        private static unsafe bool TryGetDeviceStatisticsLog<T>(this SmartHealthInfo info, ref T native, byte[] data) 
            where T : CyriLio.Interfaces.IFromNative
        {
            if (data == null)                           return false;
            // FromSizeOf is called on the still-default struct to get the number of bytes it
            // needs, so short buffers are rejected before any pointer read.
            if (data.Length < native.FromSizeOf())      return false;

            fixed (byte* pData = data)
                native.FromNative((IntPtr)pData);
            return true;
        }

        /// <summary>
        /// Decodes SCT status with the same null and minimum-length rules as the device statistics
        /// pages, but without a revision check. GetTemperatureC checks IsFormatValid on the result
        /// itself.
        /// </summary>
        public static SCT_STATUS? GetSctStatusNative(this SmartHealthInfo info)
        {
            var data = info.SctStatusData;
            if (data == null)
                return null;
            var native = new SCT_STATUS();
            if (data.Length < native.FromSizeOf()) { return null; }
            // Only the pinning and pointer read need an unsafe context, so it is limited to this
            // block rather than the whole method.
            unsafe
            {
                fixed (byte* pData = data)
                    native.FromNative((IntPtr)pData);
            }
            return native;
        }

        /// <summary>
        /// Decodes the SCT temperature history buffer; IsHot reads MaxOpLimit from it as the
        /// drive's maximum operating temperature.
        /// </summary>
        public static SCT_HDA_TEMPERATURES? GetSctTemperaturesNative(this SmartHealthInfo info)
        {
            var data = info.SctTemperatureHistoryData;
            if (data == null)
                return null;
            var native = new SCT_HDA_TEMPERATURES();
            if (data.Length < native.FromSizeOf()) { return null; }
            unsafe
            {
                fixed (byte* pData = data)
                    native.FromNative((IntPtr)pData);
            }
            return native;
        }

        /// <summary>
        /// Runs the whole GetTemperatureC fallback chain, so it costs the same decoding work as
        /// fetching the value.
        /// </summary>
        public static bool HasTemperature
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
            => GetTemperatureC(info, meanings, deviceSettings) != null;

        /// <summary>
        /// Tries three sources in a fixed order and returns the first usable one: SCT status HDA
        /// temperature, then the device statistics current temperature, then the DiskTemperature
        /// SMART attribute. Null means none of them produced a value.
        /// </summary>
        public static double? GetTemperatureC
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            var sctStatusNative = info.GetSctStatusNative();

            // An SCT reading of -128 or 0 is treated as "no reading", so the chain falls through
            // to the next source instead of reporting that value.
            if
                (
                    sctStatusNative != null &&
                    sctStatusNative.Value.IsFormatValid &&
                    sctStatusNative.Value.Value.HdaTemp != -128 &&
                    sctStatusNative.Value.Value.HdaTemp != 0
                )
            {
                return (double)sctStatusNative.Value.Value.HdaTemp;
            }

            var deviceStatisticsLogTemperatureNative = info.GetDeviceStatisticsLogTemperature();
            // Both the supported flag and the valid-value flag must be set; a supported statistic
            // without a valid value falls through to the SMART attribute.
            if
                (
                    deviceStatisticsLogTemperatureNative != null &&
                    deviceStatisticsLogTemperatureNative.Value.CurrentTemperature.Flags.HasFlag(DeviceStatisticsFlags.DeviceStatisticSupported) &&
                    deviceStatisticsLogTemperatureNative.Value.CurrentTemperature.Flags.HasFlag(DeviceStatisticsFlags.ValidValue)
                )
            {
                // ValueSByte is signed, so temperatures below zero are kept; a stored value of 45
                // returns 45.0.
                return deviceStatisticsLogTemperatureNative.Value.CurrentTemperature.ValueSByte;
            }

            // The attribute fallback needs both the attribute and threshold buffers, even though
            // only the attribute value is read here.
            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);
            if (smartAttributeThresholdData == null)
                return null;

            var smartAttribute = smartAttributeThresholdData.SmartAttributeData.GetAttributeByType(SmartVendorAttribute.AttributeTypes.DiskTemperature);
            if (smartAttribute == null)
                return null;

            var temp = smartAttribute.GetAttributeTypeNormalizedValue();
            if (temp == null)
                return null;

            // Only the lowest byte of the normalized value is kept. For example, 0x1E2D is masked
            // to 0x2D, which returns 45; the higher bytes are dropped.
            return (int)temp & 0xFF;
        }

        /// <summary>
        /// Prefers the device statistics power-on hours and falls back to the PowerOnTime SMART
        /// attribute. Null means neither source was usable.
        /// </summary>
        public static TimeSpan? GetPowerOnTime
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            var deviceStatisticsLogGeneralNative = info.GetDeviceStatisticsLogGeneral();
            if
                (
                    deviceStatisticsLogGeneralNative != null &&
                    deviceStatisticsLogGeneralNative.Value.PowerOnHours.Flags.HasFlag(DeviceStatisticsFlags.DeviceStatisticSupported) &&
                    deviceStatisticsLogGeneralNative.Value.PowerOnHours.Flags.HasFlag(DeviceStatisticsFlags.ValidValue)
                )
            {
                // A count of 1000 hours becomes a TimeSpan of 41 days and 16 hours.
                return TimeSpan.FromHours(deviceStatisticsLogGeneralNative.Value.PowerOnHours.ValueUInt32);
            }

            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);
            if (smartAttributeThresholdData == null)
                return null;

            var smartAttribute = smartAttributeThresholdData.SmartAttributeData.GetAttributeByType(SmartVendorAttribute.AttributeTypes.PowerOnTime);
            if (smartAttribute == null)
                return null;

            var temp = smartAttribute.GetAttributeTypeNormalizedValue();
            if (temp == null)
                return null;

            // The attribute fallback reads the normalized value as milliseconds, so 3,600,000
            // becomes one hour. The meanings layer must supply that unit for the result to be
            // correct.
            return TimeSpan.FromMilliseconds(temp.Value);
        }

        /// <summary>
        /// Pairs a reading with the source that produced it, so callers can tell a log value from
        /// an attribute value.
        /// </summary>
        public record DataSourceResult<TValue>(DataSources Source, TValue Value);

        /// <summary>
        /// The numeric values are set explicitly, so reordering the members does not change what is
        /// stored or compared.
        /// </summary>
        public enum DataSources
        {
            DeviceStatisticsLog = 0,
            SmartAttribute = 1,
        }

        /// <summary>
        /// Prefers the device statistics endurance indicator and falls back to the SsdLifeUsed
        /// SMART attribute. Each path tags the result with its source; null means neither source
        /// was usable.
        /// </summary>
        public static DataSourceResult<double>? GetSsdLifePercentUsed
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            var deviceStatisticsLogSolidStateDeviceNative = info.GetDeviceStatisticsLogSolidStateDevice();

            if
                (
                    deviceStatisticsLogSolidStateDeviceNative != null &&
                    deviceStatisticsLogSolidStateDeviceNative.Value.PercentageUsedEnduranceIndicator.Flags.HasFlag(DeviceStatisticsFlags.DeviceStatisticSupported) &&
                    deviceStatisticsLogSolidStateDeviceNative.Value.PercentageUsedEnduranceIndicator.Flags.HasFlag(DeviceStatisticsFlags.ValidValue)
                )
            {
                // The byte indicator is widened to double; a stored 7 becomes 7.0 percent used.
                // Values above 100 are passed through unchanged.
                return new DataSourceResult<double>(DataSources.DeviceStatisticsLog, deviceStatisticsLogSolidStateDeviceNative.Value.PercentageUsedEnduranceIndicator.ValueByte);
            }

            // The null-conditional operator makes this whole expression null when the threshold
            // data is missing, so the method ends in the final return null.
            var percentageUsedEnduranceIndicator = info.GetSmartAttributeThresholdData(meanings, deviceSettings)?
                .SmartAttributeData.GetAttributeTypeNormalizedValue(SmartVendorAttribute.AttributeTypes.SsdLifeUsed);

            if (percentageUsedEnduranceIndicator != null)
                return new DataSourceResult<double>(DataSources.SmartAttribute, percentageUsedEnduranceIndicator.Value);
            return null;
        }

        /// <summary>
        /// True exactly when GetSsdLifeWarningText would produce a message, so both methods share
        /// the same 90 and 100 percent limits.
        /// </summary>
        public static bool HasSsdLifeWarning
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            return GetSsdLifeWarningText(info, meanings, deviceSettings) != null;
        }

        /// <summary>
        /// Returns null when life used is unknown or below 90 percent. At 90 percent or more it
        /// warns about remaining life, and at 100 percent or more it says the disk is past its life
        /// expectancy.
        /// </summary>
        public static string GetSsdLifeWarningText
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            var lifePercentageUsed = info.GetSsdLifePercentUsed(meanings, deviceSettings)?.Value;

            if (lifePercentageUsed != null)
            {
                // For example, 93.5 percent used leaves 6.5 and formats as "6.5%". Exactly 90
                // leaves 10 and formats as "10.0%", because the 0.0# format always shows at least
                // one decimal.
                if (lifePercentageUsed >= 100)
                {
                    return "This SSD disk is operating past its life expectancy. It can stop working at any time. Make sure that you have a backup of all the data on it.";
                }
                else if (lifePercentageUsed >= 90)
                {
                    var lifeLeftPercentage = 100 - lifePercentageUsed;
                    // E.g.: There is only 10% life left on the SSD disk
                    return $"There is only {lifeLeftPercentage:0.0#}% life left on this SSD disk. Make sure that you have a backup of all the data on it.";
                }
            }
            return null;
        }

        /// <summary>
        /// The device statistics path counts logical sectors, so it is scaled by the device's
        /// logical block size; the attribute fallback value is used as a byte count as it stands.
        /// </summary>
        public static DataSourceResult<ulong>? GetBytesWritten
            (
                this SmartHealthInfo info,
                BlockDeviceInfo blockDevice,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            var deviceStatisticsLogGeneralNative = info.GetDeviceStatisticsLogGeneral();

            if
                (
                    deviceStatisticsLogGeneralNative != null &&
                    deviceStatisticsLogGeneralNative.Value.LogicalSectorsWritten.Flags.HasFlag(DeviceStatisticsFlags.DeviceStatisticSupported) &&
                    deviceStatisticsLogGeneralNative.Value.LogicalSectorsWritten.Flags.HasFlag(DeviceStatisticsFlags.ValidValue)
                )
            {
                // For example, 1,000,000 sectors written times a 512-byte block size gives
                // 512,000,000 bytes.
                return new DataSourceResult<ulong>
                    (
                        DataSources.DeviceStatisticsLog,
                        deviceStatisticsLogGeneralNative.Value.LogicalSectorsWritten.Value48 * blockDevice.LogicalBlockSize
                    );
            }

            var totalBytesWritten = info.GetSmartAttributeThresholdData(meanings, deviceSettings)?.
                SmartAttributeData.GetAttributeTypeNormalizedValue(SmartVendorAttribute.AttributeTypes.Writes);

            // If the conversion to ulong throws OverflowException, the method returns null instead
            // of propagating the exception.
            if (totalBytesWritten != null)
                try 
                {
                    return new DataSourceResult<ulong>(DataSources.SmartAttribute, (ulong)totalBytesWritten.Value);
                }
                catch (OverflowException)
                { 
                    // Ignore
                }

            return null;
        }

        /// <summary>
        /// Mirrors GetBytesWritten with the read counters: sectors read times the logical block
        /// size first, then the Reads attribute, then null.
        /// </summary>
        public static DataSourceResult<ulong>? GetBytesRead
            (
                this SmartHealthInfo info,
                BlockDeviceInfo blockDevice,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            var deviceStatisticsLogGeneralNative = info.GetDeviceStatisticsLogGeneral();

            if
                (
                    deviceStatisticsLogGeneralNative != null &&
                    deviceStatisticsLogGeneralNative.Value.LogicalSectorsRead.Flags.HasFlag(DeviceStatisticsFlags.DeviceStatisticSupported) &&
                    deviceStatisticsLogGeneralNative.Value.LogicalSectorsRead.Flags.HasFlag(DeviceStatisticsFlags.ValidValue)
                )
            {
                // For example, 2,000 sectors read with a 4096-byte block size gives 8,192,000
                // bytes.
                return new DataSourceResult<ulong>
                    (
                        DataSources.DeviceStatisticsLog,
                        deviceStatisticsLogGeneralNative.Value.LogicalSectorsRead.Value48 * blockDevice.LogicalBlockSize
                    );
            }

            var totalBytesRead = info.GetSmartAttributeThresholdData(meanings, deviceSettings)?
                .SmartAttributeData.GetAttributeTypeNormalizedValue(SmartVendorAttribute.AttributeTypes.Reads);
            if (totalBytesRead != null)
                try
                {
                    return new DataSourceResult<ulong>(DataSources.SmartAttribute, (ulong)totalBytesRead.Value);
                }
                catch (OverflowException)
                {
                    // Ignore
                }

            return null;
        }

        /// <summary>
        /// Decides whether the disk is too hot. An override in the disk settings wins; otherwise,
        /// when automatic limits are on, the SMART temperature threshold, SCT MaxOpLimit, the
        /// device statistics maximum and the meanings maximum are checked. Scanner settings are the
        /// last resort. Every result reports the raw temperature without the offset.
        /// </summary>
        public static BlockDeviceInfoExtensions.IsHotResult IsHot
            (
                this SmartHealthInfo info,
                BlockDeviceInfo blockDeviceInfo,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings,
                BlockDeviceScanInfo deviceScanInfo,
                SettingsInfo settingsInfo,
                double temperatureOffsetC = 0
            )
        {
            // Missing settings, unavailable SMART data, missing attribute or threshold buffers and
            // an unknown temperature all return a default IsHotResult, with no temperature or
            // limit filled in.
            if (settingsInfo == null || deviceSettings == null)
                return new BlockDeviceInfoExtensions.IsHotResult();

            if (!info.IsAvailable)
                return new BlockDeviceInfoExtensions.IsHotResult();

            SmartAttributeMeaningsBase smartAttributeMeanings = meanings.ToSmartAttributeMeanings(deviceSettings);

            SmartAttributeThresholdData smartAttributeThresholdData = info.GetSmartAttributeThresholdData
                (meanings, deviceSettings);
            // The attribute and threshold data are required even when the temperature itself comes
            // from SCT or the device statistics log.
            if (smartAttributeThresholdData == null)
                return new BlockDeviceInfoExtensions.IsHotResult();

            var temperatureRaw = info.GetTemperatureC(meanings, deviceSettings);
            if (temperatureRaw == null)
                return new BlockDeviceInfoExtensions.IsHotResult();

            // A caller-supplied nonzero offset is used as given. Only a zero offset is replaced by
            // -1 while a scan is running or waiting, so a raw 50 is compared as 49. deviceScanInfo
            // must be non-null for this test.
            var temperatureOffset = temperatureOffsetC;

            if (temperatureOffset == 0 && deviceScanInfo.IsScanningOrWaiting)
                temperatureOffset = -1;

            // The shifted value is used only for comparisons; each result stores temperature minus
            // the offset, which is the raw reading again.
            var temperature = temperatureRaw + temperatureOffset;
            // The per-disk override decides alone, and the test is strictly greater: an override
            // of 55 with a raw 55 and a -1 offset compares 54 and is not hot.
            if (deviceSettings.TemperatureOverrideC != null)
            {
                if (temperature > deviceSettings.TemperatureOverrideC.Value)
                    return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                        deviceSettings.TemperatureOverrideC.Value,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DiskSettings);
                return new BlockDeviceInfoExtensions.IsHotResult(false, temperature.Value - temperatureOffset,
                    deviceSettings.TemperatureOverrideC.Value,
                    BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DiskSettings);
            }
            // Holds the not-hot result from the automatic sources that has the lowest maximum, so
            // the strictest known limit is reported when nothing is hot.
            BlockDeviceInfoExtensions.IsHotResult insufficientData = null;
            if (settingsInfo.AutoMaximumOperatingTemperature)
            {
                // Seek penalty selects the HDD margin and its absence the SSD margin. A null
                // margin means only the maximum itself is checked, with no early-warning
                // threshold.
                var temperatureThreshold = blockDeviceInfo.GetIncursSeekPenalty(deviceSettings)
                    ? settingsInfo.AutoMaximumOperatingTemperatureThresholdCHdd
                    : settingsInfo.AutoMaximumOperatingTemperatureThresholdCSsd;

                // Only the first DiskTemperature pair is checked. If it is past its SMART
                // threshold the result is hot immediately, and that result carries no maximum or
                // threshold.
                var smartAttributeThresholdPair = smartAttributeThresholdData.AttributeThresholdPairs
                    .FirstOrDefault(P => P.Attribute.Meaning.AttributeType == SmartVendorAttribute.AttributeTypes.DiskTemperature);

                if (smartAttributeThresholdPair != null && smartAttributeThresholdPair.IsPastThreshold())
                {
                    return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.TemperatureAttribute);
                }

                // Traditional
                var sctTemperatures = info.GetSctTemperaturesNative();
                // A MaxOpLimit of zero or less is treated as not reported, so this source is
                // skipped.
                if (sctTemperatures != null && sctTemperatures.Value.Value.MaxOpLimit > 0)
                {
                    var maximumOperatingTemperature = sctTemperatures.Value.Value.MaxOpLimit;
                    // The early-warning threshold is the maximum minus the margin: with MaxOpLimit
                    // 60 and a margin of 5 it is 55, so a compared temperature of 56 is hot and 55
                    // is not.
                    var threshold = temperatureThreshold == null ? (double?)null : maximumOperatingTemperature - temperatureThreshold;
                    if (temperature > maximumOperatingTemperature)
                        return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                            maximumOperatingTemperature,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.SctTemperatureC);
                    else if (threshold != null && temperature > threshold)
                        return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                            maximumOperatingTemperature,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.SctTemperatureC);

                    // The first source to reach this point always sets the candidate; a later
                    // source replaces it only when its maximum is lower.
                    if (insufficientData == null || insufficientData.MaximumTemperatureC > maximumOperatingTemperature)
                    {
                        insufficientData = new BlockDeviceInfoExtensions.IsHotResult(
                            false,
                            temperature.Value - temperatureOffset,
                            maximumOperatingTemperature,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.SctTemperatureC
                        );
                    }
                }

                // Modern
                var deviceStatisticsLogTemperature = info.GetDeviceStatisticsLogTemperature();
                // Both flags are needed before the drive's specified maximum operating temperature
                // from the device statistics log is trusted.
                if
                 (
                    deviceStatisticsLogTemperature != null &&
                    deviceStatisticsLogTemperature.Value.SpecifiedMaximumOperatingTemperature.Flags.HasFlag(DeviceStatisticsFlags.DeviceStatisticSupported) &&
                    deviceStatisticsLogTemperature.Value.SpecifiedMaximumOperatingTemperature.Flags.HasFlag(DeviceStatisticsFlags.ValidValue)
                 )
                {
                    // Same margin arithmetic as the SCT source: a maximum of 70 with a margin of
                    // 10 flags anything above 60.
                    var maximumOperatingTemperature = deviceStatisticsLogTemperature.Value.SpecifiedMaximumOperatingTemperature.ValueSByte;
                    var threshold = temperatureThreshold == null ? (double?)null : maximumOperatingTemperature - temperatureThreshold;
                    if (temperature > maximumOperatingTemperature)
                        return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                            maximumOperatingTemperature,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DeviceStatisticsLog);
                    else if (threshold != null && temperature > threshold)
                        return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                            maximumOperatingTemperature,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DeviceStatisticsLog);

                    // Replaces the SCT candidate only when this maximum is lower, so the strictest
                    // of the two is kept.
                    if (insufficientData == null || insufficientData.MaximumTemperatureC > maximumOperatingTemperature)
                    {
                        insufficientData = new BlockDeviceInfoExtensions.IsHotResult(
                            false,
                            temperature.Value - temperatureOffset,
                            maximumOperatingTemperature,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DeviceStatisticsLog
                        );
                    }
                }

                // The last automatic source is the maximum operating temperature defined by the
                // SMART meanings for this disk, if one is set.
                if (smartAttributeMeanings.MaximumOperatingTemperatureC != null)
                {
                    var threshold = temperatureThreshold == null ? (double?)null : smartAttributeMeanings.MaximumOperatingTemperatureC.Value - temperatureThreshold;

                    if (temperature > smartAttributeMeanings.MaximumOperatingTemperatureC.Value)
                        return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                            smartAttributeMeanings.MaximumOperatingTemperatureC.Value,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.MeaningsTemperatureC);
                    else if
                        (
                            threshold != null &&
                            // Because we deal with whole degrees the equal case will not exceed this criteria.
                            temperature > threshold
                        )
                    {
                        return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                            smartAttributeMeanings.MaximumOperatingTemperatureC.Value,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.MeaningsTemperatureC);
                    }
                    // After this step the candidate holds the lowest maximum among the automatic
                    // sources that had data.
                    if (insufficientData == null || insufficientData.MaximumTemperatureC > smartAttributeMeanings.MaximumOperatingTemperatureC.Value)
                    {
                        insufficientData = new BlockDeviceInfoExtensions.IsHotResult(
                            false,
                            temperature.Value - temperatureOffset,
                            smartAttributeMeanings.MaximumOperatingTemperatureC.Value,
                            threshold,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.MeaningsTemperatureC
                        );
                    }
                }
            }
            // Reached when automatic limits are off or no automatic source supplied a maximum. The
            // scanner's fixed HDD or SSD limit is then used, with no margin, and the comparison is
            // strictly greater.
            if (insufficientData == null)
            {
                if (blockDeviceInfo.GetIncursSeekPenalty(deviceSettings))
                {
                    if (temperature > settingsInfo.MaximumTemperatureCHdd)
                        return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                            settingsInfo.MaximumTemperatureCHdd,
                            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.ScannerSettings);
                    return new BlockDeviceInfoExtensions.IsHotResult(false, temperature.Value - temperatureOffset,
                        settingsInfo.MaximumTemperatureCHdd,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.ScannerSettings);
                }
                if (temperature > settingsInfo.MaximumTemperatureCSsd)
                    return new BlockDeviceInfoExtensions.IsHotResult(true, temperature.Value - temperatureOffset,
                        settingsInfo.MaximumTemperatureCSsd,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.ScannerSettings);
                return new BlockDeviceInfoExtensions.IsHotResult(false, temperature.Value - temperatureOffset,
                    settingsInfo.MaximumTemperatureCSsd,
                    BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.ScannerSettings);
            }

            // At least one automatic source had data and none of them judged the disk hot, so the
            // result with the strictest limit is returned.
            return insufficientData;
        }

        /// <summary>
        /// Returns null unless both the attribute and threshold buffers decode. Otherwise it
        /// combines them with freshly built meanings, creating a new object on every call.
        /// </summary>
        public static SmartAttributeThresholdData GetSmartAttributeThresholdData
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            // The attributes are decoded without any length check here, so their validity depends
            // on the FromBytes call in GetAttributesNative.
            var smartAttributes = info.GetAttributesNative();
            var smartThresholds = info.GetThresholdsNative();

            if (smartAttributes == null || smartThresholds == null)
                return null;

            var smartAttributeMeanings = meanings.ToSmartAttributeMeanings(deviceSettings);
            return new SmartAttributeThresholdData(smartAttributes.Value, smartThresholds.Value, smartAttributeMeanings);
        }

        /// <summary>
        /// When the simulate-warnings setting is on, it returns true without checking whether SMART
        /// data is available. Otherwise it is true when any non-temperature attribute reports a
        /// warning.
        /// </summary>
        public static bool HasWarning
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            if (Main.AdvancedSettings.GetBool(IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthSmartWarnings))
            {
                return true;
            }

            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);

            if (smartAttributeThresholdData == null)
                return false;

            // DiskTemperature pairs are excluded, so temperature is judged only through IsHot and
            // not counted as a SMART warning.
            return smartAttributeThresholdData
                    .AttributeThresholdPairs.Any(
                        P =>
                        P.Attribute.Meaning.AttributeType != SmartVendorAttribute.AttributeTypes.DiskTemperature &&
                        P.Attribute.HasWarning().Result);
        }

        /// <summary>
        /// Uses the same filter as HasWarning but returns the matching pairs as an array. When the
        /// data is available and the simulate-warnings setting is on, it returns an empty sequence.
        /// </summary>
        public static IEnumerable<SmartAttributeThresholdPair> GetWarnings(this SmartHealthInfo info,
            SmartMeaningsInfo meanings, BlockDeviceSettingsInfo deviceSettings)
        {
            if (info.IsAvailable && Main.AdvancedSettings.GetBool(
                    IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthSmartWarnings))
            {
                return [];
            }

            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);
     
            if (smartAttributeThresholdData == null)
                return [];

            return smartAttributeThresholdData
                .AttributeThresholdPairs.Where(
                    P =>
                        P.Attribute.Meaning.AttributeType != SmartVendorAttribute.AttributeTypes.DiskTemperature &&
                        P.Attribute.HasWarning().Result).ToArray();
        }

        /// <summary>
        /// True when any attribute is past its threshold. ignoreTemperature leaves out
        /// DiskTemperature pairs; missing attribute or threshold data gives false.
        /// </summary>
        public static bool IsPastThreshold
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings,
                bool ignoreTemperature = false
            )
        {
            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);

            if (smartAttributeThresholdData == null)
                return false;

            if (ignoreTemperature)
            {
                return smartAttributeThresholdData
                    .AttributeThresholdPairs.Any(AT => AT.IsPastThreshold() && AT.Attribute.Meaning.AttributeType != SmartVendorAttribute.AttributeTypes.DiskTemperature);
            }
            return smartAttributeThresholdData
                .AttributeThresholdPairs.Any(AT => AT.IsPastThreshold());
        }

        /// <summary>
        /// Like IsPastThreshold but counts only advisory attributes, meaning those that are not
        /// pre-failure type.
        /// </summary>
        public static bool IsPastThresholdAdvisory
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings,
                bool ignoreTemperature = false
            )
        {
            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);

            if (smartAttributeThresholdData == null)
                return false;

            if (ignoreTemperature)
            {
                return smartAttributeThresholdData
                    .AttributeThresholdPairs.Any(AT => AT.IsPastThreshold() && !AT.Attribute.IsPreFailureType && AT.Attribute.Meaning.AttributeType != SmartVendorAttribute.AttributeTypes.DiskTemperature);
            }
            return smartAttributeThresholdData
                .AttributeThresholdPairs.Any(AT => AT.IsPastThreshold() && !AT.Attribute.IsPreFailureType);
        }

        /// <summary>
        /// Array form of IsPastThresholdAdvisory with the same predicates, so a non-empty result
        /// matches a true answer from it for the same inputs.
        /// </summary>
        public static SmartAttributeThresholdPair[] GetPastThresholdAdvisories
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings,
                bool ignoreTemperature = false
            )
        {
            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);

            if (smartAttributeThresholdData == null)
                return [];

            if (ignoreTemperature)
            {
                return smartAttributeThresholdData
                    .AttributeThresholdPairs.Where(AT => AT.IsPastThreshold() && !AT.Attribute.IsPreFailureType && AT.Attribute.Meaning.AttributeType != SmartVendorAttribute.AttributeTypes.DiskTemperature).ToArray();
            }
            return smartAttributeThresholdData
                .AttributeThresholdPairs.Where(AT => AT.IsPastThreshold() && !AT.Attribute.IsPreFailureType).ToArray();
        }

        /// <summary>
        /// When the data is available and the simulate-critical setting is on, it returns true.
        /// Otherwise it is true when any pre-failure attribute is past its threshold; temperature
        /// pairs are not excluded here.
        /// </summary>
        public static bool IsPastThresholdPreFailure
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            if (info.IsAvailable && Main.AdvancedSettings.GetBool(IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthSmartCriticalWarnings))
            {
                return true;
            }

            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);

            if (smartAttributeThresholdData == null)
                return false;

            return smartAttributeThresholdData
                .AttributeThresholdPairs.Any(AT => AT.IsPastThreshold() && AT.Attribute.IsPreFailureType);
        }

        /// <summary>
        /// Array form of IsPastThresholdPreFailure without the simulation check, so it can return
        /// an empty array while that method reports true.
        /// </summary>
        public static IEnumerable<SmartAttributeThresholdPair> GetPastThresholdPreFailures
            (
                this SmartHealthInfo info,
                SmartMeaningsInfo meanings,
                BlockDeviceSettingsInfo deviceSettings
            )
        {
            var smartAttributeThresholdData = info.GetSmartAttributeThresholdData(meanings, deviceSettings);

            if (smartAttributeThresholdData == null)
                return [];

            return smartAttributeThresholdData
                .AttributeThresholdPairs.Where(AT => AT.IsPastThreshold() && AT.Attribute.IsPreFailureType).ToArray();
        }
    }
}
