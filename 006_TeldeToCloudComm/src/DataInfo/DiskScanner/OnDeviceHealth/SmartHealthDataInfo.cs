/*
 * Exposes the SMART health details of one block device as bindable properties: health status,
 * per-attribute rows, warning-toggle visibility, interpretation-rule text, temperatures, SSD life
 * and lifetime reads and writes. Nothing is cached. Each getter looks up, on demand, the
 * SmartHealthInfo attached to the device item, the SmartMeaningsInfo attached to that, and the
 * BlockDeviceSettingsInfo attached to the device, then hands them to extension methods that do the
 * actual evaluation. Status text and image come from the parent BlockDeviceDataInfo instead. The
 * constructor maps store object types to the property names whose change notifications must fire
 * when objects of those types change.
 */
using CyriLio.Info.Acs.Smart;
using static CyriLio.Smart;
using CyriLio.Util.DataInfoBinder.Attributes;
using BelviRo;
using BelviRo.DataInfo;
using BelviRo.Extensions;
using BelviRo.OmniStore;
using Newtonsoft.Json;
using TeldeTo.Cloud.Comm.Extensions;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner.OnDeviceHealth;

/// <summary>
/// Wraps one BlockDeviceInfo held in Store. Item, Store and IsEmpty come from the base class, and
/// IsEmpty is the first guard in most getters.
/// </summary>
public class SmartHealthDataInfo : BaseSpecificItemDataInfo<BlockDeviceInfo>
{
    /// <summary>
    /// Set once by the constructor. Status text and image are read from its
    /// Status.HealthCheckStatus, and it is handed to every attribute row built by Attributes.
    /// </summary>
    private BlockDeviceDataInfo _blockDeviceDataInfo;

    /// <summary>
    /// When Item is not in the store, every read returns a new random GUID string, so the key is
    /// only stable once the item has been stored.
    /// </summary>
    public string PersistentKey
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (!Store.IsInStore(Item))
            {
                var newGuid = Guid.NewGuid();

                return newGuid.ToString();
            }

