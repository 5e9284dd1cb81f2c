namespace TeldeTo.Cloud.Comm.Interfaces.Services
{
    /// <summary>
    /// Retrieval of advanced settings.
    /// </summary>
    public partial interface IAdvancedSettings
    {
        /// <summary>
        /// Read-only dictionary of all settings.
        /// </summary>
        IReadOnlyDictionary<string, object?> Settings { get; }
        /// <summary>
        /// Enumerates valid setting names to use for <see cref="GetBool"/>.
        /// </summary>
        enum BoolSettingNames
        {
            /// <summary>
            /// Enables NVMe identify controller.
            /// </summary>
            DiskScanner_Devices_ProbeNvmeIdentifyController,
            /// <summary>
            /// Enables the NVMe health data reads.
            /// </summary>
            DiskScanner_Devices_ProbeNvmeHealth,
            /// <summary>
            /// Enables ATA device identifier.
            /// </summary>
            DiskScanner_Devices_ProbeAtaIdentifyDevice,
            /// <summary>
            /// Enables ATA device identifier over USB.
            /// </summary>
            DiskScanner_Devices_ProbeAtaIdentifyDeviceUsb,
            /// <summary>
            /// Enables ATA health reads.
            /// </summary>
            DiskScanner_Devices_ProbeAtaHealth,
            /// <summary>
            /// Limits the ATA health reads to work window.
            /// If device is outside of work window no reads should occur.
            /// Does not take priority over throttling and state of device (not in standby).
            /// </summary>
            DiskScanner_Devices_ProbeAtaHealthInWorkWindowOnly,
            /// <summary>
            /// Reads ATA health data only when device should not in standby,
            /// that is not spinning down or spun down. 
            /// </summary>
            DiskScanner_Devices_ProbeAtaHealthWhenNotInStandbyOnly,
            /// <summary>
            /// Enables the checksum validation on ATA SMART_READ_DATA.
            /// </summary>
            DiskScanner_Devices_ProbeChecksumValidation,
            /// <summary>
            /// Probes for ATA info over USB on cloud/volume devices.
            /// </summary>
            DiskScanner_Devices_CloudProbeAtaUsb,
            /// <summary>
            /// Probes for ATA health on cloud/volume devices. This is for standby save.
            /// </summary>
            DiskScanner_Devices_CloudProbeAtaHealth,
            /// <summary>
            /// Enables the filesystem check.
            /// </summary>
            DiskScanner_FilesystemCheck_Enabled,
            /// <summary>
            /// Filesystem scan simulates reporting filesystem errors every time scan is performed. Debug only.
            /// </summary>
            DiskScanner_Simulate_FilesystemCheckErrors,
            /// <summary>
            /// Simulates NVMe health readings that would display critical warnings.
            /// </summary>
            DiskScanner_Simulate_OnDeviceHealthNvmeCriticalWarnings,
            /// <summary>
            /// Simulates NVMe health readings that would display warnings (temperature related).
            /// </summary>
            DiskScanner_Simulate_OnDeviceHealthNvmeWarnings,
            /// <summary>
            /// Simulates on device ATA health with critical SMART warnings.
            /// </summary>
            DiskScanner_Simulate_OnDeviceHealthSmartCriticalWarnings,
            /// <summary>
            /// Simulates on device ATA health with SMART warnings.
            /// </summary>
            DiskScanner_Simulate_OnDeviceHealthSmartWarnings,
            /// <summary>
            /// Simulates Sector Verifier unsuccessful reads.
            /// See <see cref="UInt64SettingNames.DiskScanner_Simulate_SectorVerifierUnreadableSectorCount"/>.
            /// </summary>
            DiskScanner_Simulate_SectorVerifierReads,
        }
        /// <summary>
        /// Enumerates valid setting names to use for <see cref="GetInt32"/>.
        /// </summary>
        enum Int32SettingNames
        {
            /// <summary>
            /// Temperature over which the device is considered as overheating.
            /// </summary>
            DiskScanner_AppStates_Heat_OverheatThresholdC
        }
        /// <summary>
        /// Enumerates valid setting names to use for <see cref="GetTimeSpan"/>.
        /// </summary>
        enum TimeSpanSettingNames
        {
            /// <summary>
            /// Delays an execution of the scanner after program detects there is no open file for a disk which previously had open files.
            /// Can help if user is accessing the drive in a loop, opening/closing files. 
            /// </summary>
            DiskScanner_Devices_ProbeAtaHealthThrottle,
            /// <summary>
            /// When <see cref="BoolSettingNames.DiskScanner_FilesystemCheck_Enabled"/> is enabled.
            /// Delays any filesystem checks until a specified time has passed since volume unmount.
            /// </summary>
            DiskScanner_FilesystemCheck_PostUnmountScanDelay,
        }
        /// <summary>
        /// Enumerates valid setting names to use for <see cref="GetUInt64"/>.
        /// </summary>
        enum UInt64SettingNames
        {
            /// <summary>
            /// If <see cref="BoolSettingNames.DiskScanner_Simulate_SectorVerifierReads"/> is enabled,
            /// simulates a specific number of unsuccessful read reports.
            /// </summary>
            DiskScanner_Simulate_SectorVerifierUnreadableSectorCount
        }
        /// <returns>Returns <see langword="false"/> if setting is not found.</returns>
        bool GetBool(BoolSettingNames name);
        /// <returns>Returns 0 if setting is not found.</returns>
        int GetInt32(Int32SettingNames name);
        /// <returns>Returns 0 if setting is not found.</returns>
        uint GetUInt32(UInt32SettingNames name);
        /// <summary>
        /// Returns 0 if setting is not found.
        /// </summary>
        long GetInt64(Int64SettingNames name);
        /// <returns>Returns 0 if setting is not found.</returns>
        ulong GetUInt64(UInt64SettingNames name);
        /// <returns>Returns 0 if setting is not found.</returns>
        Int128 GetInt128(Int128SettingNames name);
        /// <returns>Returns 0 if setting is not found.</returns>
        UInt128 GetUInt128(UInt128SettingNames name);
        /// <returns>Returns <see langword="null"/> if setting is not found.</returns>
        string? GetString(StringSettingNames name);
        /// <returns>Returns <see langword="null"/> if setting is not found.</returns>
        string?[]? GetStringArray(StringArraySettingNames name);
        /// <returns>Returns <see cref="TimeSpan.Zero"/> if setting is not found.</returns>
        TimeSpan GetTimeSpan(TimeSpanSettingNames name);
    }
}
