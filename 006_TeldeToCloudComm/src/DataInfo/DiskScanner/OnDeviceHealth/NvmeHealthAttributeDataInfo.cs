/*
 * A display model for one NVMe health attribute. It holds a state from AttributeStates, plus key,
 * name, value and description strings and the flags and texts for temperature, warning and
 * critical notes. BackgroundBrushName and ImageName derive resource-style names from
 * AttributeState each time they are read, so they always follow the current state without storing
 * a copy.
 */
using System.ComponentModel;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner.OnDeviceHealth;

// ---------------------------------------------------------------------------

public class NvmeHealthAttributeDataInfo : INotifyPropertyChanged
{
    /// <summary>
    /// Informational is the zero value, so an instance built with either of the first two
    /// constructors starts as Informational.
    /// </summary>
    public enum AttributeStates
    {
        Informational,
        Healthy,
        Warning,
        Critical,
        Ignore
    }

    public AttributeStates AttributeState { get; set; }

    /// <summary>
    /// Informational has no case of its own and falls to the default, which gives the plain
    /// "BrushBackgroundAttribute" name. Warning, for example, gives
    /// "BrushBackgroundAttributeWarning".
    /// </summary>
    public string BackgroundBrushName
    {
        get
        {
            switch (this.AttributeState)
            {
                case AttributeStates.Critical:
                    return "BrushBackgroundAttributeError";

                case AttributeStates.Warning:
                    return "BrushBackgroundAttributeWarning";

                case AttributeStates.Healthy:
                    return "BrushBackgroundAttributeValid";

                case AttributeStates.Ignore:
                    return "BrushBackgroundAttributeIgnore";

                default:
                    return "BrushBackgroundAttribute";
            }
        }
    }

    /// <summary>
    /// Informational reaches the default branch and shares "good" with Healthy, so those two states
    /// differ only in their background brush.
    /// </summary>
    public string ImageName
    {
        get
        {
            switch (this.AttributeState)
            {
                case AttributeStates.Critical:
                    return "critical";

                case AttributeStates.Warning:
                    return "warning";

                case AttributeStates.Healthy:
                    return "good";

                case AttributeStates.Ignore:
                    return "ignore";

                default:
                    return "good";
            }
        }
    }

    public string Value { get; set; }
    public string Key { get; set; }
    public string Name { get; set; }
    public string Description { get; set; }

    public bool TemperatureWarningStatusVisibility { get; set; }
    public string TemperatureWarningStatusText { get; set; }
    public bool WarningStatusVisibility { get; set; }
    public string WarningStatusText { get; set; }
    public bool CriticalStatusVisibility { get; set; }
    public string CriticalStatusText { get; set; }

    // ---------------------------------------------------------------------------

    public NvmeHealthAttributeDataInfo()
    {
        // Value is not set here, so it stays null, and AttributeState keeps its Informational
        // default.
        this.Key = null;
        this.Name = null;
        this.Description = null;
    }

    public NvmeHealthAttributeDataInfo(string Key, string Name, string Description)
    {
        this.Key = Key;
        this.Name = Name;
        this.Description = Description;
    }

    /// <summary>
    /// Of the three constructors, only this one sets Value and AttributeState.
    /// </summary>
    public NvmeHealthAttributeDataInfo(
        AttributeStates AttributeState,
        string Key,
        string Name,
        string Value,
        string Description)
    {
        this.AttributeState = AttributeState;
        this.Key = Key;
        this.Name = Name;
        this.Value = Value;
        this.Description = Description;
    }

    // --------------------------------------------------------------------

    public event PropertyChangedEventHandler PropertyChanged;

    private void OnChanged()
    {
        PropertyChanged?.Invoke(
            this,
            new PropertyChangedEventArgs(string.Empty));
    }
}
