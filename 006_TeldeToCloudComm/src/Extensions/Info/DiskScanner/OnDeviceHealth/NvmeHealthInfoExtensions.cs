/*
 * Decides whether an NVMe drive is running hot and turns its health log into a list of labelled
 * attributes with health conditions. IsHot converts the composite temperature from Kelvin to
 * Celsius and shifts it by an offset. It then checks that value against the first threshold source
 * that applies: a per-disk override, the controller's own warning and critical thresholds when
 * automatic mode is on, or the scanner's SSD maximum. GetAttributes lazily yields NvmeAttribute
 * entries for the health log fields, marking critical-warning flags, high wear and media errors,
 * which simulation settings can force. IsAnyWarnings and IsAnyCritical enumerate those entries
 * under the store's lock and skip any that an ignore record in the store covers.
 */
using System.Numerics;
using CyriLio.Info.Nvme;
using BelviRo.Extensions;
using BelviRo.Info;
using TemperatureInfo = BelviRo.Info.TemperatureInfo;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Plumbing.Services;

namespace TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;

public static class NvmeHealthInfoExtensions
{
    /// <summary>
    /// The threshold sources are tried in a fixed order: per-disk override first, then controller
    /// thresholds when automatic mode is on, then the scanner-wide SSD maximum. Each return passes
    /// the reading with the offset removed, a threshold (or two), and a tag naming which source
    /// decided.
    /// </summary>
    public static BlockDeviceInfoExtensions.IsHotResult IsHot(
        this NvmeHealthInfo info, BlockDeviceInfo device, BlockDeviceSettingsInfo deviceSettings,
        BlockDeviceScanInfo scanInfo, SettingsInfo? settings, double temperatureOffsetC = 0)
    {
        // Without health data there is nothing to compare, so a default result is returned.
        if (!info.IsAvailable)
            return new BlockDeviceInfoExtensions.IsHotResult();

        // Both settings objects are needed by the branches below, so either one being null ends
        // the check with a default result.
        if (settings == null || deviceSettings == null)
            return new BlockDeviceInfoExtensions.IsHotResult();

        // A composite temperature of 0 K is treated as no reading rather than a real value.
        if (info.HealthInfo == null || info.HealthInfo.CompositeTemperature == 0)
            return new BlockDeviceInfoExtensions.IsHotResult();

        var compositeTemperatureC = new TemperatureInfo(info.HealthInfo.CompositeTemperature, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;
        // An offset of zero is treated as "not given", so an explicit 0 while scanning or waiting
        // still becomes -3. Every result passes compositeTemperatureC - temperatureOffsetC, so the reading reported
        // back is the unadjusted one. Only the comparisons use the shifted value.
        if (temperatureOffsetC == 0 && scanInfo.IsScanningOrWaiting)
        {
            temperatureOffsetC = -3.0;
        }
        // Example: a 50 °C reading during a scan with no offset given becomes 47 °C for the
        // comparisons below.
        compositeTemperatureC += temperatureOffsetC;

        // A per-disk override beats every other source, including the controller thresholds, and
        // is compared with a strict greater-than, so a reading equal to the override is not hot.
        if (deviceSettings.TemperatureOverrideC != null)
        {
            if (compositeTemperatureC > deviceSettings.TemperatureOverrideC.Value)
            {
                return new BlockDeviceInfoExtensions.IsHotResult(true, compositeTemperatureC - temperatureOffsetC, deviceSettings.TemperatureOverrideC.Value,
                    BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DiskSettings);
            }
            return new BlockDeviceInfoExtensions.IsHotResult(false, compositeTemperatureC - temperatureOffsetC, deviceSettings.TemperatureOverrideC.Value,
                BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DiskSettings);
        }

        if (settings.AutoMaximumOperatingTemperature)
        {
            // This optional margin is used to widen or to derive a second threshold in the
            // branches below.
            var temperatureOffset = settings.AutoMaximumOperatingTemperatureThresholdCSsd;

            var controllerIdentify = device.GetNvmeControllerIdentify();
            // With no controller identify data, both values are null, and a null compared with 0
            // is false, so every branch here is skipped and the scanner maximum at the end
            // decides.
            var warningThresAbsoluteTempK = controllerIdentify?.WarningCompositeTemperatureThreshold;
            var criticalThresAbsoluteTempK = controllerIdentify?.CriticalCompositeTemperatureThreshold;

            // Both thresholds reported by the controller: hot above either one, with critical
            // checked first.
            if (warningThresAbsoluteTempK > 0 && criticalThresAbsoluteTempK > 0)
            {
                var warningThresTempC = new TemperatureInfo(warningThresAbsoluteTempK.Value, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;
                var criticalThresTempC = new TemperatureInfo(criticalThresAbsoluteTempK.Value, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;

                if (temperatureOffset != null)
                {
                    // The warning threshold is pulled down when it sits closer to critical than
                    // the margin. Example: critical 85 °C, warning 80 °C, margin 10 gives a gap of
                    // 5, so warning becomes 75 °C. With warning 70 °C the gap of 15 leaves it
                    // unchanged.
                    if ((criticalThresTempC - warningThresTempC) < temperatureOffset.Value)
                    {
                        warningThresTempC = criticalThresTempC - temperatureOffset.Value;
                    }
                }

                if (compositeTemperatureC > criticalThresTempC)
                {
                    return new BlockDeviceInfoExtensions.IsHotResult(true, compositeTemperatureC - temperatureOffsetC, criticalThresTempC, warningThresTempC,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
                }
                if (compositeTemperatureC > warningThresTempC)
                {
                    return new BlockDeviceInfoExtensions.IsHotResult(true, compositeTemperatureC - temperatureOffsetC, criticalThresTempC, warningThresTempC,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
                }
                return new BlockDeviceInfoExtensions.IsHotResult(false, compositeTemperatureC - temperatureOffsetC, criticalThresTempC, warningThresTempC,
                    BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
            }
            else if (criticalThresAbsoluteTempK > 0)
            {
                // Only a critical threshold is reported; a warning threshold exists only if the
                // margin is set. Example: critical 85 °C and margin 10 give warning 75 °C.
                var criticalThresTempC = new TemperatureInfo(criticalThresAbsoluteTempK.Value, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;

                double? warningThresTempC = null;
                if (temperatureOffset != null)
                {
                    warningThresTempC = criticalThresTempC - temperatureOffset.Value;
                }

                if (compositeTemperatureC > criticalThresTempC)
                {
                    return new BlockDeviceInfoExtensions.IsHotResult(true, compositeTemperatureC - temperatureOffsetC, criticalThresTempC, warningThresTempC,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
                }
                // A null warning threshold makes this comparison false, so without a margin only
                // the critical threshold can make the drive hot.
                if (warningThresTempC != null && compositeTemperatureC > warningThresTempC)
                {
                    return new BlockDeviceInfoExtensions.IsHotResult(true, compositeTemperatureC - temperatureOffsetC, criticalThresTempC, warningThresTempC,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
                }
                return new BlockDeviceInfoExtensions.IsHotResult(false, compositeTemperatureC - temperatureOffsetC, criticalThresTempC, warningThresTempC,
                    BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
            }
            else if (warningThresAbsoluteTempK > 0)
            {
                // Only a warning threshold is reported. Here the warning value goes in the
                // position the other branches use for the critical one, and the second value is
                // the margin below it. Example: warning 70 °C and margin 10 give 60 °C.
                var warningThresTempC = new TemperatureInfo(warningThresAbsoluteTempK.Value, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;

                double? criticalThresTempC = null;
                if (temperatureOffset != null)
                {
                    criticalThresTempC = warningThresTempC - temperatureOffset.Value;
                }

                if (compositeTemperatureC > warningThresTempC)
                {
                    return new BlockDeviceInfoExtensions.IsHotResult(true, compositeTemperatureC - temperatureOffsetC, warningThresTempC, criticalThresTempC,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
                }
                if (criticalThresTempC != null && compositeTemperatureC > criticalThresTempC)
                {
                    return new BlockDeviceInfoExtensions.IsHotResult(true, compositeTemperatureC - temperatureOffsetC, warningThresTempC, criticalThresTempC,
                        BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
                }
                return new BlockDeviceInfoExtensions.IsHotResult(false, compositeTemperatureC - temperatureOffsetC, warningThresTempC, criticalThresTempC,
                    BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog);
            }
        }

        // Reached when automatic mode is off, or when the controller reported neither threshold
        // above zero. Example: with a 60 °C maximum, a compared value of 61 is hot and 60 is not.
        if (compositeTemperatureC > settings.MaximumTemperatureCSsd)
        {
            return new BlockDeviceInfoExtensions.IsHotResult(true, compositeTemperatureC - temperatureOffsetC, settings.MaximumTemperatureCSsd,
                BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.ScannerSettings);
        }
        return new BlockDeviceInfoExtensions.IsHotResult(false, compositeTemperatureC - temperatureOffsetC, settings.MaximumTemperatureCSsd,
            BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.ScannerSettings);
    }

    /// <summary>
    /// One health log field as shown to the user: identity, display text, an optional numeric value
    /// for ignore comparisons, and a health condition. Instances come only from GetAttributes,
    /// because the constructor is internal.
    /// </summary>
    public class NvmeAttribute
    {
        /// <summary>
        /// Owner object used to look up this attribute's ignore records in the store.
        /// </summary>
        private readonly NvmeHealthInfo _nvmeHealth;

        internal NvmeAttribute(NvmeHealthInfo nvmeHealth)
        {
            _nvmeHealth = nvmeHealth;
        }

        public required string Key { get; init; }

        public required string Name { get; init; }

        public required string Description { get; init; }

        public string? HumanValue { get; init; }

        /// <summary>
        /// Raw numeric value. Only attributes that set it can be ignored up to a given value,
        /// rather than ignored outright.
        /// </summary>
        public BigInteger? CurrentValue { get; init; }

        /// <summary>
        /// Set by the IsWarning and IsCritical setters. Assigning HealthCondition directly leaves
        /// it false.
        /// </summary>
        public bool IsHealthCheck { get; internal set; }

        public HealthConditions HealthCondition { get; internal set; }

        /// <summary>
        /// Write-only switches: assigning either one marks the attribute as a health check, and
        /// false resets the condition to Healthy. Whichever of IsWarning or IsCritical is assigned
        /// last decides the condition.
        /// </summary>
        internal bool IsWarning { set { IsHealthCheck = true; HealthCondition = value == false ? HealthConditions.Healthy : HealthConditions.Warning; } }

        internal bool IsCritical { set { IsHealthCheck = true; HealthCondition = value == false ? HealthConditions.Healthy : HealthConditions.Critical; } }

        public string? HealthConditionDescription { get; set; }

        public bool CanIgnoreCurrent => CurrentValue != null;

        /// <summary>
        /// Looks up the first ignore record for this attribute's key under the owning health info.
        /// With no record, nothing is ignored. An attribute without a numeric value, or a record
        /// without one, is ignored outright. Otherwise it stays ignored only while the current
        /// value is at or below the recorded one. Example: recorded 3 and current 3 is ignored, but
        /// current 4 is not, so a rising error count shows again.
        /// </summary>
        public bool IsIgnored(Store store)
        {
            var ignore = store.GetObjects<NvmeHealthIgnoreAttributeInfo>(_nvmeHealth)
                .FirstOrDefault(ig => ig.AttributeKey == Key);
            if (ignore == null)
                return false;

            if (!CanIgnoreCurrent)
                return true;

            if (ignore.AttributeValue == null)
                return true;

            if (CurrentValue <= ignore.AttributeValue)
                return true;

            return false;
        }

        /// <summary>
        /// Healthy is 0, so a new attribute starts as Healthy until a setter changes it.
        /// </summary>
        public enum HealthConditions
        {
            Healthy = 0,
            Warning,
            Critical
        }
    }

    /// <summary>
    /// Drawn once per process from 1 up to, but not including, Int32.MaxValue. It is therefore
    /// always above zero, which trips the error warning, and it stays the same across calls, so an
    /// ignore record saved for the simulated value keeps matching during that run.
    /// </summary>
    static readonly BigInteger SimulateWarningValue = (BigInteger)Random.Shared.Next(1, Int32.MaxValue);

    /// <summary>
    /// An iterator: nothing is read from the health log or the advanced settings until the caller
    /// starts enumerating, and each enumeration builds new attribute objects.
    /// </summary>
    public static IEnumerable<NvmeAttribute> GetAttributes(this NvmeHealthInfo nvmeHealthInfo, Store store)
    {
        var settings = store.GetFirstObject<SettingsInfo>();
        var advancedSettings = global::TeldeTo.Cloud.Comm.Main.AdvancedSettings;
        var simulateWarnings = advancedSettings.GetBool(IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthNvmeWarnings);
        var simulateCriticalWarnings = advancedSettings.GetBool(IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthNvmeCriticalWarnings);

        // Only a parsed health log can be reported, so any other health info gives an empty
        // sequence.
        if (nvmeHealthInfo.HealthInfo is not LogHealthInfo hi)
            yield break;

        // https://nvmexpress.org/wp-content/uploads/NVM-Express-Base-Specification-Revision-2.1-2024.08.05-Ratified.pdf

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "SpareCapacity",
            Name = "Spare Capacity",
            Description = "This field indicates whether the the remaining spare capacity has fallen below the manufacturer defined critical threshold.",
            IsCritical = hi.CriticalWarnings.HasFlag(LogHealthInfo.CriticalWarningsEnum.SpareCapacityBelowThreshold),
            HealthConditionDescription = "The drive's available spare capacity has fallen below the manufacturer defined critical threshold. Continuing to use this drive is not recommended."
        };

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "InternalMediaErrors",
            Name = "Media Related Errors / Internal Errors",
            Description = "This field indicates whether the drive's NVMe subsystem reliability had been severely degraded, as defined by the manufacturer.",
            IsCritical = hi.CriticalWarnings.HasFlag(LogHealthInfo.CriticalWarningsEnum.NvmSubsystemReliabilityDegraded),
            HealthConditionDescription = "The drive's NVMe subsystem reliability had been severely degraded. The drive is most likely experiencing significant reliability problems and might fail at any time."
        };

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "ReadOnlyMode",
            Name = "Placed in Read-only Mode",
            Description = "This field indicates whether the drive has been put into read-only mode in order to prevent any further damage.",
            IsCritical = hi.CriticalWarnings.HasFlag(LogHealthInfo.CriticalWarningsEnum.MediaInReadOnlyMode),
            HealthConditionDescription = "The drive has been put into read-only mode. The drive is most likely experiencing significant reliability problems and might fail at any time."
        };

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "VolatileBackupFailed",
            Name = "Volatile Memory Backup Device",
            Description = "This field indicates whether the NVMe volatile memory backup device has failed.",
            IsWarning = hi.CriticalWarnings.HasFlag(LogHealthInfo.CriticalWarningsEnum.VolatileMemoryBackupFailed),
            HealthConditionDescription = "The NVMe volatile memory backup device has failed. Continuing to use this drive is not safe without a functioning volatile memory backup device."
        };

        // A threshold of zero means none was reported, so the text leaves it out.
        if (hi.AvailableSpareThreshold > 0)
        {
            yield return new NvmeAttribute(nvmeHealthInfo)
            {
                Key = "AvailableSpare",
                Name = "Available Spare",
                Description = "A normalized percentage (0 to 100%) of the remaining spare capacity available.",
                HumanValue = $"{hi.AvailableSpare:#} % (Threshold: {hi.AvailableSpareThreshold} %)"
            };
        }
        else
        {
            yield return new NvmeAttribute(nvmeHealthInfo)
            {
                Key = "AvailableSpare",
                Name = "Available Spare",
                Description = "A normalized percentage (0 to 100%) of the remaining spare capacity available.",
                HumanValue = $"{hi.AvailableSpare:#} %"
            };
        }

        // Wear is built before being yielded because its condition depends on the value.
        // HealthCondition is set directly here, so IsHealthCheck stays false for this attribute.
        var percentageUsed = new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "PercentUsed",
            Name = "Percentage Used",
            Description = "Contains a vendor specific estimate of the percentage of NVM subsystem life used based on the actual usage and the manufacturer’s prediction of NVM life. A value of 100 indicates that the estimated endurance of the NVM in the NVM subsystem has been consumed, but may not indicate an NVM subsystem failure. The value is allowed to exceed 100. Percentages greater than 254 shall be represented as 255.  This value shall be updated once per power per-on hour (when the controller is not in a sleep state).",
            HumanValue = $"{hi.PercentageUsed:#} %"
        };
        // Example: 100 or more reports the drive as past its predicted lifespan. From 90 to 99,
        // for example 93, it reports 7 % remaining. Below 90 it stays Healthy with no description.
        if (hi.PercentageUsed >= 100)
        {
            percentageUsed.HealthCondition = NvmeAttribute.HealthConditions.Warning;
            percentageUsed.HealthConditionDescription = $"The NVM subsystem is operating past the manufacturer's estimated predicted lifespan at {hi.PercentageUsed:#} %.";
        }
        else if (hi.PercentageUsed >= 90)
        {
            percentageUsed.HealthCondition = NvmeAttribute.HealthConditions.Warning;
            percentageUsed.HealthConditionDescription = $"The estimated remaining life of this NVM subsystem is {100 - hi.PercentageUsed:#} % based on the manufacturers predicted lifespan of this drive.";
        }
        yield return percentageUsed;

        // The raw value is shown with digit grouping and again through Str.ToHumanSize with
        // decimal units.
        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "BytesRead",
            Name = "Bytes Read",
            Description = "Contains the number of bytes the host has read from the controller; this value does not include metadata.",
            HumanValue = $"{hi.DataUnitsRead:#,0} B ({Str.ToHumanSize(hi.DataUnitsRead, IsDecimal: true)})"
        };

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "BytesWritten",
            Name = "Bytes Written",
            Description = "Contains the number of bytes the host has written to the controller; this value does not include metadata. Write Uncorrectable commands shall not impact this value.",
            HumanValue = $"{hi.DataUnitsWritten:#,0} B ({Str.ToHumanSize(hi.DataUnitsWritten, IsDecimal: true)})"
        };

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "HostReadCommands",
            Name = "Host Read Commands",
            Description = "Contains the number of read commands completed by the controller.",
            HumanValue = $"{hi.HostReadCommands:#,0}"
        };

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "HostWriteCommands",
            Name = "Host Write Commands",
            Description = "Contains the number of write commands completed by the controller.",
            HumanValue = $"{hi.HostWriteCommands:#,0}"
        };

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "PowerCycles",
            Name = "Power Cycles",
            Description = "Contains the number of power cycles.",
            HumanValue = $"{hi.PowerCycles:#,0}"
        };

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "UnsafeShutdowns",
            Name = "Unsafe Shutdowns",
            Description = "Contains the number of unsafe shutdowns. This count is incremented when a shutdown notification is not received prior to loss of power.",
            HumanValue = $"{hi.UnsafeShutdowns:#,0}"
        };

        // When either simulation switch is on, the fixed random value replaces the real count, so
        // the attribute shows and compares a non-zero error count.
        var mediaDataIntegrityErrors = (simulateWarnings || simulateCriticalWarnings) ? SimulateWarningValue : hi.MediaAndDataIntegrityErrors;
        var mediaDataIntegrityAttrib = new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "MediaDataIntegrityErrors",
            Name = "Media and Data Integrity Errors",
            Description = "Contains the number of occurrences where the controller detected an unrecovered data integrity error.  Errors such as uncorrectable ECC, CRC checksum failure, or LBA tag mismatch are included in this field.",
            HumanValue = $"{mediaDataIntegrityErrors:#,0}",
            CurrentValue = mediaDataIntegrityErrors,
            IsWarning = mediaDataIntegrityErrors > 0,
            HealthConditionDescription = "At least one media / data integrity error is being reported by the controller."
        };
        // The critical simulation wins when both switches are on. Either branch replaces the
        // description so the report says the error is simulated.
        if (simulateCriticalWarnings)
        {
            mediaDataIntegrityAttrib.IsCritical = true;
            mediaDataIntegrityAttrib.HealthConditionDescription = "A simulated critical media / data integrity error is being reported by the controller.";
        }
        else if (simulateWarnings)
        {
            mediaDataIntegrityAttrib.IsWarning = true;
            mediaDataIntegrityAttrib.HealthConditionDescription = "A simulated media / data integrity error is being reported by the controller.";
        }
        yield return mediaDataIntegrityAttrib;

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "LightThrottleOverheating",
            Name = "Throttled Due to Overheating (light throttling)",
            Description = "Contains the number of times the controller transitioned to lower power active power states or performed vendor specific thermal management actions while minimizing the impact on performance in order to attempt to reduce the Composite Temperature because of the host controlled thermal management feature. This counter shall not wrap once it reaches its maximum value. A value of zero, indicates that this transition has never occurred or this field is not implemented.",
            HumanValue = $"{hi.ThermalManagementTemperature1TransitionCount:#,0}"
        };

        // The total-time entries are only added once a transition has been counted, so a zero
        // count yields just the counter.
        if (hi.ThermalManagementTemperature1TransitionCount > 0)
        {
            yield return new NvmeAttribute(nvmeHealthInfo)
            {
                Key = "LightThrottleTimeOverheating",
                Name = "Total Time Throttling Due to Overheating (light throttling)",
                Description = "Contains the total time that the controller had transitioned to lower power active power states or performed vendor specific thermal management actions while minimizing the impact on performance in order to attempt to reduce the Composite Temperature because of the host controlled thermal management feature. This counter shall not wrap once it reaches its maximum value. A value of zero, indicates that this transition has never occurred or this field is not implemented.",
                HumanValue = $"{hi.TotalTimeForThermalManagementTemperature1}"
            };
        }

        yield return new NvmeAttribute(nvmeHealthInfo)
        {
            Key = "HeavyThrottleOverheating",
            Name = "Throttled Due to Overheating (heavy throttling)",
            Description = "Contains the number of times the controller transitioned to lower power active power states or performed vendor specific thermal management actions regardless of the impact on performance (e.g., heavy throttling) in order to attempt to reduce the Composite Temperature because of the host controlled thermal management feature. This counter shall not wrap once it reaches its maximum value. A value of zero, indicates that this transition has never occurred or this field is not implemented.",
            HumanValue = $"{hi.ThermalManagementTemperature2TransitionCount:#,0}"
        };

        if (hi.ThermalManagementTemperature2TransitionCount > 0)
        {
            yield return new NvmeAttribute(nvmeHealthInfo)
            {
                Key = "HeavyThrottleTimeOverheating",
                Name = "Total Time Throttling Due to Overheating (heavy throttling)",
                Description = "Contains the total time that the controller had transitioned to lower power active power states or performed vendor specific thermal management actions regardless of the impact on performance (e.g., heavy throttling) in order to attempt to reduce the Composite Temperature because of the host controlled thermal management feature. This counter shall not wrap once it reaches its maximum value. A value of zero, indicates that this transition has never occurred or this field is not implemented.",
                HumanValue = $"{hi.TotalTimeForThermalManagementTemperature2}"
            };
        }
    }

