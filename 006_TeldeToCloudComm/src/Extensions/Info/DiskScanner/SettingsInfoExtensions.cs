using System;
using System.Linq;
using TeldeTo.Cloud.Comm.Info.DiskScanner;

namespace TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner
{
    /// <summary>
    ///     Common extensions for <see cref="SettingsInfo"/>
    /// </summary>
    public static class SettingsInfoExtensions
    {
        public static TimeOnly GetScanStartTime(this SettingsInfo settings)
        {
            return TimeOnly.FromTimeSpan(settings.ScanTimeOfDay);
        }

        public static TimeOnly GetScanStopTime(this SettingsInfo settings)
        {
            return TimeOnly.FromTimeSpan(settings.GetScanStopTimeOfDay());
        }

        /// <summary>
        ///     Get the recheck interval for the specified disk.
        /// </summary>
        /// <param name="setting"></param>
        /// <param name="blockDevice"></param>
        /// <param name="blockDeviceSettings"></param>
        /// <returns></returns>
        public static TimeSpan? GetRecheckInterval(this SettingsInfo setting, BlockDeviceInfo blockDevice, BlockDeviceSettingsInfo blockDeviceSettings)
        {
            // Null means no recheck interval applies. HDD media keep null unless their interval is
            // above zero.
            TimeSpan? interval = default;

            // Cloud Drive media.
            if (blockDevice.IsCloudDrive)
                interval = setting.RecheckReadableIntervalCloudDrive;

            // Local SSD media.
            else if (!blockDevice.GetIncursSeekPenalty(blockDeviceSettings))
                interval = setting.RecheckReadableIntervalSsd;

            // Local HDD media.
            else if (setting.RecheckReadableInterval > TimeSpan.Zero)
                interval = setting.RecheckReadableInterval;

            // Per-disk override.
            if (blockDeviceSettings?.RecheckInterval != null)
                interval = blockDeviceSettings.RecheckInterval.Value;

            return interval;
        }

        /// <summary>
        ///     Get the unreadable recheck interval for the specified disk.
        /// </summary>
        /// <param name="settings"></param>
        /// <param name="blockDevice"></param>
        /// <param name="blockDeviceSettings"></param>
        /// <returns></returns>
        public static TimeSpan? GetUnreadableRecheckInterval(this SettingsInfo settings, BlockDeviceInfo blockDevice, BlockDeviceSettingsInfo blockDeviceSettings)
        {
            TimeSpan? interval = default;

            // Cloud Drive media.
            if (blockDevice.IsCloudDrive)
                interval = settings.RecheckUnreadableIntervalCloudDrive;

            // Local SSD media.
            else if (!blockDevice.GetIncursSeekPenalty(blockDeviceSettings))
                interval = settings.RecheckUnreadableIntervalSsd;

            // Local HDD media.
            else if (settings.RecheckUnreadableInterval > TimeSpan.Zero)
                interval = settings.RecheckUnreadableInterval;

            return interval;
        }

        /// <summary>
        ///     Get the recheck filesystem interval for the specified disk.
        /// </summary>
        /// <param name="settings"></param>
        /// <param name="blockDevice"></param>
        /// <param name="blockDeviceSettings"></param>
        /// <returns></returns>
        public static TimeSpan? GetRecheckFilesystemInterval(this SettingsInfo settings, BlockDeviceInfo blockDevice, BlockDeviceSettingsInfo blockDeviceSettings)
        {
            TimeSpan? interval = default;

            // Cloud Drive media.
            if (blockDevice.IsCloudDrive)
                interval = settings.RecheckFilesystemIntervalCloudDrive;

            // Local SSD media.
            else if (!blockDevice.GetIncursSeekPenalty(blockDeviceSettings))
                interval = settings.RecheckFilesystemIntervalSsd;

            // Local HDD media.
            else if (settings.RecheckFilesystemInterval > TimeSpan.Zero)
                interval = settings.RecheckFilesystemInterval;

            return interval;
        }

        /// <summary>
        ///     Gets the scan stop time of day.
        ///     When set to zero (or exactly 24h), the automatic scan never automatically stops.
        ///     When it runs past midnight, this is less than the scan start time.
        /// </summary>
        /// <param name="settings"></param>
        /// <returns></returns>
        public static TimeSpan GetScanStopTimeOfDay(this SettingsInfo settings)
        {
            // A duration of zero, negative or a full day or more returns the start time itself,
            // which callers read as "never stops automatically".
            if (settings.ScanDuration <= TimeSpan.Zero ||
                settings.ScanDuration >= TimeSpan.FromDays(1))
                return settings.ScanTimeOfDay;

            // Example: start 22:00 plus 4h gives 26:00, which wraps to 02:00. A duration under one
            // day means at most one wrap is ever needed.
            var stopTimeOfDay = settings.ScanTimeOfDay + settings.ScanDuration;
            if (stopTimeOfDay >= TimeSpan.FromDays(1))
                stopTimeOfDay -= TimeSpan.FromDays(1);

            return stopTimeOfDay;
        }
        
