/*
 * Read-only view of scheduling, power, recheck-interval, temperature and thrashing settings for
 * the disk scanner. Every member is a getter, so code holding this interface can read values but
 * cannot change them through it. Nullable members let an implementation report that no value is
 * set, which is distinct from any real value, while the non-nullable members always yield a value.
 */
#nullable enable

namespace TeldeTo.Cloud.Comm.Info.DiskScanner;

internal interface ISettingsProfile
{
    bool StartStopAutomatically { get; }

    /// <summary>
    /// Nullable, so null is distinguishable from every real date.
    /// </summary>
    DateTime?          StartStopPausedUntil           { get; }
    TimeSpan           ScanTimeOfDay                  { get; }
    TimeSpan           ScanDuration                   { get; }
    /// <summary>
    /// This flags type is nested in SettingsInfo, and its values are declared there.
    /// </summary>
    SettingsInfo.DayOfWeekFlags ScanDaysOfWeek        { get; }
    TimeSpan?          ScanPastDue                    { get; }
    TimeSpan?          AutoScanCloudDrivesDelay       { get; }
    bool               NoAutoScanRemovableDevices     { get; }
    TimeSpan?          AutoScanRemovableDevicesDelay  { get; }
    bool               NoAutomaticScanOnBattery       { get; }
    /// <summary>
    /// This readable-recheck interval is non-nullable, while its cloud-drive and SSD variants and
    /// all three unreadable-recheck intervals below may be null.
    /// </summary>
    TimeSpan           RecheckReadableInterval        { get; }
    TimeSpan?          RecheckReadableIntervalCloudDrive { get; }
    TimeSpan?          RecheckReadableIntervalSsd     { get; }
    TimeSpan?          RecheckUnreadableInterval      { get; }
    TimeSpan?          RecheckUnreadableIntervalCloudDrive { get; }
    TimeSpan?          RecheckUnreadableIntervalSsd   { get; }
    bool               SuspendOnHotDisk               { get; }
    double             HotDiskThrottleSpeed           { get; }
    bool               BackgroundIo                   { get; }
    bool               PreventSleep                   { get; }
    bool               AutoMaximumOperatingTemperature
    {
        get;
    }
    /// <summary>
    /// Both automatic thresholds are nullable, unlike the non-nullable HDD and SSD maximum
    /// temperatures further down.
    /// </summary>
    double?            AutoMaximumOperatingTemperatureThresholdCSsd
    {
        get;
    }
    double?            AutoMaximumOperatingTemperatureThresholdCHdd
    {
        get;
    }
    double             MaximumTemperatureCHdd         { get; }
    double             MaximumTemperatureCSsd         { get; }
    bool               EqualizeTemperatures           { get; }
    double             EqualizeTemperaturesAllowTemperatureFloatC
    {
        get;
    }
    /// <summary>
    /// All three filesystem recheck intervals are nullable.
    /// </summary>
    TimeSpan?          RecheckFilesystemIntervalSsd        { get; }
    TimeSpan?          RecheckFilesystemInterval      { get; }
    TimeSpan?          RecheckFilesystemIntervalCloudDrive { get; }
    bool               WakeUpToScan                   { get; }
    /// <summary>
    /// Both thrashing members are nullable, and their types are nested in SettingsInfo.
    /// </summary>
    SettingsInfo.ThrashingSensitivityLevels?        ThrashingSensitivity            { get; }
    SettingsInfo.ThrashingDeviceTypesFlags?         ThrashingDeviceTypes            { get; }
}
