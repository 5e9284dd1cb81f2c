/*
 * Typed access to named advanced settings. Each getter takes a name from its own enum, so a name
 * of one kind cannot be passed to the getter for another kind. The Settings dictionary exposes the
 * same data by string key with object values.
 */
#nullable enable

using System.Collections.Generic;
using System.Numerics;

namespace TeldeTo.Cloud.Comm.Plumbing.Services;

public partial interface IAdvancedSettings
{
    /// <summary>
    /// Values are typed as object, so readers of this dictionary must cast them, which the typed
    /// getters avoid.
    /// </summary>
    IReadOnlyDictionary<string, object> Settings { get; }

    bool      GetBool(BoolSettingNames name);
    int       GetInt32(Int32SettingNames name);
    uint      GetUInt32(UInt32SettingNames name);
    long      GetInt64(Int64SettingNames name);
    ulong     GetUInt64(UInt64SettingNames name);
    Int128    GetInt128(Int128SettingNames name);
    UInt128   GetUInt128(UInt128SettingNames name);
    string    GetString(StringSettingNames name);
    string[]  GetStringArray(StringArraySettingNames name);
    TimeSpan  GetTimeSpan(TimeSpanSettingNames name);

    /// <summary>
    /// Only the first member is set to 0 explicitly, and the rest count up from it. For example,
    /// ProbeNvmeHealth is 1 and SectorVerifierReads is 16. Inserting a member shifts the value of
    /// every member after it.
    /// </summary>
    public enum BoolSettingNames
    {
        DiskScanner_Devices_ProbeNvmeIdentifyController = 0,
        DiskScanner_Devices_ProbeNvmeHealth,
        DiskScanner_Devices_ProbeAtaIdentifyDevice,
        DiskScanner_Devices_ProbeAtaIdentifyDeviceUsb,
        DiskScanner_Devices_ProbeAtaHealth,
        DiskScanner_Devices_ProbeAtaHealthInWorkWindowOnly,
        DiskScanner_Devices_ProbeAtaHealthWhenNotInStandbyOnly,
        DiskScanner_Devices_ProbeChecksumValidation,
        DiskScanner_Devices_CloudProbeAtaUsb,
        DiskScanner_Devices_CloudProbeAtaHealth,
        DiskScanner_FilesystemCheck_Enabled,
        DiskScanner_Simulate_FilesystemCheckErrors,
        DiskScanner_Simulate_OnDeviceHealthNvmeCriticalWarnings,
        DiskScanner_Simulate_OnDeviceHealthNvmeWarnings,
        DiskScanner_Simulate_OnDeviceHealthSmartCriticalWarnings,
        DiskScanner_Simulate_OnDeviceHealthSmartWarnings,
        DiskScanner_Simulate_SectorVerifierReads
    }

    public enum Int32SettingNames
    {
        DiskScanner_AppStates_Heat_OverheatThresholdC = 0
    }

    /// <summary>
    /// Both values are set explicitly, so reordering these members keeps their numbers.
    /// </summary>
    public enum TimeSpanSettingNames
    {
        DiskScanner_Devices_ProbeAtaHealthThrottle = 0,
        DiskScanner_FilesystemCheck_PostUnmountScanDelay = 1
    }
    public enum UInt64SettingNames
    {
        DiskScanner_Simulate_SectorVerifierUnreadableSectorCount = 0
    }
}
