/*
 * Holds SMART attribute meanings and drive-level figures received from the cloud service, and
 * adapts them for SMART evaluation. FromCloudService copies a GetSmartMeaningsReturnInfo into an
 * init-only record, stamped with the caller's persistent key and the current UTC time. The nested
 * SmartAttributeMeaningsFromComm answers per-attribute questions from that record. It falls back
 * to a default meanings table for ids it lacks or text it cannot parse, and applies per-device
 * ignore and threshold settings from a BlockDeviceSettingsInfo.
 */
using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.BitFlock;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth
{
    /// <summary>
    /// Quick access information about the current SMART warnings.
    /// </summary>
    [CloudSynchronizationRule(SynchronizationType = SynchronizationTypes.None)]
    public class SmartMeaningsInfo : CloudStorableChildInfo<SmartHealthInfo>
    {
        public string GroupName { get; init; }
        public bool? IsSsd { get; init; }
        public int? MaximumLoadUnloadCycles { get; init; }
        public int? MaximumOperatingTemperatureC { get; init; }
        public long? MtbfHours { get; init; }
        public string MetadataWarning { get; init; }
        public int? WarrantyMonths { get; init; }
        public int? CdlMonths { get; init; }
        public int? CdlGbPerDay { get; init; }
        public double? Afr { get; init; }
        public string[] Firmwares { get; init; }

        /// <summary>
        /// Map of Id to SmartMeaning.
        /// </summary>
        public Dictionary<int, SmartMeaning> Meanings { get; init; } = new Dictionary<int, SmartMeaning>();

        /// <summary>
        /// Each cloud meaning becomes a SmartMeaning under the same dictionary key. Firmwares
        /// receives the cloud array itself rather than a copy. A null cloud.Meanings makes
        /// ToDictionary throw ArgumentNullException. UpdatedAt records when this copy was made, not
        /// when the cloud data changed.
        /// </summary>
        public static SmartMeaningsInfo FromCloudService(GetSmartMeaningsReturnInfo cloud, string persistentKey)
        {
            return new SmartMeaningsInfo
            {
                GroupName = cloud.GroupName,
                IsSsd = cloud.IsSsd,
                MaximumLoadUnloadCycles = cloud.MaximumLoadUnloadCycles,
                MaximumOperatingTemperatureC = cloud.MaximumOperatingTemperatureC,
                MtbfHours = cloud.MtbfHours,
                MetadataWarning = cloud.MetadataWarning,
                WarrantyMonths = cloud.WarrantyMonths,
                CdlMonths = cloud.CdlMonths,
                CdlGbPerDay = cloud.CdlGbPerDay,
                Afr = cloud.Afr,
                Firmwares = cloud.Firmwares,
                Meanings = cloud.Meanings.ToDictionary(kv => kv.Key, v => new SmartMeaning
                {
                    AttributeId = v.Value.AttributeId,
                    Name = v.Value.Name,
                    Format = v.Value.Format,
                    Description = v.Value.Description,
                    Warning = v.Value.Warning,
                    AttributeType = v.Value.AttributeType
                }),
                PersistentKeyValue = persistentKey,
                UpdatedAt = DateTime.UtcNow
            };
        }

        /// <summary>
        /// Marking this required forces every object initializer, FromCloudService's included, to
        /// set it; FromCloudService stores UTC time here.
        /// </summary>
        public required DateTime UpdatedAt { get; init; }

        public required string PersistentKeyValue { get; init; }

        /// <summary>
        /// Exposes the key supplied to FromCloudService as the base class's persistent key.
        /// </summary>
        protected override string PersistentKey => PersistentKeyValue;

        /// <summary>
        /// This class implements a base class that provides the SMART attribute meanings,
        /// falling back to the default meanings where none are provided.
        /// </summary>
        public class SmartAttributeMeaningsFromComm : CyriLio.Info.Acs.Smart.SmartAttributeMeaningsBase
        {
            public SmartMeaningsInfo SmartMeanings { get; }

            BlockDeviceSettingsInfo _blockDeviceSettings;
            CyriLio.Info.Acs.Smart.SmartAttributeMeaningsBase _defaultMeanings;

            /// <summary>
            /// Drive-level figures are copied into the base properties here, while per-attribute
            /// data is looked up on every call. blockDeviceSettings may be null; the ignore and
            /// threshold lookups then find no entry.
            /// </summary>
            public SmartAttributeMeaningsFromComm(SmartMeaningsInfo smartMeanings, BlockDeviceSettingsInfo blockDeviceSettings)
            {
                SmartMeanings = smartMeanings;
                _blockDeviceSettings = blockDeviceSettings;
                // Fallback table, used whenever an attribute id is absent from the cloud meanings
                // or its text does not parse.
                _defaultMeanings = new CyriLio.Info.Acs.Smart.SmartAttributeMeaningsDefault();

                IsSsd = smartMeanings.IsSsd;
                MaximumLoadUnloadCycles = smartMeanings.MaximumLoadUnloadCycles;
                MaximumOperatingTemperatureC = smartMeanings.MaximumOperatingTemperatureC;
                MtbfHours = smartMeanings.MtbfHours;
                WarrantyMonths = smartMeanings.WarrantyMonths;
                CdlMonths = smartMeanings.CdlMonths;
                CdlGbPerDay = smartMeanings.CdlGbPerDay;
                Afr = smartMeanings.Afr;
            }

            /// <summary>
            /// An id without a cloud meaning takes its name from the default table. A cloud
            /// meaning's Name is returned as is.
            /// </summary>
            protected override string? GetName(int attributeId)
            {
                if (!SmartMeanings.Meanings.TryGetValue(attributeId, out var value))
                { 
                    return _defaultMeanings.GetMeaning(attributeId).Name;
                }
                return value.Name;
            }

            /// <summary>
            /// Two cases fall back to the default table's format: an id missing from the cloud
            /// meanings, and a Format string that names no RawHumanFormats member. Enum.TryParse
            /// here is case-sensitive and also accepts numeric strings, so "3" parses to whatever
            /// value 3 is.
            /// </summary>
            protected override CyriLio.Info.Acs.Smart.SmartVendorAttribute.RawHumanFormats GetFormat(int attributeId)
            {
                if (!SmartMeanings.Meanings.TryGetValue(attributeId, out var value))
                {
                    return _defaultMeanings.GetMeaning(attributeId).Format;
                }

                if (!Enum.TryParse<CyriLio.Info.Acs.Smart.SmartVendorAttribute.RawHumanFormats>(value.Format, out var format))
                {
                    return _defaultMeanings.GetMeaning(attributeId).Format;
                }

                return format;
            }

            /// <summary>
            /// Follows the same pattern as GetFormat for WarningTypes. A null Warning fails to
            /// parse and so takes the default.
            /// </summary>
            protected override CyriLio.Info.Acs.Smart.SmartVendorAttribute.WarningTypes GetWarning(int attributeId)
            {
                if (!SmartMeanings.Meanings.TryGetValue(attributeId, out var value))
                {
                    return _defaultMeanings.GetMeaning(attributeId).Warning;
                }

                if (!Enum.TryParse<CyriLio.Info.Acs.Smart.SmartVendorAttribute.WarningTypes>(value.Warning, out var warning))
                {
                    return _defaultMeanings.GetMeaning(attributeId).Warning;
                }

                return warning;
            }

            /// <summary>
            /// Same lookup-then-parse fallback, applied to AttributeTypes.
            /// </summary>
            protected override CyriLio.Info.Acs.Smart.SmartVendorAttribute.AttributeTypes GetAttributeType(int attributeId)
            {
                if (!SmartMeanings.Meanings.TryGetValue(attributeId, out var value))
                {
                    return _defaultMeanings.GetMeaning(attributeId).AttributeType;
                }

                if (!Enum.TryParse<CyriLio.Info.Acs.Smart.SmartVendorAttribute.AttributeTypes>(value.AttributeType, out var attrType))
                {
                    return _defaultMeanings.GetMeaning(attributeId).AttributeType;
                }

                return attrType;
            }

            /// <summary>
            /// The outputs are preset to "not ignored" so every path assigns them. Only the first
            /// ignore entry with this id is considered. IgnoreAllValues ignores with no value,
            /// IgnoreCurrentValue ignores with the stored WarningValue, and any other type, such as
            /// IgnoreThreshold, leaves the defaults.
            /// </summary>
            protected override void GetIgnoreWarning(int attributeId, out bool ignoreWarning, out string? ignoreWarningValue)
            {
                ignoreWarning = false;
                ignoreWarningValue = null;

                // The null-conditional chain makes a missing settings object or ignore list behave
                // like no matching entry.
                var attribute = _blockDeviceSettings?.SmartWarningIgnores?.FirstOrDefault(si => si.AttributeId == attributeId);
                if (attribute != null)
                {
                    switch (attribute.IgnoreType)
                    {
                        case BlockDeviceSettingsInfo.SmartWarningIgnore.IgnoreTypes.IgnoreAllValues:
                            ignoreWarning = true;
                            ignoreWarningValue = null;
                            break;

                        case BlockDeviceSettingsInfo.SmartWarningIgnore.IgnoreTypes.IgnoreCurrentValue:
                            ignoreWarning = true;
                            ignoreWarningValue = attribute.WarningValue;
                            break;
                    }
                }
            }

            /// <summary>
            /// Returns the entry's ThresholdValue only when the first entry for this id is an
            /// IgnoreThreshold one; otherwise it returns 255. For example, with entries {id 5,
            /// IgnoreAllValues} then {id 5, IgnoreThreshold, 90}, the call for 5 returns 255
            /// because only the first entry is seen.
            /// </summary>
            protected override byte GetOverrideThresholdValue(int attributeId)
            {
                var attribute = _blockDeviceSettings?.SmartWarningIgnores?.FirstOrDefault(si => si.AttributeId == attributeId);
                if (attribute != null)
                {
                    if (attribute.IgnoreType == BlockDeviceSettingsInfo.SmartWarningIgnore.IgnoreTypes.IgnoreThreshold)
                    {
                        return attribute.ThresholdValue;
                    }
                }
                return 255;
            }

        }

        /// <summary>
        /// Per-attribute meaning as received from the cloud. Format, Warning and AttributeType are
        /// kept as text and are parsed into enums by the getters of SmartAttributeMeaningsFromComm.
        /// </summary>
        public class SmartMeaning
        {
            /// <summary>
            /// Marking these required makes AttributeId, Name and Format mandatory in object
            /// initializers; Description, Warning and AttributeType may be left unset.
            /// </summary>
            public required int AttributeId { get; init; }
            public required string Name { get; init; }
            public required string Format { get; init; }
            public string Description { get; init; }
            public string Warning { get; init; }
            public string AttributeType { get; init; }
        }
    }
}
