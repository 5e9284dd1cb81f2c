/*
 * Turns a block device's NVMe health record into display properties: status text and icon,
 * percentage of life used, lifetime writes, temperatures, warning toggles and a per-attribute
 * list. Most getters read the device's first NvmeHealthInfo through NvmeHealth, which returns null
 * once the device has left the store, and fall back to a neutral value when that record or its
 * HealthInfo is missing. Status text and icon are taken from the BlockDeviceDataInfo passed to the
 * constructor. The constructor lists which properties are refreshed when the device, its
 * NvmeHealthInfo child, scanner settings, block device settings or ignore records change.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CyriLio.Info.Nvme;
using CyriLio.Util.DataInfoBinder.Attributes;
using BelviRo;
using BelviRo.DataInfo;
using BelviRo.Disposable;
using BelviRo.Extensions;
using BelviRo.Info;
using TemperatureInfo = BelviRo.Info.TemperatureInfo;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner.OnDeviceHealth;

public class NvmeHealthDataInfo : BaseSpecificItemDataInfo<BlockDeviceInfo>
{
    /// <summary>
    /// Parent block-device view. StatusText and StatusImageName read its Status.HealthCheckStatus,
    /// so it must be non-null whenever health data exists. It is set only in the constructor.
    /// </summary>
    BlockDeviceDataInfo _blockDeviceDataInfo;

    public string PersistentKey
    {
        get
        {
            using DisposableContext _ = Store.UsingLockContext();

            // While the device is in the store this is its stored key. Otherwise a new random GUID
            // is made on every read, so two reads of a removed device never match.
            return !Store.IsInStore(Item) ? Guid.NewGuid().ToString() : Item.GetPersistentKey();
        }
    }

    [Newtonsoft.Json.JsonIgnore]
    NvmeHealthInfo NvmeHealth
    {
        // The lock spans both the membership check and the lookup, so the device cannot leave the
        // store between them.
        get
        {
            using DisposableContext _ = Store.UsingLockContext();

            if (!Store.IsInStore(Item))
                return null;

            // Takes the first NvmeHealthInfo linked to Item; any later ones are not read here.
            NvmeHealthInfo NvmeHealth = Store.GetFirstObject<NvmeHealthInfo>(Item);

            return NvmeHealth;
        }
    }

    /// <summary>
    /// First SettingsInfo in the whole store, not tied to Item. It is kept out of JSON and out of
    /// data binding.
    /// </summary>
    [Newtonsoft.Json.JsonIgnore]
    [NotDataInfoBindable]
    public SettingsInfo ScannerSettings => Store.GetFirstObject<SettingsInfo>();

    // Visibility.
    public bool Visibility
    {
        get
        {
            // An empty view is checked first so no store lookup is made for it; every getter below
            // does the same.
            if (IsEmpty)
                return false;

            if (NvmeHealth?.HealthInfo is null)
                return false;

            return true;
        }
    }

    public string StatusText
    {
        get
        {
            if (IsEmpty)
                return null;

            if (NvmeHealth?.HealthInfo is null)
                return "The NVMe health check is not available.";

            // The text comes from the block device's combined health-check status, not from the
            // NVMe record; the record only decides whether that status is shown.
            return _blockDeviceDataInfo.Status.HealthCheckStatus.Text;
        }
    }

    public string StatusImageName
    {
        get
        {
            if (IsEmpty)
                return "na";

            if (NvmeHealth?.HealthInfo is null)
                return "na";

            // "na" is also used when the status has no image of its own.
            return _blockDeviceDataInfo.Status.HealthCheckStatus.ImageName ?? "na";
        }
    }

    public bool LifetimeVisibility
    {
        get
        {
            if (IsEmpty)
                return false;

            if (NvmeHealth?.HealthInfo is null)
                return false;

            return true;
        }
    }


    // Life visibility and percent.
    public bool LifeVisibility => LifePercent.HasValue;

    public double? LifePercent
    {
        get
        {
            if (IsEmpty)
                return null;

            LogHealthInfo logHealthInfo = NvmeHealth?.HealthInfo;

            if (logHealthInfo is null)
                return null;

            // PercentageUsed is a byte, and under the NVMe standard it may go above 100. It is
            // capped so the display stops at 100, for example 117 becomes 100.
            return Math.Min(logHealthInfo.PercentageUsed, (byte)100);
        }
    }

    public string LifePercentText
    {
        get
        {
            double? lifePercent = LifePercent;

            if (!lifePercent.HasValue)
                return null;

            // The "0" format rounds to a whole number, so 42.0 gives "42%".
            return $"{lifePercent:0}%";
        }
    }

    public string LifePercentTextBrushName
    {
        get
        {
            if (IsEmpty)
                return "BrushOnBackground";

            LogHealthInfo logHealthInfo = NvmeHealth?.HealthInfo;

            if (logHealthInfo is null)
                return "BrushOnBackground";

            // Uses the raw byte value: 89 keeps the normal brush, while 90 up to 255 gives the
            // critical brush.
            if (logHealthInfo.PercentageUsed < 90)
                return "BrushOnBackground";

            return "BrushOnBackgroundCritical";
        }
    }

    public string LifetimeWritesText
    {
        get
        {
            if (IsEmpty)
                return null;

            LogHealthInfo logHealthInfo = NvmeHealth?.HealthInfo;

            if (logHealthInfo is null)
                return null;

            try
            {
                // The explicit cast throws OverflowException when the value does not fit in a
                // ulong. In that case the text is hidden by returning null rather than failing the
                // binding.
                ulong bytesWritten = (ulong)logHealthInfo.DataUnitsWritten;

                // "#,0" inserts group separators by the current culture, e.g. 1234567 becomes
                // "1,234,567".
                return $"Lifetime writes: {bytesWritten.ToHumanSize()} ({bytesWritten:#,0} Bytes)";
            }
            catch (OverflowException)
            {
                return null;
            }
        }
    }

    public bool LifetimeWritesVisibility
    {
        get
        {
            if (IsEmpty)
                return false;

            if (NvmeHealth?.HealthInfo is null)
                return false;

            return true;
        }
    }

    public bool TemperatureVisibility
    {
        get
        {
            if (IsEmpty)
                return false;

            if (NvmeHealth is not { } nvmeHealth)
                return false;

            // Reads TemperatureC from the NVMe record itself, not from HealthInfo, so temperature
            // can be visible even when HealthInfo is null.
            return nvmeHealth.TemperatureC.HasValue;
        }
    }

    public string CurrentTemperatureText
    {
        get
        {
            if (IsEmpty)
                return "--";

            double? currentTemperatureC = NvmeHealth?.TemperatureC;

            if (!currentTemperatureC.HasValue)
                return "--";

            return currentTemperatureC.Value.ToTemperatureText(useUnit: false);
        }
    }

    public string MaximumTemperatureTextBrushName
    {
        get
        {
            if (IsEmpty)
                return "BrushOnBackground";

            LogHealthInfo logHealthInfo = NvmeHealth?.HealthInfo;

            // A composite temperature of 0 counts as no reading and gives the plain brush.
            if (logHealthInfo is null || logHealthInfo.CompositeTemperature == 0)
                return "BrushOnBackground";

            ControllerIdentifyInfo controllerInfo = Item.GetNvmeControllerIdentify();

            // Order of precedence: any time spent above critical gives critical, then any time
            // above warning gives warning. Example: critical time zero and warning time five
            // minutes gives the warning brush.
            if (logHealthInfo.CriticalCompositeTemperatureMinutes > TimeSpan.Zero)
                return "BrushOnBackgroundCritical";

            if (logHealthInfo.WarningCompositeTemperatureMinutes > TimeSpan.Zero)
                return "BrushOnBackgroundWarning";

            // Good is shown only when no excess time is logged and the controller reports at least
            // one threshold. Here only presence counts, while MaximumTemperatureText also needs
            // the value to be above zero.
            if (controllerInfo is null || (!controllerInfo.WarningCompositeTemperatureThreshold.HasValue && !controllerInfo.CriticalCompositeTemperatureThreshold.HasValue))
                return "BrushOnBackground";

            return "BrushOnBackgroundGood";
        }
    }

    public string MaximumTemperatureText
    {
        get
        {
            if (IsEmpty)
                return "";

            LogHealthInfo logHealthInfo = NvmeHealth?.HealthInfo;

            if (logHealthInfo is null || logHealthInfo.CompositeTemperature == 0)
                return "";

            ControllerIdentifyInfo controllerInfo = Item.GetNvmeControllerIdentify();

            // With no controller data, only this fixed message is returned and no lifetime lines
            // are added.
            if (controllerInfo is null)
                return "Controller is not providing Warning / Critical temperatures";

            String text = "";

            if (controllerInfo is not null)
            {
                // Thresholds are read as Kelvin and converted to Celsius. If both are above zero
                // they share one line. If only one is, only that one is shown. If neither is, the
                // method returns early without lifetime lines.
                if (controllerInfo.WarningCompositeTemperatureThreshold is > 0 && controllerInfo.CriticalCompositeTemperatureThreshold is > 0)
                {
                    // Example: a threshold of 343 K gives about 69.85 °C before formatting.
                    double warningTempC = new TemperatureInfo(controllerInfo.WarningCompositeTemperatureThreshold.Value, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;
                    double criticalTempC = new TemperatureInfo(controllerInfo.CriticalCompositeTemperatureThreshold.Value, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;

                    text = $"Warning: {warningTempC.ToTemperatureText(useUnit: false)}, Critical: {criticalTempC.ToTemperatureText(useUnit: false)}";
                }
                else if (controllerInfo.WarningCompositeTemperatureThreshold is > 0)
                {
                    double warningTempC = new TemperatureInfo(controllerInfo.WarningCompositeTemperatureThreshold.Value, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;
                    text = $"Warning: {warningTempC.ToTemperatureText(useUnit: false)}";
                }
                else if (controllerInfo.CriticalCompositeTemperatureThreshold is > 0)
                {
                    double criticalTempC = new TemperatureInfo(controllerInfo.CriticalCompositeTemperatureThreshold.Value, TemperatureInfo.TemperatureTypes.Kelvin).ValueCelsius;

                    text = $"Critical: {criticalTempC.ToTemperatureText(useUnit: false)}";
                }
                else
                    return "Controller is not providing Warning / Critical temperatures";
            }

            // Each excess period goes on its own line and is formatted by TimeSpan's default
            // ToString, so 90 minutes appears as "01:30:00".
            bool HasExcessTimes = false;

            if (logHealthInfo.CriticalCompositeTemperatureMinutes > TimeSpan.Zero)
            {
                text += $"{Environment.NewLine}This disk has exceeded the critical temperature for {logHealthInfo.CriticalCompositeTemperatureMinutes} over its lifetime.";

                HasExcessTimes = true;
            }

            if (logHealthInfo.WarningCompositeTemperatureMinutes > TimeSpan.Zero)
            {
                text += $"{Environment.NewLine}This disk has exceeded the warning temperature for {logHealthInfo.WarningCompositeTemperatureMinutes} over its lifetime.";

                HasExcessTimes = true;
            }

            // Added only when both lifetime counters are zero.
            if (!HasExcessTimes)
                text += $"{Environment.NewLine}This disk has never exceeded the warning or critical temperatures over its lifetime.";

            return text;
        }
    }

    public bool HideWarningsVisibility
    {
        get
        {
            using DisposableContext _ = Store.UsingLockContext();

            if (NvmeHealth is not { } nvmeHealth)
                return false;

            // True when at least one warning or critical attribute is not ignored. With no such
            // attributes, All returns true, so this returns false.
            return !nvmeHealth.GetAttributes(Store)
                .Where(A => A.HealthCondition is NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions
                    .Warning or NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Critical)
                .All(A => A.IsIgnored(Store));
        }
    }

    public bool ShowWarningsVisibility
    {
        get
        {
            using DisposableContext _ = Store.UsingLockContext();

            if (NvmeHealth is not { } nvmeHealth)
                return false;

            // True when at least one warning or critical attribute is ignored. Both toggles can be
            // true at once when some are ignored and some are not.
            return nvmeHealth.GetAttributes(Store)
                .Where(A => A.HealthCondition is NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions
                    .Warning or NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Critical)
                .Any(A => A.IsIgnored(Store));
        }
    }

    // Attributes.
    public IEnumerable<NvmeHealthAttributeDataInfo> Attributes
    {
        get
        {
            // A new list is built on each read, and it is empty rather than null when there is no
            // health info.
            List<NvmeHealthAttributeDataInfo> attributes = [];

            if (NvmeHealth?.HealthInfo is null)
                return attributes;

            IEnumerable<NvmeHealthInfoExtensions.NvmeAttribute> nvmeHealthAttributes = NvmeHealth?.GetAttributes(Store) ?? [];

            foreach (NvmeHealthInfoExtensions.NvmeAttribute nvmeAttribute in nvmeHealthAttributes)
            {
                // Starts from the attribute's readable value. For health-check attributes, an
                // empty value is later replaced by the name of the resulting state.
                NvmeHealthAttributeDataInfo nvmeHealthAttributeDataInfo = new(nvmeAttribute.Key, nvmeAttribute.Name, nvmeAttribute.Description) { Value = nvmeAttribute.HumanValue };

                if (nvmeAttribute.IsHealthCheck)
                {
                    // Any condition other than these three cases leaves AttributeState at its
                    // default.
                    switch (nvmeAttribute.HealthCondition)
                    {
                        case NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Healthy:
                            nvmeHealthAttributeDataInfo.AttributeState = NvmeHealthAttributeDataInfo.AttributeStates.Healthy;
                            if (nvmeHealthAttributeDataInfo.Value == "" && nvmeAttribute.IsHealthCheck)
                                nvmeHealthAttributeDataInfo.Value = "Ok";
                            break;

                        case NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Warning:
                            // Ignore state here is read from Main.Store, while the warning toggles
                            // use this instance's Store.
                            if (!nvmeAttribute.IsIgnored(Main.Store))
                            {
                                nvmeHealthAttributeDataInfo.AttributeState = NvmeHealthAttributeDataInfo.AttributeStates.Warning;

                                if (nvmeHealthAttributeDataInfo.Value == "" && nvmeAttribute.IsHealthCheck)
                                    nvmeHealthAttributeDataInfo.Value = "Warning";
                            }
                            else
                            {
                                nvmeHealthAttributeDataInfo.AttributeState = NvmeHealthAttributeDataInfo.AttributeStates.Ignore;

                                if (nvmeHealthAttributeDataInfo.Value == "" && nvmeAttribute.IsHealthCheck)
                                    nvmeHealthAttributeDataInfo.Value = "Ignore";
                            }

                            break;

                        case NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Critical:
                            if (!nvmeAttribute.IsIgnored(Main.Store))
                            {
                                nvmeHealthAttributeDataInfo.AttributeState = NvmeHealthAttributeDataInfo.AttributeStates.Critical;

                                if (nvmeHealthAttributeDataInfo.Value == "" && nvmeAttribute.IsHealthCheck)
                                    nvmeHealthAttributeDataInfo.Value = "Critical";
                            }
                            else
                            {
                                nvmeHealthAttributeDataInfo.AttributeState = NvmeHealthAttributeDataInfo.AttributeStates.Ignore;

                                if (nvmeHealthAttributeDataInfo.Value == "" && nvmeAttribute.IsHealthCheck)
                                    nvmeHealthAttributeDataInfo.Value = "Ignore";
                            }

                            break;
                    }
                }
                else
                    nvmeHealthAttributeDataInfo.AttributeState = NvmeHealthAttributeDataInfo.AttributeStates.Informational;

                attributes.Add(nvmeHealthAttributeDataInfo);
            }

            return attributes;
        }
    }

    public NvmeHealthDataInfo(Store store, BlockDeviceInfo item, BlockDeviceDataInfo blockDeviceDataInfo) : base(store, item)
    {
        _blockDeviceDataInfo = blockDeviceDataInfo;

        // Properties refreshed when the device item itself changes.
        RegisterWatchSelf([
            nameof(StatusText),
            nameof(StatusImageName),
            nameof(MaximumTemperatureTextBrushName),
            nameof(MaximumTemperatureText)
        ]);

        // Properties refreshed when an NvmeHealthInfo child of the device changes; almost every
        // output depends on it.
        RegisterChildWatchType<NvmeHealthInfo>([
            nameof(Visibility),
            nameof(StatusText),
            nameof(StatusImageName),
            nameof(LifeVisibility),
            nameof(LifePercent),
            nameof(LifePercentText),
            nameof(LifetimeWritesText),
            nameof(LifetimeWritesVisibility),
            nameof(TemperatureVisibility),
            nameof(CurrentTemperatureText),
            nameof(MaximumTemperatureTextBrushName),
            nameof(MaximumTemperatureText),
            nameof(HideWarningsVisibility),
            nameof(ShowWarningsVisibility),
            nameof(Attributes),
        ]);

        // Properties refreshed when any SettingsInfo in the store changes.
        RegisterWatchType<SettingsInfo>([
            nameof(Attributes),
            nameof(CurrentTemperatureText),
            nameof(MaximumTemperatureText),
            nameof(MaximumTemperatureTextBrushName),
            nameof(StatusText),
            nameof(StatusImageName),
        ]);

        RegisterWatchType<BlockDeviceSettingsInfo>([
            nameof(StatusText),
            nameof(StatusImageName),
        ]);

        // Ignore records drive both warning toggles, the status and the attribute states, so all
        // of these are refreshed together.
        RegisterWatchType<NvmeHealthIgnoreAttributeInfo>([
            nameof(ShowWarningsVisibility),
            nameof(HideWarningsVisibility),
            nameof(StatusText),
            nameof(StatusImageName),
            nameof(Attributes)
        ]);

        // StatusImageName is already in the NvmeHealthInfo list above; this call registers it
        // again.
        RegisterChildWatchType<NvmeHealthInfo>([
            nameof(StatusImageName)
        ]);

        // StatusImageName is already in the ignore-record list above; this call registers it
        // again.
        RegisterWatchType<NvmeHealthIgnoreAttributeInfo>([
            nameof(StatusImageName)
        ]);
    }
}