        public static TimeSpan GetTimeToStartScan(this SettingsInfo settings, DateTime? fromDate = null)
        {
            if (fromDate == null)
                fromDate = DateTime.Now;

            var localFromDate = fromDate.Value.ToLocalTime();

            var fromTimeOfDay = localFromDate.TimeOfDay;
            var scanStartTimeOfDay = settings.ScanTimeOfDay;
            var scanStopTimeOfDay = settings.GetScanStopTimeOfDay();

            // Equal start and stop means the scan has no stop time, so only the weekday decides
            // whether it runs now.
            if (scanStartTimeOfDay == scanStopTimeOfDay)
            {
                if (!settings.IsScanningAutomaticallyToday(fromDate))
                {
                    // Automatic scanning is not scheduled for today.
                    // We'll return the time till midnight here.
                    var time = TimeSpan.FromDays(1) - fromTimeOfDay;
                    if (time < TimeSpan.Zero)
                        time = TimeSpan.Zero;
                    return time;
                }

                // Automatic scanning is enabled today.
                return TimeSpan.Zero;
            }

            // The scan window runs past midnight.
            if (scanStopTimeOfDay < scanStartTimeOfDay)
            {
                if (fromTimeOfDay < scanStopTimeOfDay)
                    fromTimeOfDay += TimeSpan.FromDays(1);
                scanStopTimeOfDay += TimeSpan.FromDays(1);
            }

            // The stop bound is inclusive, so being exactly at the stop time still counts as
            // inside the window.
            if (fromTimeOfDay >= scanStartTimeOfDay && fromTimeOfDay <= scanStopTimeOfDay)
            {
                // The weekday is checked for the local date of the given time. For a window past
                // midnight this is the day after the one it started on.
                if (settings.IsScanningAutomaticallyToday(fromDate))
                {
                    // We're already in scan time.
                    return TimeSpan.Zero;
                }
            }

            // Outside the window, or on a day without scanning, this counts to the next start. A
            // negative value means today's start has passed, so one day is added.
            var timeLeftTillScanTime = scanStartTimeOfDay - fromTimeOfDay;

            if (timeLeftTillScanTime < TimeSpan.Zero)
                timeLeftTillScanTime += TimeSpan.FromDays(1);

            return timeLeftTillScanTime;
        }

        public static TimeSpan GetTimeToStopScan(this SettingsInfo settings, DateTime? theFromDate = null)
        {
            if (theFromDate == null)
                theFromDate = DateTime.Now;

            var fromDate = theFromDate.Value;
            var localFromDate = fromDate.ToLocalTime();

            var fromTimeOfDay = localFromDate.TimeOfDay;
            var scanStartTimeOfDay = settings.ScanTimeOfDay;
            var scanStopTimeOfDay = settings.GetScanStopTimeOfDay();

            // A window with no stop time never ends, so TimeSpan.MaxValue stands for "never".
            // Callers must not add it to a date.
            if (scanStartTimeOfDay == scanStopTimeOfDay)
                return TimeSpan.MaxValue;

            // Same shift as in GetTimeToStartScan, so the window past midnight is measured in one
            // piece.
            if (scanStopTimeOfDay < scanStartTimeOfDay)
            {
                if (fromTimeOfDay < scanStopTimeOfDay)
                    fromTimeOfDay += TimeSpan.FromDays(1);
                scanStopTimeOfDay += TimeSpan.FromDays(1);
            }

            if (fromTimeOfDay >= scanStartTimeOfDay && fromTimeOfDay <= scanStopTimeOfDay)
            {
                if (settings.IsScanningAutomaticallyToday(fromDate))
                    return scanStopTimeOfDay - fromTimeOfDay;
            }

            // Zero means outside the window, or today is not a scan day.
            return TimeSpan.Zero;
        }

        public static bool IsScanningAutomaticallyToday(this SettingsInfo settings, DateTime? forDate = null)
        {
            if (forDate == null)
                forDate = DateTime.Now;

            // All is checked first so that no bit test is needed when every day is allowed.
            if (settings.ScanDaysOfWeek == SettingsInfo.DayOfWeekFlags.All)
                return true;

            // Sunday is bit 0, following DayOfWeek, so ScanDaysOfWeek must use the same bit order.
            var test = 1 << (int)forDate.Value.ToLocalTime().DayOfWeek;

            return (test & (int)settings.ScanDaysOfWeek) == test;
        }
    }
}
