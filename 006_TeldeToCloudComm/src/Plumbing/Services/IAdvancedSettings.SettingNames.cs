namespace TeldeTo.Cloud.Comm.Plumbing.Services;

/// <summary>
/// The setting-name enums of the value types that have no default setting yet.
/// </summary>
public partial interface IAdvancedSettings
{
    public enum UInt32SettingNames { }

    public enum Int64SettingNames { }

    public enum Int128SettingNames { }

    public enum UInt128SettingNames { }

    public enum StringSettingNames { }

    public enum StringArraySettingNames { }
}