    /// <summary>
    /// Returns false at once when health data is unavailable. Otherwise the lazy attribute sequence
    /// is enumerated inside the store's lock context, because both GetAttributes and IsIgnored read
    /// the store. Any stops at the first non-ignored Warning. Critical attributes do not count
    /// here, so a drive with only critical entries returns false, and IsAnyCritical has to be
    /// checked separately.
    /// </summary>
    public static bool IsAnyWarnings(this NvmeHealthInfo nvmeHealthInfo, Store store)
    {
        if (!nvmeHealthInfo.IsAvailable)
            return false;

        using (store.UsingLockContext())
        {
            var attribs = nvmeHealthInfo.GetAttributes(store);
            return attribs.Any(a => a.HealthCondition == NvmeAttribute.HealthConditions.Warning && a.IsIgnored(store) == false);
        }
    }

    /// <summary>
    /// The same as IsAnyWarnings, but it matches only non-ignored attributes whose condition is
    /// Critical, and it also holds the store's lock context during the lazy enumeration.
    /// </summary>
    public static bool IsAnyCritical(this NvmeHealthInfo nvmeHealthInfo, Store store)
    {
        if (!nvmeHealthInfo.IsAvailable)
            return false;

        using (store.UsingLockContext())
        {
            var attribs = nvmeHealthInfo.GetAttributes(store);
            return attribs.Any(a => a.HealthCondition == NvmeAttribute.HealthConditions.Critical && a.IsIgnored(store) == false);
        }
    }
}
