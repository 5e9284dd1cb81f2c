/*
 * Wraps one SMART attribute and its threshold for a block device as a bindable view model. It
 * turns the attribute's current value, lowest value, threshold, warning checks and ignore rules
 * into display text, image names and brush names. Per-device settings, global settings and SMART
 * health records are looked up in the shared Store each time a property that needs them is read,
 * inside the store's lock context where several lookups must agree. Threshold and warning checks
 * feed the error, ignore, warning and valid states, which pick the summary image and background
 * brush in a fixed priority order. The gauge properties scale the attribute's normalized value and
 * the manufacturer limit into one bar.
 */
using CyriLio.Info.Acs.Smart;
using BelviRo.Extensions;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;
using System;
using System.ComponentModel;
using System.Linq;
using System.Text;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner.OnDeviceHealth
{
    /// <summary>
    /// Every property is computed on read, with no cached state beyond the three fields. OnChanged
    /// raises PropertyChanged with an empty property name, which WPF-style binding treats as a
    /// change to all properties.
    /// </summary>
    public class SmartHealthAttributeDataInfo : INotifyPropertyChanged
    {
        /// <summary>
        /// Source of nearly every display value. The constructor rejects null, so the getters
        /// dereference it without checks.
        /// </summary>
        private CyriLio.Info.Acs.Smart.SmartAttributeThresholdPair _attributeThresholdPair;
        /// <summary>
        /// Its Item is the key for the per-device settings and SMART health lookups, and the
        /// receiver of the IsHot temperature check.
        /// </summary>
        private BlockDeviceDataInfo _blockDeviceDataInfo;

        /// <summary>
        /// Captured from Main.Store at construction; all lookups and lock contexts go through it.
        /// </summary>
        private BelviRo.OmniStore.Store _store;

        public event PropertyChangedEventHandler PropertyChanged;

        private SmartVendorAttribute.WarningTypes WarningType { get { return _attributeThresholdPair.Attribute.Meaning.Warning; } }

        /// <summary>
        /// Looked up again on every access and may be null when the device has no settings record.
        /// </summary>
        private BlockDeviceSettingsInfo DeviceSettingsInfo { get { return Store.GetFirstObject<BlockDeviceSettingsInfo>(_blockDeviceDataInfo.Item); } }
        private SettingsInfo SettingsInfo { get { return Store.GetFirstObject<SettingsInfo>(); } }
        private SmartHealthInfo SmartHealthInfo { get { return Store.GetFirstObject<SmartHealthInfo>(_blockDeviceDataInfo.Item); } }
        /// <summary>
        /// Meanings are stored under the health record, so this returns null without a lookup when
        /// no health record exists. It reads SmartHealthInfo twice, which means two store lookups.
        /// </summary>
        private SmartMeaningsInfo SmartMeaningsInfo { get { if (SmartHealthInfo == null) return null; return Store.GetFirstObject<SmartMeaningsInfo>(SmartHealthInfo); } }

        /// <summary>
        /// Only the ignore rules whose AttributeId matches this attribute's native ID. Returns an
        /// empty array rather than null when settings or the rule list are missing, so callers can
        /// use Any and FirstOrDefault directly.
        /// </summary>
        public BlockDeviceSettingsInfo.SmartWarningIgnore[] SmartWarningIgnores
        {
            get
            {
                // Holds the lock so the settings record is not swapped between the null check and
                // the filter.
                using (Store.UsingLockContext())
                {
                    var deviceSettingsInfo = DeviceSettingsInfo;
                    if (deviceSettingsInfo?.SmartWarningIgnores == null) return [];

                    return deviceSettingsInfo.SmartWarningIgnores.Where(ig => ig.AttributeId == _attributeThresholdPair.Attribute.Native.ID).ToArray();
                }
            }
        }
        public string ImageName
        {
            get
            {
                // Priority order is error, ignore, warning, then "cloud" for attributes with
                // manufacturer limits or a manufacturer maximum temperature, else good. For
                // example, a pre-failure attribute past its threshold shows "critical" even when a
                // warning on it is also ignored.
                if (IsInErrorState)
                    return "critical";
                else if (IsInIgnoreState)
                    return "na";
                else if (IsInWarningState)
                    return "warning";
                else if (HasMeaningLimits || HasMeaningMaximumTemperature)
                    return "cloud";
                else
                    return "good";
            }
        }
        /// <summary>
        /// Null unless HasWarning(false) reports a warning, so the tooltip only appears for raised
        /// warnings.
        /// </summary>
        public string WarningTooltip { get { if (_attributeThresholdPair.Attribute.HasWarning(false).Result == false) return null; return _attributeThresholdPair.Attribute.GetWarningHumanText(); } }
        public SmartVendorAttribute.RawHumanFormats RawHumanFormat { get { return _attributeThresholdPair.Attribute.Meaning.Format; } }
        public string RawHumanText { get { return _attributeThresholdPair.Attribute.GetRawHumanText(); } }
        public string Name { get { return _attributeThresholdPair.Attribute.Meaning.Name; } }
        /// <summary>
        /// The native attribute ID as a decimal string.
        /// </summary>
        public string Key { get { var native = _attributeThresholdPair.Attribute.Native; return native.ID.ToString(); } }
        public string Description { get { return _attributeThresholdPair.Attribute.Description; } }
        public string AttributeType { get { return _attributeThresholdPair.Attribute.IsPreFailureType ? "Pre-failure" : "Advisory"; } }
        /// <summary>
        /// Current normalized value; ComparativeMeasure is the lowest recorded value
        /// (Native.Minimum), labelled "Lowest" in GraphTooltip.
        /// </summary>
        public int FeaturedMeasure { get { return _attributeThresholdPair.Attribute.Native.Value; } }
        public int ComparativeMeasure { get { return _attributeThresholdPair.Attribute.Native.Minimum; } }
        /// <summary>
        /// Critical only for pre-failure attributes currently past threshold; advisory attributes
        /// past threshold keep the normal brush. ComparativeMeasureBrushName uses WasPastThreshold
        /// instead, so it tracks the lowest value.
        /// </summary>
        public string FeaturedMeasureBrushName { get { return (_attributeThresholdPair.Attribute.IsPreFailureType && _attributeThresholdPair.IsPastThreshold()) ? ("BrushOnBackgroundCritical") : ("BrushOnBackground"); } }
        public string ComparativeMeasureBrushName { get { return (_attributeThresholdPair.Attribute.IsPreFailureType && _attributeThresholdPair.WasPastThreshold()) ? ("BrushOnBackgroundCritical") : ("BrushOnBackground"); } }
        /// <summary>
        /// Null for advisory attributes, so no threshold marker is drawn for them.
        /// </summary>
        public int? QualitativeMeasure { get { if (_attributeThresholdPair.Attribute.IsPreFailureType == false) return null; return (int)_attributeThresholdPair.Threshold.Native.Value; } }
        /// <summary>
        /// Range is fixed at 0 to 255, the span of a normalized SMART value.
        /// </summary>
        public string GraphTooltip { get { return $"Type: {AttributeType}\r\nRange: 0 to 255\r\nValue: {_attributeThresholdPair.Attribute.Native.Value}\r\nThreshold: {_attributeThresholdPair.Threshold.Native.Value}\r\nLowest: {_attributeThresholdPair.Attribute.Native.Minimum}"; } }
        /// <summary>
        /// Current value as a share of 255, with 255.0 forcing floating division. Example: value
        /// 100 gives 100 / 255 * 100 = 39.21..., shown as "39.2%"; value 255 gives "100.0%".
        /// </summary>
        public string PercentText { get { return $"{(_attributeThresholdPair.Attribute.Native.Value / 255.0 * 100.0):0.0}%"; } }
        public string PercentBrushName { get { return (_attributeThresholdPair.Attribute.IsPreFailureType && _attributeThresholdPair.IsPastThreshold()) ? ("BrushOnBackgroundCritical") : ("BrushOnBackground"); } }

        /// <summary>
        /// IsTypeKnown and IsWarningCheckPresent compare the attribute's meaning with None, so both
        /// are false for attributes with no known meaning.
        /// </summary>
        public bool IsTypeKnown { get { return _attributeThresholdPair.Attribute.Meaning.AttributeType != SmartVendorAttribute.AttributeTypes.None; } }
        public bool IsWarningCheckPresent { get { return _attributeThresholdPair.Attribute.Meaning.Warning != SmartVendorAttribute.WarningTypes.None; } }
        public bool HasMeaningLimits { get { return _attributeThresholdPair.Attribute.HasMeaningLimits; } }
        /// <summary>
        /// True only for a disk temperature attribute whose meanings publish a maximum operating
        /// temperature, and only when IsHot chose those meanings as its temperature source. All
        /// four store records are checked first so IsHot is only called once they exist; the lock
        /// covers every lookup and the IsHot call.
        /// </summary>
        public bool HasMeaningMaximumTemperature
        {
            get
            {
                using (Store.UsingLockContext())
                {
                    var attributeMeaning = _attributeThresholdPair.Attribute.Meaning;
                    if (attributeMeaning == null) return false;

                    if (attributeMeaning.AttributeType != SmartVendorAttribute.AttributeTypes.DiskTemperature) return false;

                    var meanings = attributeMeaning.Meanings;
                    if (meanings == null) return false;

                    if (meanings.MaximumOperatingTemperatureC == null) return false;

                    if (SettingsInfo == null) return false;
                    if (DeviceSettingsInfo == null) return false;
                    if (SmartHealthInfo == null) return false;
                    if (SmartMeaningsInfo == null) return false;

                    return _blockDeviceDataInfo.Item.IsHot(Store).TemperatureSource == BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.MeaningsTemperatureC;
                }
            }
        }
        public bool IsWarningRaised { get { return _attributeThresholdPair.Attribute.HasWarning(false).Result; } }
        /// <summary>
        /// A warning that HasWarning(false) hides but HasWarning(true) reports is treated as
        /// ignored.
        /// </summary>
        public bool IsWarningIgnored { get { return !_attributeThresholdPair.Attribute.HasWarning(false).Result && _attributeThresholdPair.Attribute.HasWarning(true).Result; } }
        /// <summary>
        /// Permanent when any rule for this attribute has the IgnoreAllValues type.
        /// </summary>
        public bool IsWarningIgnoredPermanently { get { return SmartWarningIgnores.Any(ig => ig.IgnoreType == BlockDeviceSettingsInfo.SmartWarningIgnore.IgnoreTypes.IgnoreAllValues); } }
        public bool IsPreFail { get { return _attributeThresholdPair.Attribute.IsPreFailureType; } }
        public bool IsPastThreshold { get { return _attributeThresholdPair.IsPastThreshold(); } }
        /// <summary>
        /// Same pattern as IsWarningIgnored: past threshold only when IsPastThreshold is passed
        /// true.
        /// </summary>
        public bool IsPastThresholdBeingIgnored { get { return !_attributeThresholdPair.IsPastThreshold() && _attributeThresholdPair.IsPastThreshold(true); } }

        /// <summary>
        /// First IgnoreThreshold rule for this attribute. PastThresholdPermanentIgnoreRule also
        /// requires ThresholdValue 0, which ThresholdStatusText reports as a permanent ignore, and
        /// skips null entries.
        /// </summary>
        public BlockDeviceSettingsInfo.SmartWarningIgnore PastThresholdIgnoreRule { get { return SmartWarningIgnores.FirstOrDefault(ig => ig.IgnoreType == BlockDeviceSettingsInfo.SmartWarningIgnore.IgnoreTypes.IgnoreThreshold); } }
        public BlockDeviceSettingsInfo.SmartWarningIgnore PastThresholdPermanentIgnoreRule { get { return SmartWarningIgnores.FirstOrDefault(ig => ig != null && ig.IgnoreType == BlockDeviceSettingsInfo.SmartWarningIgnore.IgnoreTypes.IgnoreThreshold && ig.ThresholdValue == 0); } }

        /// <summary>
        /// An advisory attribute past its threshold counts as a warning, while a pre-failure one
        /// past its threshold is an error instead.
        /// </summary>
        public bool IsInWarningState { get { return IsWarningRaised || (IsPastThreshold && !IsPreFail); } }
        public bool IsInErrorState { get { return (IsPastThreshold && IsPreFail); } }
        public bool IsInIgnoreState { get { return (IsPastThresholdBeingIgnored || IsWarningIgnored); } }
        /// <summary>
        /// Valid when a warning check exists and has not fired, or when the attribute type is
        /// known.
        /// </summary>
        public bool IsInAValidState { get { return (IsWarningCheckPresent && !IsWarningRaised) || IsTypeKnown; } }
        /// <summary>
        /// Same priority as ImageName, except the last two steps use IsInAValidState instead of
        /// limits and temperature.
        /// </summary>
        public string BackgroundBrushName
        {
            get
            {
                if (IsInErrorState)
                    return "BrushBackgroundAttributeError";
                else if (IsInIgnoreState)
                    return "BrushBackgroundAttributeIgnore";
                else if (IsInWarningState)
                    return "BrushBackgroundAttributeWarning";
                else if (IsInAValidState)
                    return "BrushBackgroundAttributeValid";
                else
                    return "BrushBackgroundAttribute";
            }
        }

        /// <summary>
        /// The threshold row is shown for every attribute.
        /// </summary>
        public bool ThresholdStatusVisibility { get { return true; } }
        /// <summary>
        /// An ignore-threshold rule shows "na" even while the attribute is within tolerance.
        /// </summary>
        public string ThresholdStatusImageName
        {
            get
            {
                if (IsPastThreshold)
                {
                    return IsPreFail ? "critical" : "warning";
                }
                if (PastThresholdIgnoreRule != null) return "na";
                return "good";
            }
        }
        /// <summary>
        /// Three cases: past threshold now, past threshold but ignored, or within tolerance with
        /// notes appended. Example: a pre-failure attribute with no rules, within tolerance, gives
        /// the tolerance sentence, the critical-attribute sentence, then "Longer bars are better."
        /// </summary>
        public string ThresholdStatusText
        {
            get
            {
                if (IsPastThreshold)
                {
                    if (IsPreFail) return "According to the manufacturer specified rules, this attribute is indicating that disk failure is imminent. This disk will stop functioning within 24 hours.";
                    return "Even though the disk is not in danger of imminent failure, the disk is operating past manufacturer specified tolerances. This can be due to age or hardware problems.";
                }

                if (IsPastThresholdBeingIgnored)
                {
                    // A rule with ThresholdValue 0 is the permanent ignore; any other
                    // IgnoreThreshold rule is described as notifying when things get worse.
                    if (PastThresholdPermanentIgnoreRule != null) return "The disk is operating past manufacturer specified tolerances. You have chosen to ignore this permanently.";
                    return "The disk is operating past manufacturer specified tolerances. You will be notified if the condition gets worse.";
                }

                var sb = new StringBuilder();
                sb.Append("The disk is operating within manufacturer specified tolerances.");

                if (PastThresholdIgnoreRule != null)
                {
                    if (PastThresholdPermanentIgnoreRule != null)
                        sb.Append(" You have chosen to ignore when the disk operates past manufacturer specified tolerances.");
                    else
                        sb.Append($" You have chosen to ignore when the disk operates past manufacturer specified tolerances, up to a certain threshold ({PastThresholdIgnoreRule.ThresholdValue}). You will be notified if the condition gets worse.");
                }

                if (IsPreFail) sb.Append(" According to the manufacturer, this is a critical attribute that determines whether the disk has failed.");

                sb.Append(" Longer bars are better.");
                return sb.ToString();
            }
        }

        /// <summary>
        /// The warning row is shown only for attributes whose meaning defines a warning check.
        /// </summary>
        public bool WarningStatusVisibility { get { return IsWarningCheckPresent; } }
        /// <summary>
        /// Priority is raised, ignored, has limits, then good, mirroring WarningStatusText.
        /// </summary>
        public string WarningStatusImageName
        {
            get
            {
                if (IsWarningRaised) return "warning";
                if (IsWarningIgnored) return "na";
                if (HasMeaningLimits) return "cloud";
                return "good";
            }
        }
        public string WarningStatusText
        {
            get
            {
                // Prefers the attribute's own warning text; falls back to generic text when
                // GetWarningHumanText returns null. The limits sentence is appended in both cases
                // when manufacturer limits apply.
                if (IsWarningRaised)
                {
                    var typedWarning = _attributeThresholdPair.Attribute.GetWarningHumanText();
                    if (typedWarning != null)
                    {
                        if (!HasMeaningLimits) return typedWarning;
                        return typedWarning + " The interpreted value is being compared to the published manufacturer specifications for this model.";
                    }

                    if (!HasMeaningLimits) return "The interpreted value of this attribute is indicating possible disk trouble.";
                    return "The interpreted value of this attribute is indicating possible disk trouble. The interpreted value is being compared to the published manufacturer specifications for this model.";
                }

                if (IsWarningIgnored)
                {
                    if (IsWarningIgnoredPermanently)
                        return "The interpreted value of this attribute is indicating possible disk trouble. You have chosen to ignore this permanently.";
                    return "The interpreted value of this attribute is indicating possible disk trouble. You will be notified if the condition gets worse.";
                }

                if (HasMeaningLimits)
                    return "The interpreted value of this attribute is within expected tolerances. The interpreted value is being compared to the published manufacturer specifications for this model.";

                return "The interpreted value of this attribute is within expected tolerances.";
            }
        }
        /// <summary>
        /// Shown only when limits exist and both normalized values are available, the same
        /// conditions under which the other gauge properties return real values.
        /// </summary>
        public bool WarningValueGaugeVisibility
        {
            get
            {
                var attributeThresholdPair = _attributeThresholdPair;
                var attribute = attributeThresholdPair.Attribute;

                if (attribute.HasMeaningLimits == false) return false;
                if (attribute.GetAttributeTypeNormalizedValue() == null) return false;
                if (attribute.GetMeaningLimitNormalizedValue() == null) return false;

                return true;
            }
        }
        public double WarningValueGaugeMax
        {
            get
            {
                var attributeThresholdPair = _attributeThresholdPair;
                var attribute = attributeThresholdPair.Attribute;

                if (attribute.HasMeaningLimits == false) return 0.0;
                var valueNormalized = attribute.GetAttributeTypeNormalizedValue();
                var limitNormalized = attribute.GetMeaningLimitNormalizedValue();
                if (valueNormalized == null) return 0.0;
                if (limitNormalized == null) return 0.0;

                // Example: value 40,000 and limit 50,000 give max 50,000 and a gauge end of
                // 55,000.
                var max = Math.Max(valueNormalized.Value, limitNormalized.Value);

                // Add some headroom for visualization purposes.
                return max + (max * 0.1);
            }
        }
        public double WarningValueGaugeTickStep
        {
            get
            {
                // I don't think any of these values go past 1 billion, so we can stop there...
                var max = WarningValueGaugeMax;
                // Picks the power of ten one decade below the max's own decade. Example: max
                // 55,000 is under 100,000, so the step is 10,000 and the bar gets five ticks; a
                // hidden gauge with max 0 gets 100.
                if (max < 1000) return 100;
                if (max < 10000) return 1_000;
                if (max < 100000) return 10_000;
                if (max < 1000000) return 100_000;
                if (max < 10000000) return 1_000_000;
                if (max < 100000000) return 10_000_000;
                if (max < 1000000000) return 100_000_000;
                return 1_000_000_000;

            }
        }
        public double WarningValueGaugeValue
        {
            get
            {
                // Falls back to 0.0 when the attribute has no normalized value.
                return _attributeThresholdPair.Attribute.GetAttributeTypeNormalizedValue() ?? 0.0;
            }
        }
        public double WarningValueGaugeDangerRangeMin
        {
            get
            {
                // Start of the danger range is the manufacturer limit, or 0.0 when it is missing.
                return _attributeThresholdPair.Attribute.GetMeaningLimitNormalizedValue() ?? 0.0;
            }
        }
        public double WarningValueGaugeDangerRangeStartWidth
        {
            get
            {
                // Returns 0.0 when max is 0 so the division below never divides by zero.
                var max = WarningValueGaugeMax;
                if (max == 0.0) return 0.0;

                // Maps the limit's fraction of the gauge into 0.05 to 0.5. Example: limit 50,000
                // and max 55,000 give 0.909, then 0.909 * 0.9 + 0.1 = 0.918, halved to 0.459.
                var minPercentage = WarningValueGaugeDangerRangeMin / max;

                var offset = minPercentage * 0.9 + 0.1;
                offset *= 0.5;
                return offset;
            }
        }
        /// <summary>
        /// Visible only when the text below is non-empty, that is for load-cycle and power-on-time
        /// limits.
        /// </summary>
        public bool WarningMeaningLimitVisibility { get { return string.IsNullOrEmpty(WarningMeaningLimitText) == false; } }
        public string WarningMeaningLimitText
        {
            get
            {
                var attributeThresholdPair = _attributeThresholdPair;
                var attribute = attributeThresholdPair.Attribute;

                if (attribute.HasMeaningLimits == false) return null;

                var valueNormalized = attribute.GetAttributeTypeNormalizedValue();
                if (valueNormalized == null) return null;

                var limitNormalized = attribute.GetMeaningLimitNormalizedValue();
                if (limitNormalized == null) return null;
                var limitNormalizedValue = limitNormalized.Value;

                var warningType = attribute.Meaning.Warning;
                // Only the load-cycle and power-on-time warning types have limit text; every other
                // type returns null, which hides the row.
                switch (warningType)
                {
                    case SmartVendorAttribute.WarningTypes.LoadCycleCount:
                        return $"Maximum load cycles: {limitNormalizedValue:#,0}";
                    case SmartVendorAttribute.WarningTypes.PowerOnTime:
                        // The limit's normalized value is read as milliseconds and shown as a
                        // human time span.
                        return "MTBF: " + BelviRo.Str.ToHumanTimespan(TimeSpan.FromMilliseconds(limitNormalizedValue)) + ".";
                    default:
                        return null;
                }
            }
        }
        /// <summary>
        /// True when the raised-warning check reports the manufacturer limit itself was exceeded;
        /// both limit brushes switch to their error variants.
        /// </summary>
        public bool IsWarningMeaningLimitExceeded { get { return _attributeThresholdPair.Attribute.HasWarning(false).ExceededMeaningLimit; } }
        public string WarningMeaningLimitBackgroundName { get { if (IsWarningMeaningLimitExceeded) return "BrushBackgroundAttributeError"; return "BrushBackgroundAttributeInfo"; } }
        public string WarningMeaningLimitForegroundName { get { if (IsWarningMeaningLimitExceeded) return "BrushOnBackgroundCritical"; return "BrushOnBackground"; } }

        public bool AttributeTypedStatusVisibility { get { return IsTypeKnown; } }
        public string AttributeTypedStatusImageName { get { return "good"; } }
        public string AttributeTypedStatusText { get { return "This attribute provides important information about the disk's function."; } }

        /// <summary>
        /// The temperature row is shown only for disk temperature attributes.
        /// </summary>
        public bool TemperatureWarningStatusVisibility { get { return _attributeThresholdPair.Attribute.Meaning.AttributeType == SmartVendorAttribute.AttributeTypes.DiskTemperature; } }
        public string TemperatureWarningStatusImageName { get { return "heat"; } }
        /// <summary>
        /// Null until all four store records exist; otherwise describes which source IsHot used for
        /// the maximum temperature. Only the meanings, SCT and device statistics sources add a
        /// separate warning-temperature sentence, and only when WarningTemperatureC is set.
        /// </summary>
        public string TemperatureWarningStatusText
        {
            get
            {
                // The lock keeps the record checks and the IsHot call consistent with each other.
                using (Store.UsingLockContext())
                {
                    if (SettingsInfo == null) return null;
                    if (DeviceSettingsInfo == null) return null;
                    if (SmartHealthInfo == null) return null;
                    if (SmartMeaningsInfo == null) return null;

                    var isHotResult = _blockDeviceDataInfo.Item.IsHot(Store);
                    switch (isHotResult.TemperatureSource)
                    {
                        case BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DiskSettings:
                            return isHotResult.MaximumTemperatureC != null ? $"The maximum operating temperature of this disk is {isHotResult.MaximumTemperatureC.ToTemperatureText()}, as defined in disk settings." : "The maximum operating temperature of this disk is defined in disk settings.";
                        case BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.MeaningsTemperatureC:
                            if (isHotResult.MaximumTemperatureC != null)
                            {
                                var sb = new StringBuilder();
                                sb.Append($"The maximum operating temperature of this disk is {isHotResult.MaximumTemperatureC.ToTemperatureText()}, as published in the manufacturer specifications for this model.");
                                if (isHotResult.WarningTemperatureC != null)
                                {
                                    sb.Append($" A warning will be issued if the temperature of this disk exceeds {isHotResult.WarningTemperatureC.ToTemperatureText()}.");
                                }
                                return sb.ToString();
                            }
                            return "The maximum operating temperature of this disk is published in the manufacturer specifications for this model.";
                        case BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.ScannerSettings:
                            return isHotResult.MaximumTemperatureC != null ? $"The maximum operating temperature of this disk is {isHotResult.MaximumTemperatureC.ToTemperatureText()}, as defined in settings." : "The maximum operating temperature of this disk is defined in settings.";
                        case BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.SctTemperatureC:
                            if (isHotResult.MaximumTemperatureC != null)
                            {
                                var sb = new StringBuilder();
                                sb.Append($"The maximum operating temperature of this disk is {isHotResult.MaximumTemperatureC.ToTemperatureText()}, as defined by the SCT (SMART Command Transport).");
                                if (isHotResult.WarningTemperatureC != null)
                                {
                                    sb.Append($" A warning will be issued if the temperature of this disk exceeds {isHotResult.WarningTemperatureC.ToTemperatureText()}.");
                                }
                                return sb.ToString();
                            }
                            return "The maximum operating temperature of this disk is defined by the SCT (SMART Command Transport).";
                        case BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.TemperatureAttribute:
                            // The attribute and NVMe health log sources reuse the maximum
                            // temperature as the warning threshold in the text.
                            return isHotResult.MaximumTemperatureC != null ? $"The maximum operating temperature of this disk is {isHotResult.MaximumTemperatureC.ToTemperatureText()}, as defined by the SMART attribute. A temperature warning will be issued if this attribute exceeds {isHotResult.MaximumTemperatureC.ToTemperatureText()}." : "The maximum operating temperature of this disk is defined by the SMART attribute. A temperature warning will be issued if this attribute exceeds the defined threshold.";
                        case BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.NvmeHealthLog:
                            return isHotResult.MaximumTemperatureC != null ? $"The maximum operating temperature of this disk is {isHotResult.MaximumTemperatureC.ToTemperatureText()}, as defined by the NVMe health log. A temperature warning will be issued if this attribute exceeds {isHotResult.MaximumTemperatureC.ToTemperatureText()}." : "The maximum operating temperature of this disk is defined by the NVMe health log. A temperature warning will be issued if this attribute exceeds the defined threshold.";
                        case BlockDeviceInfoExtensions.IsHotResult.TemperatureSources.DeviceStatisticsLog:
                            if (isHotResult.MaximumTemperatureC != null)
                            {
                                var sb = new StringBuilder();
                                sb.Append($"The maximum operating temperature of this disk is {isHotResult.MaximumTemperatureC.ToTemperatureText()}, as defined by the device statistics log.");
                                if (isHotResult.WarningTemperatureC != null)
                                {
                                    sb.Append($" A warning will be issued if the temperature of this disk exceeds {isHotResult.WarningTemperatureC.ToTemperatureText()}.");
                                }
                                return sb.ToString();
                            }
                            return "The maximum operating temperature of this disk is defined by the device statistics log.";
                        // Any other source falls back to a not-available message.
                        default:
                            return "The maximum operating temperature of this disk is not available.";
                    }
                }
            }
        }

        private Store Store { get { return _store; } }

        /// <summary>
        /// Checks Main.Store first, throwing InvalidOperationException when it is null, then
        /// rejects null arguments with ArgumentNullException, so an instance never exists without
        /// all three fields set.
        /// </summary>
        public SmartHealthAttributeDataInfo(CyriLio.Info.Acs.Smart.SmartAttributeThresholdPair attributeThresholdPair, BlockDeviceDataInfo blockDeviceDataInfo)
        {
            _store = Main.Store ?? throw new InvalidOperationException("Main.Store is not initialized.");
            _attributeThresholdPair = attributeThresholdPair ?? throw new ArgumentNullException(nameof(attributeThresholdPair));
            _blockDeviceDataInfo = blockDeviceDataInfo ?? throw new ArgumentNullException(nameof(blockDeviceDataInfo));
        }
        /// <summary>
        /// The empty property name tells bound views to refresh every property at once, which suits
        /// a class whose values are all computed on read.
        /// </summary>
        private void OnChanged()
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(""));
        }
    }
}
