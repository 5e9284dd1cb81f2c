/*
 * Supplies the built-in values for the advanced settings, keyed by the string name of each setting
 * enum member. Setting pairs a declared type with a boxed value, and its implicit conversions let
 * the static table be written with plain literals. Each typed getter looks up the name under a
 * lock and returns the value only when its boxed type matches exactly, otherwise it throws.
 * Settings and GetDefaultSettings hand out read-only copies of the table, and the getters and
 * Settings are virtual so a derived class can override them.
 */
using Serilog;

namespace TeldeTo.Cloud.Comm.Plumbing.Services;

public class DefaultAdvancedSettings : IAdvancedSettings
{
    private readonly ILogger _logger = Log.ForContext<DefaultAdvancedSettings>();
    /// <summary>
    /// Guards every read of the shared static table, but it is per instance, so two instances do
    /// not exclude each other.
    /// </summary>
    private readonly object _lock = new();

    /// <summary>
    /// Keeps the declared type beside the value so that a null entry still records which type it
    /// stands for.
    /// </summary>
    public class Setting
    {
        public Setting(Type type, object? value)
        {
            Type = type;
            Value = value;
        }

        public Type Type { get; }
        public object? Value { get; }

        /// <summary>
        /// Builds a null entry for T. The check accepts classes (strings and arrays included) and
        /// Nullable types such as int?. It throws for plain value types such as int, which cannot
        /// hold null, and for interfaces, because IsClass is false for them.
        /// </summary>
        public static Setting Null<T>()
        {
            var t = typeof(T);
            if (!(t.IsClass || (t.IsValueType && Nullable.GetUnderlyingType(t) != null)))
            {
                throw new InvalidOperationException("T must be a reference type or a nullable value type.");
            }

            return new Setting(typeof(T), null);
        }

        /// <summary>
        /// Each conversion records the exact static type, so a literal 2 becomes an int entry and
        /// 0UL a ulong entry; a getter for another numeric width will not match that entry.
        /// </summary>
        public static implicit operator Setting(bool value)
        {
            return new Setting(typeof(bool), value);
        }

        public static implicit operator Setting(int value)
        {
            return new Setting(typeof(int), value);
        }

        public static implicit operator Setting(uint value)
        {
            return new Setting(typeof(uint), value);
        }

        public static implicit operator Setting(long value)
        {
            return new Setting(typeof(long), value);
        }

        public static implicit operator Setting(ulong value)
        {
            return new Setting(typeof(ulong), value);
        }

        public static implicit operator Setting(Int128 value)
        {
            return new Setting(typeof(Int128), value);
        }

        public static implicit operator Setting(UInt128 value)
        {
            return new Setting(typeof(UInt128), value);
        }

        /// <summary>
        /// A null string converts to a Setting typed string with a null value, which GetString then
        /// rejects because null does not match the string pattern.
        /// </summary>
        public static implicit operator Setting(string value)
        {
            return new Setting(typeof(string), value);
        }

        public static implicit operator Setting(string[] value)
        {
            return new Setting(typeof(string[]), value);
        }

        public static implicit operator Setting(TimeSpan value)
        {
            return new Setting(typeof(TimeSpan), value);
        }
    }