            return Item.GetPersistentKey();
        }
    }

    /// <summary>
    /// Null when the data info is empty, when there is no SMART data, or when there are no disk
    /// settings. The meanings object may be null and is still passed on.
    /// </summary>
    [JsonIgnore]
    [NotDataInfoBindable]
    private SmartAttributeThresholdData? SmartAttributeThresholdData
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return null;
            }

            var smartDiskInfo = SmartDiskInfo;
            if (smartDiskInfo is null)
            {
                return null;
            }

            // A null meanings object is not a reason to stop. The extension receives it as it is.
            var smartMeaningsInfo = SmartMeanings;

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return null;
            }

            return smartDiskInfo.GetSmartAttributeThresholdData(smartMeaningsInfo, diskSettings);
        }
    }

    /// <summary>
    /// Every SMART-based getter starts from this lookup. It returns null while Item is not in the
    /// store, instead of querying the store with it.
    /// </summary>
    [JsonIgnore]
    [NotDataInfoBindable]
    private SmartHealthInfo? SmartDiskInfo
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (!Store.IsInStore(Item))
            {
                return null;
            }

            return Store.GetFirstObject<SmartHealthInfo>(Item);
        }
    }

    /// <summary>
    /// Looked up against the SmartHealthInfo rather than the device, so it is null whenever
    /// SmartDiskInfo is null.
    /// </summary>
    [JsonIgnore]
    [NotDataInfoBindable]
    private SmartMeaningsInfo? SmartMeanings
    {
        get
        {
            using var _ = Store.UsingLockContext();

            var info = SmartDiskInfo;
            if (info is null)
            {
                return null;
            }

            return Store.GetFirstObject<SmartMeaningsInfo>(info);
        }
    }

    // Will return NULL for the Volume Software by default
    // So this can be used to test what scope we are running in
    [JsonIgnore]
    [NotDataInfoBindable]
    private BlockDeviceSettingsInfo? DiskSettings
    {
        // Unlike SmartDiskInfo, there is no IsInStore check here. A null result makes most getters
        // below fall back to their empty or false defaults.
        get
        {
            // Don't lock the store, as this breaks AoD
            return Store.GetFirstObject<BlockDeviceSettingsInfo>(Item);
        }
    }

    /// <summary>
    /// Looked up with a bare false argument instead of Item. No other getter in this class reads
    /// it, and it is watched through RegisterWatchType in the constructor.
    /// </summary>
    [JsonIgnore]
    [NotDataInfoBindable]
    public SettingsInfo? ScannerSettings
    {
        get
        {
            // Don't lock the store, as this breaks AoD
            return Store.GetFirstObject<SettingsInfo>(false);
        }
    }

    /// <summary>
    /// True only when SMART data exists and reports IsAvailable. It does not look at IsEmpty or at
    /// disk settings, and takes no lock itself, although SmartDiskInfo takes one while it reads.
    /// </summary>
    public bool Visibility
    {
        get
        {
            var smartDiskInfo = SmartDiskInfo;
            if (smartDiskInfo is null || !smartDiskInfo.IsAvailable)
            {
                return false;
            }

            // Show for Core and AoD
            return true;
        }
    }

    /// <summary>
    /// Comes from the parent block device's health check rather than from SMART data held here.
    /// Returns null when empty.
    /// </summary>
    public string? StatusText
    {
        get
        {
            if (IsEmpty)
            {
                return null;
            }

            return _blockDeviceDataInfo.Status.HealthCheckStatus.Text;
        }
    }

    /// <summary>
    /// Falls back to "na" both when the data info is empty and when the parent supplies no image
    /// name.
    /// </summary>
    public string StatusImageName
    {
        get
        {
            if (IsEmpty)
            {
                return "na";
            }

            return _blockDeviceDataInfo.Status.HealthCheckStatus.ImageName ?? "na";
        }
    }

    /// <summary>
    /// Builds one row per threshold pair, each sharing the parent data info. ToArray materialises
    /// the rows once per read, and every read creates new row objects. The lock taken by
    /// SmartAttributeThresholdData is released when that getter returns, before the rows are built.
    /// </summary>
    public IEnumerable<SmartHealthAttributeDataInfo> Attributes
    {
        get
        {
            var thresholdData = SmartAttributeThresholdData;
            if (thresholdData is null)
            {
                return Array.Empty<SmartHealthAttributeDataInfo>();
            }

            return thresholdData.AttributeThresholdPairs.Select(at => new SmartHealthAttributeDataInfo(at, _blockDeviceDataInfo))
                                                        .ToArray();
        }
    }

    /// <summary>
    /// True only when SMART data is available, disk settings exist, and the disk currently has a
    /// warning or is past a threshold advisory. That is, there is something to hide.
    /// </summary>
    public bool HideWarningsVisibility
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return false;
            }

            var smartHealthInfo = SmartDiskInfo;
            if (smartHealthInfo is null || !smartHealthInfo.IsAvailable)
            {
                return false;
            }

            var smartMeaningsInfo = SmartMeanings;

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return false;
            }

            if (smartHealthInfo.HasWarning(smartMeaningsInfo, diskSettings) ||
                smartHealthInfo.IsPastThresholdAdvisory(smartMeaningsInfo, diskSettings))
            {
                return true;
            }

            return false;
        }
    }

    /// <summary>
    /// Depends only on the disk settings, not on SMART data. A null or empty SmartWarningIgnores
    /// gives false, and one or more entries gives true.
    /// </summary>
    public bool ShowWarningsVisibility
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return false;
            }

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return false;
            }

            if (diskSettings.SmartWarningIgnores is null ||
                !diskSettings.SmartWarningIgnores.Any())
            {
                return false;
            }

            return true;
        }
    }

    /// <summary>
    /// There are three outcomes. No meanings object gives the generic text. A meanings object with
    /// a null or empty GroupName gives the non-manufacturer text. Otherwise the name is quoted, so
    /// a GroupName of "X" gives "Using 'X' interpretation rules."
    /// </summary>
    public string MeaningGroupText
    {
        get
        {
            using var _ = Store.UsingLockContext();

            var smartMeaningsInfo = SmartMeanings;
            if (smartMeaningsInfo is null)
            {
                return "Using generic interpretation rules.";
            }

            if (string.IsNullOrEmpty(smartMeaningsInfo.GroupName))
            {
                return "Using non-manufacturer specific interpretation rules.";
            }

            return $"Using '{smartMeaningsInfo.GroupName}' interpretation rules.";
        }
    }

    /// <summary>
    /// Empty when there are no meanings. Otherwise UpdatedAt is formatted in local time using the
    /// "g" pattern through the ToLocalStringWithTzUtc extension.
    /// </summary>
    public string MeaningLastUpdatedText
    {
        get
        {
            using var _ = Store.UsingLockContext();

            var smartMeaningsInfo = SmartMeanings;
            if (smartMeaningsInfo is null)
            {
                return string.Empty;
            }

            return $"From {smartMeaningsInfo.UpdatedAt.ToLocalStringWithTzUtc("g")}";
        }
    }

    /// <summary>
    /// True whenever a meanings object exists for the device's SMART data.
    /// </summary>
    public bool UpdateSmartMeaningsVisibility
    {
        get
        {
            using var _ = Store.UsingLockContext();

            var smartMeaningsInfo = SmartMeanings;
            return smartMeaningsInfo is not null;
        }
    }

    /// <summary>
    /// Names the log that supplied the current temperature. TemperatureSource prefers Sct over Gpl,
    /// and the life minimum and maximum texts compare against it to decide whether to tag their
    /// source.
    /// </summary>
    public enum TemperatureSources
    {
        Sct,
        Gpl
    }

    /// <summary>
    /// False when neither log yields a usable current reading.
    /// </summary>
    public bool TemperatureVisibility => TemperatureSource is not null;

    /// <summary>
    /// SCT is tried first. It is chosen when the format is valid and HdaTemp is neither -128 nor 0.
    /// Otherwise the device statistics log is chosen when its current temperature is supported and
    /// valid. Otherwise the result is null. No store lock is taken here.
    /// </summary>
    public TemperatureSources? TemperatureSource
    {
        get
        {
            var info = SmartDiskInfo;

            var sctStatusNative = info?.GetSctStatusNative();
            if (sctStatusNative is { IsFormatValid: true } &&
                sctStatusNative.Value.Value.HdaTemp != -128 &&
                sctStatusNative.Value.Value.HdaTemp != 0)
            {
                return TemperatureSources.Sct;
            }

            var deviceStatisticsTemperatureLog = info?.GetDeviceStatisticsLogTemperature();
            if (deviceStatisticsTemperatureLog is { CurrentTemperature.IsSupportedAndValid: true })
            {
                return TemperatureSources.Gpl;
            }

            return null;
        }
    }

    /// <summary>
    /// Uses the same order and checks as TemperatureSource, plus a non-null SctStatusData. It falls
    /// back to "--" when neither log gives a reading. Values are widened to double before
    /// ToTemperatureText formats them.
    /// </summary>
    public string CurrentTemperatureText
    {
        get
        {
            using var _ = Store.UsingLockContext();

            var info = SmartDiskInfo;
            if (info?.SctStatusData != null)
            {
                var sctStatusNative = info.GetSctStatusNative();
                if (sctStatusNative is { IsFormatValid: true } &&
                    sctStatusNative.Value.Value.HdaTemp != -128 &&
                    sctStatusNative.Value.Value.HdaTemp != 0)
                {
                    return ((double)sctStatusNative.Value.Value.HdaTemp).ToTemperatureText(formatValue: false);
                }
            }

            var deviceStatisticsTemperatureLog = info?.GetDeviceStatisticsLogTemperature();
            if (deviceStatisticsTemperatureLog.HasValue)
            {
                var value = deviceStatisticsTemperatureLog.Value.CurrentTemperature;
                if (value.IsSupportedAndValid)
                {
                    return ((double)value.ValueSByte).ToTemperatureText(formatValue: false);
                }
            }

            return "--";
        }
    }

    /// <summary>
    /// The result has the form "Life minimum: &lt;temp&gt; (Operating limit &lt;temp&gt;, Physical
    /// damage limit &lt;temp&gt;)". Each part after the first is added only when its value passes
    /// the checks below.
    /// </summary>
    public string LifeMinimumTemperatureText
    {
        get
        {
            using var _ = Store.UsingLockContext();

            // Try SCT first, as it's more accurate
            var info = SmartDiskInfo;
            if (info?.SctStatusData != null)
            {
                var sctStatusNative = info.GetSctStatusNative();
                // In the SCT branch, a LifeMinTemp of -128 or 0 is rejected, and the device
                // statistics log is tried instead.
                if (sctStatusNative is { IsFormatValid: true } &&
                    sctStatusNative.Value.Value.LifeMinTemp != -128 &&
                    sctStatusNative.Value.Value.LifeMinTemp != 0)
                {
                    // A source tag is added only when this value comes from a different log than
                    // the current temperature. For example, if the current temperature comes from
                    // Gpl and the SCT life minimum is valid, the text starts "Life minimum (SCT):
                    // ".
                    var sourceText = "";
                    if (TemperatureSource != TemperatureSources.Sct)
                    {
                        sourceText = " (SCT)";
                    }

                    var text = $"Life minimum{sourceText}: " + ((double)sctStatusNative.Value.Value.LifeMinTemp).ToTemperatureText(formatValue: false);

                    // The operating-limit part is omitted when there is no SCT temperatures data
                    // or when MinOpLimit is -128.
                    var sctTemperatures = info.GetSctTemperaturesNative();
                    if (sctTemperatures.HasValue &&
                        sctTemperatures.Value.Value.MinOpLimit != -128)
                    {
                        text += $" (Operating limit {((double)sctTemperatures.Value.Value.MinOpLimit).ToTemperatureText(formatValue: false)}";

                        // The damage limit is shown only when it differs from the operating limit
                        // and is not -128, so the same number is never printed twice.
                        if (sctTemperatures.Value.Value.UnderLimit != sctTemperatures.Value.Value.MinOpLimit &&
                            sctTemperatures.Value.Value.UnderLimit != -128)
                        {
                            text += $", Physical damage limit {((double)sctTemperatures.Value.Value.UnderLimit).ToTemperatureText(formatValue: false)}";
                        }

                        text += ")";
                    }

                    return text;
                }
            }

            // This is the fallback for when SCT data is missing or rejected. Here too a lowest
            // temperature of 0 is rejected, and it drops through to "Life minimum: --".
            var deviceStatisticsTemperatureLog = info?.GetDeviceStatisticsLogTemperature();
            if (deviceStatisticsTemperatureLog.HasValue)
            {
                var lifeMinimum = deviceStatisticsTemperatureLog.Value.LowestTemperature;
                if (lifeMinimum.IsSupportedAndValid && lifeMinimum.ValueSByte != 0)
                {
                    var sourceText = "";
                    if (TemperatureSource != TemperatureSources.Gpl)
                    {
                        sourceText = " (GPL)";
                    }

                    var text = $"Life minimum{sourceText}: " + ((double)lifeMinimum.ValueSByte).ToTemperatureText(formatValue: false);

                    var operatingLimit = deviceStatisticsTemperatureLog.Value.SpecifiedMinimumOperatingTemperature;
                    if (operatingLimit.IsSupportedAndValid)
                    {
                        text += $" (Operating limit {((double)operatingLimit.ValueSByte).ToTemperatureText(formatValue: false)}";

                        // The counter is in minutes and is appended inside the operating-limit
                        // parentheses. For example, 90 becomes "(Operating limit <temp> exceeded
                        // for 90 minutes)", while 1 gives "minute" without the "s".
                        var underTemperatureTime = deviceStatisticsTemperatureLog.Value.TimeInUnderTemperature;
                        if (underTemperatureTime.IsSupportedAndValid && underTemperatureTime.ValueUInt32 > 0)
                        {
                            var offTime = TimeSpan.FromMinutes(underTemperatureTime.ValueUInt32);
                            text += $" exceeded for {offTime.TotalMinutes:0.#} minute{(offTime.TotalMinutes > 1 ? "s" : string.Empty)}";
                        }

                        text += ")";
                    }

                    return text;
                }
            }

            return "Life minimum: --";
        }
    }

    /// <summary>
    /// Mirrors LifeMinimumTemperatureText with the maximum, operating-limit and over-limit fields.
    /// Unlike the minimum, a stored value of 0 is accepted in both the SCT and the device
    /// statistics branch, and only -128 is rejected for SCT.
    /// </summary>
    public string LifeMaximumTemperatureText
    {
        get
        {
            using var _ = Store.UsingLockContext();

            // Try SCT first, as it's more accurate
            var info = SmartDiskInfo;
            if (info?.SctStatusData != null)
            {
                var sctStatusNative = info.GetSctStatusNative();
                if (sctStatusNative is { IsFormatValid: true } &&
                    sctStatusNative.Value.Value.LifeMaxTemp != -128)
                {
                    var sourceText = "";
                    if (TemperatureSource != TemperatureSources.Sct)
                    {
                        sourceText = " (SCT)";
                    }

                    var text = $"Life maximum{sourceText}: " + ((double)sctStatusNative.Value.Value.LifeMaxTemp).ToTemperatureText(formatValue: false);

                    var sctTemperatures = info.GetSctTemperaturesNative();
                    if (sctTemperatures.HasValue &&
                        sctTemperatures.Value.Value.MaxOpLimit != -128)
                    {
                        text += $" (Operating limit {((double)sctTemperatures.Value.Value.MaxOpLimit).ToTemperatureText(formatValue: false)}";

                        // The physical damage limit is printed only when OverLimit is not -128 and
                        // differs from MaxOpLimit.
                        if (sctTemperatures.Value.Value.OverLimit != sctTemperatures.Value.Value.MaxOpLimit &&
                            sctTemperatures.Value.Value.OverLimit != -128)
                        {
                            text += $", Physical damage limit {((double)sctTemperatures.Value.Value.OverLimit).ToTemperatureText(formatValue: false)}";
                        }

                        text += ")";
                    }

                    return text;
                }
            }

            var deviceStatisticsTemperatureLog = info?.GetDeviceStatisticsLogTemperature();
            if (deviceStatisticsTemperatureLog.HasValue)
            {
                var lifeMaximum = deviceStatisticsTemperatureLog.Value.HighestTemperature;
                if (lifeMaximum.IsSupportedAndValid)
                {
                    var sourceText = "";
                    if (TemperatureSource != TemperatureSources.Gpl)
                    {
                        sourceText = " (GPL)";
                    }

                    var text = $"Life maximum{sourceText}: " + ((double)lifeMaximum.ValueSByte).ToTemperatureText(formatValue: false);

                    var operatingLimit = deviceStatisticsTemperatureLog.Value.SpecifiedMaximumOperatingTemperature;
                    if (operatingLimit.IsSupportedAndValid)
                    {
                        text += $" (Operating limit {((double)operatingLimit.ValueSByte).ToTemperatureText(formatValue: false)}";

                        // Minutes over temperature are shown only when the counter is valid and
                        // greater than zero. For example, 1 becomes "exceeded for 1 minute".
                        var overTemperatureTime = deviceStatisticsTemperatureLog.Value.TimeInOverTemperature;
                        if (overTemperatureTime.IsSupportedAndValid && overTemperatureTime.ValueUInt32 > 0)
                        {
                            var offTime = TimeSpan.FromMinutes(overTemperatureTime.ValueUInt32);
                            text += $" exceeded for {offTime.TotalMinutes:0.#} minute{(offTime.TotalMinutes > 1 ? "s" : string.Empty)}";
                        }

                        text += ")";
                    }

                    return text;
                }
            }

            return "Life maximum: --";
        }
    }

    /// <summary>
    /// Visible exactly when SsdLifeSource finds a percent-used result.
    /// </summary>
    public bool SsdLifeVisibility => SsdLifeSource != null;

    /// <summary>
    /// Reports which source supplied the SSD life percentage. The lifetime reads and writes texts
    /// compare their own source against this value to decide whether to print a source tag.
    /// </summary>
    public SmartHealthInfoExtensions.DataSources? SsdLifeSource
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return null;
            }

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return null;
            }

            var info = SmartDiskInfo;
            if (info is null)
            {
                return null;
            }

            var meaningsInfo = SmartMeanings;

            var usedResult = info.GetSsdLifePercentUsed(meaningsInfo, diskSettings);
            if (usedResult is not null)
            {
                return usedResult.Source;
            }

            return null;
        }
    }

    /// <summary>
    /// Repeats the same guards and lookup as SsdLifeSource but returns the value instead of the
    /// source. Both are recomputed on every read.
    /// </summary>
    public double? SsdLifePercent
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return null;
            }

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return null;
            }

            var info = SmartDiskInfo;
            if (info is null)
            {
                return null;
            }

            var meaningsInfo = SmartMeanings;

            var usedResult = info.GetSsdLifePercentUsed(meaningsInfo, diskSettings);

            return usedResult?.Value;
        }
    }

    /// <summary>
    /// The "0" format rounds to a whole number, so 87.6 becomes "88%". Returns null when there is
    /// no percentage.
    /// </summary>
    public string? SsdLifePercentText
    {
        get
        {
            using var _ = Store.UsingLockContext();

            var val = SsdLifePercent;
            if (val is null)
            {
                return null;
            }

            return $"{val.Value:0}%";
        }
    }

    /// <summary>
    /// Uses the critical brush only when a percentage exists and HasSsdLifeWarning reports a
    /// warning for the current meanings and settings. Every other path, including missing data,
    /// uses the normal brush.
    /// </summary>
    public string SsdLifePercentTextBrushName
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return "BrushOnBackground";
            }

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return "BrushOnBackground";
            }

            var info = SmartDiskInfo;
            if (info is null)
            {
                return "BrushOnBackground";
            }

            var meaningsInfo = SmartMeanings;

            var val = SsdLifePercent;
            if (val is null)
            {
                return "BrushOnBackground";
            }

            if (info.HasSsdLifeWarning(meaningsInfo, diskSettings))
            {
                // It means that we are running low on SSD life
                return "BrushOnBackgroundCritical";
            }

            return "BrushOnBackground";
        }
    }

    /// <summary>
    /// Unlike the SSD life lookups, GetBytesWritten also receives Item. The result is shown both in
    /// human-readable size and as an exact byte count with thousands separators.
    /// </summary>
    public string SsdLifetimeWritesText
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return string.Empty;
            }

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return string.Empty;
            }

            var info = SmartDiskInfo;
            if (info is null)
            {
                return string.Empty;
            }

            var meaningsInfo = SmartMeanings;

            var writesResult = info.GetBytesWritten(Item, meaningsInfo, diskSettings);
            if (writesResult == null)
            {
                return string.Empty;
            }

            // No tag is printed when the writes come from the same source as the SSD life
            // percentage. A null SsdLifeSource never matches, so the switch below decides the tag.
            if (SsdLifeSource == writesResult.Source)
            {
                return $"Lifetime writes: {writesResult.Value.ToHumanSize()} ({writesResult.Value:#,0} Bytes)";
            }

            // DeviceStatisticsLog is tagged "(GPL)" and SmartAttribute is tagged "(Attribute)".
            // Any other source gets no tag.
            var source = writesResult.Source switch
            {
                SmartHealthInfoExtensions.DataSources.DeviceStatisticsLog => " (GPL)",
                SmartHealthInfoExtensions.DataSources.SmartAttribute => " (Attribute)",
                _ => ""
            };
            return $"Lifetime writes{source}: {writesResult.Value.ToHumanSize()} ({writesResult.Value:#,0} Bytes)";
        }
    }

    /// <summary>
    /// Uses the same guards and lookup as SsdLifetimeWritesText, so it is true exactly when that
    /// text is non-empty.
    /// </summary>
    public bool SsdLifetimeWritesVisibility
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return false;
            }

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return false;
            }

            var info = SmartDiskInfo;
            if (info is null)
            {
                return false;
            }

            var meaningsInfo = SmartMeanings;

            var writtenResult = info.GetBytesWritten(Item, meaningsInfo, diskSettings);

            return writtenResult is not null;
        }
    }

    /// <summary>
    /// Works the same way as SsdLifetimeWritesText, using GetBytesRead and the same rule for source
    /// tags.
    /// </summary>
    public string SsdLifetimeReadsText
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return string.Empty;
            }

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return string.Empty;
            }

            var info = SmartDiskInfo;
            if (info is null)
            {
                return string.Empty;
            }

            var meaningsInfo = SmartMeanings;

            var readsResult = info.GetBytesRead(Item, meaningsInfo, diskSettings);
            if (readsResult == null)
            {
                return string.Empty;
            }

            if (SsdLifeSource == readsResult.Source)
            {
                return $"Lifetime reads: {readsResult.Value.ToHumanSize()} ({readsResult.Value:#,0} Bytes)";
            }

            var source = readsResult.Source switch
            {
                SmartHealthInfoExtensions.DataSources.DeviceStatisticsLog => " (GPL)",
                SmartHealthInfoExtensions.DataSources.SmartAttribute => " (Attribute)",
                _ => ""
            };
            return $"Lifetime reads{source}: {readsResult.Value.ToHumanSize()} ({readsResult.Value:#,0} Bytes)";
        }
    }

    /// <summary>
    /// True exactly when SsdLifetimeReadsText would be non-empty, because it uses the same guards
    /// and the same GetBytesRead lookup.
    /// </summary>
    public bool SsdLifetimeReadsVisibility
    {
        get
        {
            using var _ = Store.UsingLockContext();

            if (IsEmpty)
            {
                return false;
            }

            var diskSettings = DiskSettings;
            if (diskSettings is null)
            {
                return false;
            }

            var info = SmartDiskInfo;
            if (info is null)
            {
                return false;
            }

            var meaningsInfo = SmartMeanings;

            var readsResult = info.GetBytesRead(Item, meaningsInfo, diskSettings);

            return readsResult is not null;
        }
    }

    /// <summary>
    /// The parent is stored before any watch is registered, so a notification that arrives during
    /// registration can already read status through it.
    /// </summary>
    public SmartHealthDataInfo(Store store, BlockDeviceInfo item, BlockDeviceDataInfo blockDeviceDataInfo) : base(store, item)
    {
        _blockDeviceDataInfo = blockDeviceDataInfo;

        RegisterWatchSelf();
        // Changes to the device's SMART data raise change notifications for the properties listed
        // here. A new property that reads SMART data must be added to this list, or bound views
        // will not refresh it.
        RegisterChildWatchType<SmartHealthInfo>(
            nameof(Visibility),
            nameof(StatusText),
            nameof(Attributes),

            nameof(HideWarningsVisibility),
            nameof(ShowWarningsVisibility),
            nameof(MeaningGroupText),

            nameof(TemperatureVisibility),
            nameof(TemperatureSource),
            nameof(CurrentTemperatureText),

            nameof(LifeMinimumTemperatureText),
            nameof(LifeMaximumTemperatureText),

            nameof(SsdLifeVisibility),
            nameof(SsdLifeSource),
            nameof(SsdLifePercentText),
            nameof(SsdLifePercentTextBrushName),

            nameof(SsdLifetimeWritesText),
            nameof(SsdLifetimeWritesVisibility),
            nameof(SsdLifePercent),

            nameof(SsdLifetimeReadsText),
            nameof(SsdLifetimeReadsVisibility),
            nameof(StatusImageName)
        );
        // The temperature properties are left out of this list because they never read the
        // meanings. The meaning text and update-button properties are listed here.
        RegisterChildWatchType<SmartMeaningsInfo>(
            nameof(StatusText),
            nameof(Attributes),

            nameof(HideWarningsVisibility),
            nameof(ShowWarningsVisibility),
            nameof(MeaningGroupText),
            nameof(MeaningLastUpdatedText),
            nameof(UpdateSmartMeaningsVisibility),

            nameof(SsdLifeVisibility),
            nameof(SsdLifeSource),
            nameof(SsdLifePercentText),
            nameof(SsdLifePercentTextBrushName),

            nameof(SsdLifetimeWritesText),
            nameof(SsdLifetimeWritesVisibility),
            nameof(SsdLifePercent),

            nameof(SsdLifetimeReadsText),
            nameof(SsdLifetimeReadsVisibility),
            nameof(StatusImageName)
        );

        // Registered with RegisterWatchType rather than the child form, matching the
        // ScannerSettings lookup, which is not tied to Item. Only status and attribute rows are
        // refreshed.
        RegisterWatchType<SettingsInfo>(
            nameof(StatusText),
            nameof(StatusImageName),
            nameof(Attributes)
        );

        // Changes to the per-device settings refresh status, the attribute rows and both
        // warning-toggle visibilities.
        RegisterChildWatchType<BlockDeviceSettingsInfo>(
            nameof(StatusText),
            nameof(Attributes),
            nameof(HideWarningsVisibility),
            nameof(ShowWarningsVisibility),
            nameof(StatusImageName)
        );
    }
}