    /// <summary>
    /// Keys are enum member names from ToString, and the getters build their lookup keys the same
    /// way, so renaming a member changes both sides together. Only the Bool, Int32, UInt64 and
    /// TimeSpan groups have entries here, so the UInt32, Int64, Int128, UInt128, string and
    /// string[] getters throw for every name unless a subclass overrides them.
    /// </summary>
    private static readonly IDictionary<string, Setting> DefaultSettings = new Dictionary<string, Setting>()
    {
        [IAdvancedSettings.Int32SettingNames.DiskScanner_AppStates_Heat_OverheatThresholdC.ToString()] = 2,

        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_ProbeNvmeIdentifyController.ToString()] = true,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_ProbeNvmeHealth.ToString()] = true,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_ProbeAtaIdentifyDevice.ToString()] = true,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_ProbeAtaIdentifyDeviceUsb.ToString()] = true,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_ProbeAtaHealth.ToString()] = true,
        [IAdvancedSettings.TimeSpanSettingNames.DiskScanner_Devices_ProbeAtaHealthThrottle.ToString()] = TimeSpan.Zero,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_ProbeAtaHealthInWorkWindowOnly.ToString()] = false,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_ProbeAtaHealthWhenNotInStandbyOnly.ToString()] = false,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_ProbeChecksumValidation.ToString()] = true,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_CloudProbeAtaUsb.ToString()] = false,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Devices_CloudProbeAtaHealth.ToString()] = true,

        [IAdvancedSettings.BoolSettingNames.DiskScanner_FilesystemCheck_Enabled.ToString()] = true,
        [IAdvancedSettings.TimeSpanSettingNames.DiskScanner_FilesystemCheck_PostUnmountScanDelay.ToString()] = TimeSpan.FromMinutes(60),

        [IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_FilesystemCheckErrors.ToString()] = false,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthNvmeCriticalWarnings.ToString()] = false,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthNvmeWarnings.ToString()] = false,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthSmartCriticalWarnings.ToString()] = false,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_OnDeviceHealthSmartWarnings.ToString()] = false,
        [IAdvancedSettings.BoolSettingNames.DiskScanner_Simulate_SectorVerifierReads.ToString()] = false,
        [IAdvancedSettings.UInt64SettingNames.DiskScanner_Simulate_SectorVerifierUnreadableSectorCount.ToString()] = 0UL,
    };

    /// <summary>
    /// Returns a new read-only dictionary of the Setting objects. The dictionary is a copy, but the
    /// Setting objects are shared with the table, and so are any arrays they hold.
    /// </summary>
    protected IDictionary<string, Setting> GetDefaultSettings()
    {
        lock (_lock)
        {
            return DefaultSettings.ToDictionary(kvp => kvp.Key, kvp => kvp.Value).AsReadOnly();
        }
    }

    public virtual IReadOnlyDictionary<string, object?> Settings
    {
        get
        {
            lock (_lock)
            {
                // Unwraps each Setting to its boxed value, so callers see the values but not the
                // declared types; a null entry would appear as null.
                return DefaultSettings.ToDictionary(kvp => kvp.Key, kvp => kvp.Value.Value).AsReadOnly();
            }
        }
    }

    public virtual bool GetBool(IAdvancedSettings.BoolSettingNames name)
    {
        lock (_lock)
        {
            // The bool pattern fails for a missing key, a null value or a value of another type,
            // and all three cases fall through to the throw.
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is bool value)
            {
                return value;
            }

            // Target-typed new in a throw creates a plain System.Exception carrying the setting
            // name.
            throw new($"Expected default bool setting not found. (Name={name})");
        }
    }

    public virtual int GetInt32(IAdvancedSettings.Int32SettingNames name)
    {
        lock (_lock)
        {
            // Under this table DiskScanner_AppStates_Heat_OverheatThresholdC yields 2, and any
            // other Int32 name throws.
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is int value)
            {
                return value;
            }

            throw new($"Expected default int setting not found. (Name={name})");
        }
    }

    public virtual uint GetUInt32(IAdvancedSettings.UInt32SettingNames name)
    {
        lock (_lock)
        {
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is uint value)
            {
                return value;
            }

            throw new($"Expected default uint setting not found. (Name={name})");
        }
    }

    public virtual long GetInt64(IAdvancedSettings.Int64SettingNames name)
    {
        lock (_lock)
        {
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is long value)
            {
                return value;
            }

            throw new($"Expected default long setting not found. (Name={name})");
        }
    }

    public virtual ulong GetUInt64(IAdvancedSettings.UInt64SettingNames name)
    {
        lock (_lock)
        {
            // DiskScanner_Simulate_SectorVerifierUnreadableSectorCount matches here because its
            // literal 0UL was stored as ulong; written as 0 it would be an int, and this getter
            // would throw.
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is ulong value)
            {
                return value;
            }

            throw new($"Expected default ulong setting not found. (Name={name})");
        }
    }

    public virtual Int128 GetInt128(IAdvancedSettings.Int128SettingNames name)
    {
        lock (_lock)
        {
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is Int128 value)
            {
                return value;
            }

            throw new($"Expected default Int128 setting not found. (Name={name})");
        }
    }

    public virtual UInt128 GetUInt128(IAdvancedSettings.UInt128SettingNames name)
    {
        lock (_lock)
        {
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is UInt128 value)
            {
                return value;
            }

            throw new($"Expected default UInt128 setting not found. (Name={name})");
        }
    }

    public virtual string GetString(IAdvancedSettings.StringSettingNames name)
    {
        lock (_lock)
        {
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is string value)
            {
                return value;
            }

            throw new($"Expected default string setting not found. (Name={name})");
        }
    }

    public virtual string[] GetStringArray(IAdvancedSettings.StringArraySettingNames name)
    {
        lock (_lock)
        {
            // The array instance held in the table is returned as is, so writes into it are seen
            // by later calls.
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is string[] value)
            {
                return value;
            }

            throw new($"Expected default string[] setting not found. (Name={name})");
        }
    }

    public virtual TimeSpan GetTimeSpan(IAdvancedSettings.TimeSpanSettingNames name)
    {
        lock (_lock)
        {
            // Under this table DiskScanner_FilesystemCheck_PostUnmountScanDelay yields 60 minutes
            // and DiskScanner_Devices_ProbeAtaHealthThrottle yields TimeSpan.Zero.
            if (DefaultSettings.TryGetValue(name.ToString(), out var setting) && setting.Value is TimeSpan value)
            {
                return value;
            }

            throw new($"Expected default TimeSpan setting not found. (Name={name})");
        }
    }
}
