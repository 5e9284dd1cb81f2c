/*
 * Holds the disk scanner's settings as a single persisted record, plus a set of named profile
 * snapshots derived from it. Every settings property stores its value under WriteLock and calls
 * OnChanged only when the value actually differs. SetDefaults runs a chain of version-gated
 * blocks. Each block fills in the properties tied to its version number and raises Version, so a
 * stored record only receives the blocks newer than its saved Version. The nested SettingsDefaults
 * class copies the full default property set into a plain object and then overrides a few fields
 * per profile, and the last block stores one such snapshot per profile in Profiles.
 */
using BelviRo.OmniStore;

using Newtonsoft.Json;

using NodaTime;

using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

using System;
using System.Collections.Generic;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner
{
    [CloudSynchronizationRule(SynchronizationType = ClientLibrary.Service.StoreSynchronization.SynchronizationTypes.Single)]
    public class SettingsInfo : CloudStorableInfo, ISettingsProfile
    {
        /// <summary>
        /// Serialized despite being protected because of JsonProperty, this is the marker
        /// SetDefaults compares against. A record loaded with Version 12 only runs the 13, 15 and
        /// 27 blocks. It is an auto-property, so changing it never calls OnChanged by itself.
        /// </summary>
        [JsonProperty]
        protected int Version { get; set; }

        /// <summary>
        /// Leaves every field at its type default (Version 0, false, zero TimeSpan, null) until
        /// SetDefaults runs. The SettingsDefaults constructor relies on this, because its temporary
        /// instance starting at Version 0 makes every migration block apply.
        /// </summary>
        public SettingsInfo()
        {
        }

        /// <summary>
        /// A detached, plain copy of the profile-relevant settings: its properties are
        /// auto-properties with no WriteLock and no change notification, so editing a profile never
        /// calls OnChanged on the owning SettingsInfo.
        /// </summary>
        public class SettingsDefaults : ISettingsProfile
        {
            /// <summary>
            /// Used as the keys of the Profiles dictionary, with one snapshot stored per value by
            /// the version 27 block.
            /// </summary>
            public enum Profiles
            {
                Default,
                Nightly,
                Weekend,
                Manual,
            }

            public bool StartStopAutomatically { get; set; }
            public DateTime? StartStopPausedUntil { get; set; }
            public TimeSpan ScanTimeOfDay { get; set; }
            public TimeSpan ScanDuration { get; set; }
            public DayOfWeekFlags ScanDaysOfWeek { get; set; }
            public TimeSpan? ScanPastDue { get; set; }
            public TimeSpan? AutoScanCloudDrivesDelay { get; set; }
            public bool NoAutoScanRemovableDevices { get; set; }
            public TimeSpan? AutoScanRemovableDevicesDelay { get; set; }
            public bool NoAutomaticScanOnBattery { get; set; }
            public TimeSpan RecheckReadableInterval { get; set; }
            public TimeSpan? RecheckReadableIntervalCloudDrive { get; set; }
            public TimeSpan? RecheckReadableIntervalSsd { get; set; }
            public TimeSpan? RecheckUnreadableInterval { get; set; }
            public TimeSpan? RecheckUnreadableIntervalCloudDrive { get; set; }
            public TimeSpan? RecheckUnreadableIntervalSsd { get; set; }
            public bool SuspendOnHotDisk { get; set; }
            public double HotDiskThrottleSpeed { get; set; }
            public bool BackgroundIo { get; set; }
            public bool PreventSleep { get; set; }
            public bool AutoMaximumOperatingTemperature { get; set; }
            public double? AutoMaximumOperatingTemperatureThresholdCSsd { get; set; }
            public double? AutoMaximumOperatingTemperatureThresholdCHdd { get; set; }
            public double MaximumTemperatureCHdd { get; set; }
            public double MaximumTemperatureCSsd { get; set; }
            public bool EqualizeTemperatures { get; set; }
            public double EqualizeTemperaturesAllowTemperatureFloatC { get; set; }
            public TimeSpan? RecheckFilesystemIntervalSsd { get; set; }
            public TimeSpan? RecheckFilesystemInterval { get; set; }
            public TimeSpan? RecheckFilesystemIntervalCloudDrive { get; set; }
            public bool WakeUpToScan { get; set; }
            public ThrashingSensitivityLevels? ThrashingSensitivity { get; set; }
            public ThrashingDeviceTypesFlags? ThrashingDeviceTypes { get; set; }

            /// <summary>
            /// Leaves every property at its type default. Only the other constructor fills in the
            /// base defaults and the per-profile overrides.
            /// </summary>
            public SettingsDefaults()
            {
            }

            /// <summary>
            /// Builds a profile in two steps: take the current defaults, then apply the overrides.
            /// Passing createDefaultProfiles false matters, because otherwise the version 27 block
            /// on the temporary instance would construct SettingsDefaults again and recurse without
            /// end. The private overload is called here, so base.SetDefaults never runs for the
            /// temporary instance.
            /// </summary>
            public SettingsDefaults(BelviRo.OmniStore.Store store, Profiles profile)
            {
                // A fresh instance has Version 0, so every block from 9 up to 27 applies and the
                // snapshot reflects the newest defaults.
                var settings = new SettingsInfo();
                settings.SetDefaults(store, createDefaultProfiles: false);
                SetFromSettings(settings);

                // Only the fields named in a case differ from the base defaults. Profiles.Default
                // sets StartStopAutomatically to true, which the version 9 block already set, so
                // that profile equals the base defaults. A value outside the four cases keeps the
                // base defaults unchanged.
                switch (profile)
                {
                    case Profiles.Default:
                        StartStopAutomatically = true;
                        break;

                    // Gives a window from 00:00 to 08:00: a start of 0 h plus a duration of 8 h,
                    // which ScanStopTimeOfDay reports as 08:00. ScanPastDue becomes 7 days instead
                    // of the default null.
                    case Profiles.Nightly:
                        StartStopAutomatically = true;
                        ScanTimeOfDay = TimeSpan.FromHours(0);
                        ScanDuration = TimeSpan.FromHours(8);
                        ScanPastDue = TimeSpan.FromDays(7);
                        break;

                    // Sunday is bit 0 and Saturday is bit 6, so the stored mask is 1 | 64 = 65
                    // instead of All (127).
                    case Profiles.Weekend:
                        StartStopAutomatically = true;
                        ScanDaysOfWeek = DayOfWeekFlags.Sunday | DayOfWeekFlags.Saturday;
                        break;

                    case Profiles.Manual:
                        StartStopAutomatically = false;
                        break;
                }
            }

            /// <summary>
            /// Reads through ISettingsProfile, so it copies exactly the members declared there.
            /// DisableTeldeToScanner has no counterpart in SettingsDefaults, so profiles never
            /// carry it.
            /// </summary>
            private void SetFromSettings(ISettingsProfile settings)
            {
                StartStopAutomatically = settings.StartStopAutomatically;
                StartStopPausedUntil = settings.StartStopPausedUntil;
                ScanTimeOfDay = settings.ScanTimeOfDay;
                ScanDuration = settings.ScanDuration;
                ScanDaysOfWeek = settings.ScanDaysOfWeek;
                ScanPastDue = settings.ScanPastDue;
                AutoScanCloudDrivesDelay = settings.AutoScanCloudDrivesDelay;
                NoAutoScanRemovableDevices = settings.NoAutoScanRemovableDevices;
                AutoScanRemovableDevicesDelay = settings.AutoScanRemovableDevicesDelay;
                NoAutomaticScanOnBattery = settings.NoAutomaticScanOnBattery;
                RecheckReadableInterval = settings.RecheckReadableInterval;
                RecheckReadableIntervalCloudDrive = settings.RecheckReadableIntervalCloudDrive;
                RecheckReadableIntervalSsd = settings.RecheckReadableIntervalSsd;
                RecheckUnreadableInterval = settings.RecheckUnreadableInterval;
                RecheckUnreadableIntervalCloudDrive = settings.RecheckUnreadableIntervalCloudDrive;
                RecheckUnreadableIntervalSsd = settings.RecheckUnreadableIntervalSsd;
                SuspendOnHotDisk = settings.SuspendOnHotDisk;
                HotDiskThrottleSpeed = settings.HotDiskThrottleSpeed;
                BackgroundIo = settings.BackgroundIo;
                PreventSleep = settings.PreventSleep;
                AutoMaximumOperatingTemperature = settings.AutoMaximumOperatingTemperature;
                AutoMaximumOperatingTemperatureThresholdCSsd = settings.AutoMaximumOperatingTemperatureThresholdCSsd;
                AutoMaximumOperatingTemperatureThresholdCHdd = settings.AutoMaximumOperatingTemperatureThresholdCHdd;
                MaximumTemperatureCHdd = settings.MaximumTemperatureCHdd;
                MaximumTemperatureCSsd = settings.MaximumTemperatureCSsd;
                EqualizeTemperatures = settings.EqualizeTemperatures;
                EqualizeTemperaturesAllowTemperatureFloatC = settings.EqualizeTemperaturesAllowTemperatureFloatC;
                RecheckFilesystemIntervalSsd = settings.RecheckFilesystemIntervalSsd;
                RecheckFilesystemInterval = settings.RecheckFilesystemInterval;
                RecheckFilesystemIntervalCloudDrive = settings.RecheckFilesystemIntervalCloudDrive;
                WakeUpToScan = settings.WakeUpToScan;
                ThrashingSensitivity = settings.ThrashingSensitivity;
                ThrashingDeviceTypes = settings.ThrashingDeviceTypes;
            }
        }

        /// <summary>
        /// Each settings property below follows the same pattern. The setter compares and assigns
        /// inside WriteLock and returns early when the value is unchanged, so a repeated write
        /// raises no OnChanged. OnChanged runs after the lock is released, so whatever it calls
        /// does not execute while WriteLock is held. Getters read the field without taking the
        /// lock.
        /// </summary>
        private bool _startStopAutomatically;

        public bool StartStopAutomatically
        {
            get { return _startStopAutomatically; }

            set
            {
                lock (WriteLock)
                {
                    if (_startStopAutomatically == value)
                        return;

                    _startStopAutomatically = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Nullable equality is lifted: setting null over null counts as unchanged, while null
        /// versus any date counts as a change.
        /// </summary>
        private DateTime? _startStopPausedUntil;

        public DateTime? StartStopPausedUntil
        {
            get { return _startStopPausedUntil; }

            set
            {
                lock (WriteLock)
                {
                    if (_startStopPausedUntil == value)
                        return;

                    _startStopPausedUntil = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Start of the daily scan window, measured as a span from midnight. ScanStopTimeOfDay is
        /// computed from this and ScanDuration.
        /// </summary>
        private TimeSpan _scanTimeOfDay;

        public TimeSpan ScanTimeOfDay
        {
            get { return _scanTimeOfDay; }

            set
            {
                lock (WriteLock)
                {
                    if (_scanTimeOfDay == value)
                        return;

                    _scanTimeOfDay = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Convenient property where a time of day for the end of the scanning period can be provided.
        /// This just operates on ScanTimeOfDay/ScanDuration.
        /// </summary>
        [JsonIgnore]
        public TimeSpan ScanStopTimeOfDay
        {
            // Wraps past midnight by subtracting one day. For a start of 22:00 and a duration of 8
            // h, the sum is 30 h, which becomes 06:00. Only one day is subtracted, so the result
            // stays below 24 h only while start plus duration is under 48 h.
            get
            {
                var stopTimeOfDay = ScanTimeOfDay + ScanDuration;
                if (stopTimeOfDay >= TimeSpan.FromDays(1))
                    stopTimeOfDay -= TimeSpan.FromDays(1);
                return stopTimeOfDay;
            }

            // Derives and writes only ScanDuration. A stop of 06:00 with a start of 22:00 gives
            // −16 h, plus 24 h = 8 h. Stop equal to start gives zero. Because ScanTimeOfDay is
            // read here, it must be set before this property, or the duration is computed from the
            // old start.
            set
            {
                var duration = value - ScanTimeOfDay;
                if (duration < TimeSpan.Zero)
                    duration += TimeSpan.FromDays(1);
                ScanDuration = duration;
            }
        }

        /// <summary>
        /// Length of the scan window. The version 9 block sets it to zero, so the default window
        /// has no length until a profile or caller sets one.
        /// </summary>
        private TimeSpan _scanDuration;

        public TimeSpan ScanDuration
        {
            get { return _scanDuration; }

            set
            {
                lock (WriteLock)
                {
                    if (_scanDuration == value)
                        return;

                    _scanDuration = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// One bit per day, from Sunday = 1 up to Saturday = 64, so any combination fits in seven
        /// bits and All equals 127.
        /// </summary>
        [Flags]
        public enum DayOfWeekFlags
        {
            Sunday = 1 << 0,
            Monday = 1 << 1,
            Tuesday = 1 << 2,
            Wednesday = 1 << 3,
            Thursday = 1 << 4,
            Friday = 1 << 5,
            Saturday = 1 << 6,
            All = Sunday | Monday | Tuesday | Wednesday | Thursday | Friday | Saturday,
        }

        /// <summary>
        /// Defaults to All since version 9. The Weekend profile narrows it to Sunday and Saturday.
        /// </summary>
        private DayOfWeekFlags _scanDaysOfWeek;

        public DayOfWeekFlags ScanDaysOfWeek
        {
            get { return _scanDaysOfWeek; }
            set
            {
                lock (WriteLock)
                {
                    if (_scanDaysOfWeek == value)
                        return;

                    _scanDaysOfWeek = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Null by default. The Nightly profile sets it to 7 days.
        /// </summary>
        private TimeSpan? _scanPastDue;

        public TimeSpan? ScanPastDue
        {
            get { return _scanPastDue; }
            set
            {
                lock (WriteLock)
                {
                    if (_scanPastDue == value)
                        return;

                    _scanPastDue = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Defaults to 1 hour since version 9.
        /// </summary>
        private TimeSpan? _autoScanCloudDrivesDelay;

        public TimeSpan? AutoScanCloudDrivesDelay
        {
            get { return _autoScanCloudDrivesDelay; }

            set
            {
                lock (WriteLock)
                {
                    if (_autoScanCloudDrivesDelay == value)
                        return;

                    _autoScanCloudDrivesDelay = value;
                }

                OnChanged();
            }
        }


        /// <summary>
        /// A negated flag: true, the version 9 default, means removable devices are not
        /// auto-scanned. AutoScanRemovableDevicesDelay is set to 1 hour regardless.
        /// </summary>
        private bool _noAutoScanRemovableDevices;

        public bool NoAutoScanRemovableDevices
        {
            get { return _noAutoScanRemovableDevices; }

            set
            {
                lock (WriteLock)
                {
                    if (_noAutoScanRemovableDevices == value)
                        return;

                    _noAutoScanRemovableDevices = value;
                }

                OnChanged();
            }
        }


        private TimeSpan? _autoScanRemovableDevicesDelay;

        public TimeSpan? AutoScanRemovableDevicesDelay
        {
            get { return _autoScanRemovableDevicesDelay; }

            set
            {
                lock (WriteLock)
                {
                    if (_autoScanRemovableDevicesDelay == value)
                        return;

                    _autoScanRemovableDevicesDelay = value;
                }

                OnChanged();
            }
        }


        /// <summary>
        /// Also negated, and true by default since version 9.
        /// </summary>
        private bool _noAutomaticScanOnBattery;

        public bool NoAutomaticScanOnBattery
        {
            get { return _noAutomaticScanOnBattery; }

            set
            {
                lock (WriteLock)
                {
                    if (_noAutomaticScanOnBattery == value)
                        return;

                    _noAutomaticScanOnBattery = value;
                }

                OnChanged();
            }
        }



        /// <summary>
        /// The only non-nullable recheck interval. It defaults to 30 days and is the value the
        /// version 9 block copies into RecheckUnreadableInterval.
        /// </summary>
        private TimeSpan _recheckReadableInterval;

        public TimeSpan RecheckReadableInterval
        {
            get { return _recheckReadableInterval; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckReadableInterval == value)
                        return;

                    _recheckReadableInterval = value;
                }

                OnChanged();
            }
        }


        /// <summary>
        /// Null by default, and that null is also copied into RecheckUnreadableIntervalCloudDrive.
        /// </summary>
        private TimeSpan? _recheckReadableIntervalCloudDrive;

        public TimeSpan? RecheckReadableIntervalCloudDrive
        {
            get { return _recheckReadableIntervalCloudDrive; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckReadableIntervalCloudDrive == value)
                        return;

                    _recheckReadableIntervalCloudDrive = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Defaults to 7 days, which RecheckUnreadableIntervalSsd inherits at version 9.
        /// </summary>
        private TimeSpan? _recheckReadableIntervalSsd;

        public TimeSpan? RecheckReadableIntervalSsd
        {
            get { return _recheckReadableIntervalSsd; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckReadableIntervalSsd == value)
                        return;

                    _recheckReadableIntervalSsd = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Nullable although its source in the version 9 block is non-nullable. After migration it
        /// holds 30 days, but a caller may later set it to null.
        /// </summary>
        private TimeSpan? _recheckUnreadableInterval;

        public TimeSpan? RecheckUnreadableInterval
        {
            get { return _recheckUnreadableInterval; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckUnreadableInterval == value)
                        return;

                    _recheckUnreadableInterval = value;
                }

                OnChanged();
            }
        }

        private TimeSpan? _recheckUnreadableIntervalCloudDrive;

        public TimeSpan? RecheckUnreadableIntervalCloudDrive
        {
            get { return _recheckUnreadableIntervalCloudDrive; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckUnreadableIntervalCloudDrive == value)
                        return;

                    _recheckUnreadableIntervalCloudDrive = value;
                }

                OnChanged();
            }
        }

        private TimeSpan? _recheckUnreadableIntervalSsd;

        public TimeSpan? RecheckUnreadableIntervalSsd
        {
            get { return _recheckUnreadableIntervalSsd; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckUnreadableIntervalSsd == value)
                        return;

                    _recheckUnreadableIntervalSsd = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Defaults to true since version 9, set right after HotDiskThrottleSpeed in the same
        /// block.
        /// </summary>
        private bool _suspendOnHotDisk;

        public bool SuspendOnHotDisk
        {
            get { return _suspendOnHotDisk; }

            set
            {
                lock (WriteLock)
                {
                    if (_suspendOnHotDisk == value)
                        return;

                    _suspendOnHotDisk = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Compared with ==, so repeated writes of the same value are skipped. NaN never equals
        /// itself, so writing NaN calls OnChanged on every write. Defaults to 20.0.
        /// </summary>
        private double _hotDiskThrottleSpeed;

        public double HotDiskThrottleSpeed
        {
            get { return _hotDiskThrottleSpeed; }

            set
            {
                lock (WriteLock)
                {
                    if (_hotDiskThrottleSpeed == value)
                        return;

                    _hotDiskThrottleSpeed = value;
                }

                OnChanged();
            }
        }

        private bool _backgroundIo;

        public bool BackgroundIo
        {
            get { return _backgroundIo; }

            set
            {
                lock (WriteLock)
                {
                    if (_backgroundIo == value)
                        return;

                    _backgroundIo = value;
                }

                OnChanged();
            }
        }

        private bool _preventSleep;

        public bool PreventSleep
        {
            get { return _preventSleep; }

            set
            {
                lock (WriteLock)
                {
                    if (_preventSleep == value)
                        return;

                    _preventSleep = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Three-valued. The version 9 block sets false on Windows and null on any other OS, as
        /// reported by OperatingSystem.IsWindows(). It is not part of ISettingsProfile copies, so
        /// profiles leave it untouched.
        /// </summary>
        private bool? _disableTeldeToScanner;

        public bool? DisableTeldeToScanner
        {
            get { return _disableTeldeToScanner; }

            set
            {
                lock (WriteLock)
                {
                    if (_disableTeldeToScanner == value)
                        return;
                    _disableTeldeToScanner = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Defaults to true since version 10, together with the two nullable thresholds below.
        /// </summary>
        private bool _autoMaximumOperatingTemperature;

        public bool AutoMaximumOperatingTemperature
        {
            get { return _autoMaximumOperatingTemperature; }
            set
            {
                lock (WriteLock)
                {
                    if (_autoMaximumOperatingTemperature == value)
                        return;

                    _autoMaximumOperatingTemperature = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Defaults to 5 since version 10. The HDD counterpart below defaults to null, so the two
        /// device kinds start out configured differently.
        /// </summary>
        private double? _autoMaximumOperatingTemperatureThresholdCSsd;

        public double? AutoMaximumOperatingTemperatureThresholdCSsd
        {
            get { return _autoMaximumOperatingTemperatureThresholdCSsd; }
            set
            {
                lock (WriteLock)
                {
                    if (_autoMaximumOperatingTemperatureThresholdCSsd == value)
                        return;

                    _autoMaximumOperatingTemperatureThresholdCSsd = value;
                }

                OnChanged();
            }
        }

        private double? _autoMaximumOperatingTemperatureThresholdCHdd;

        public double? AutoMaximumOperatingTemperatureThresholdCHdd
        {
            get { return _autoMaximumOperatingTemperatureThresholdCHdd; }
            set
            {
                lock (WriteLock)
                {
                    if (_autoMaximumOperatingTemperatureThresholdCHdd == value)
                        return;

                    _autoMaximumOperatingTemperatureThresholdCHdd = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Defaults to 54.0 since version 10. The SSD limit below defaults to 70.0.
        /// </summary>
        private double _maximumTemperatureCHdd;

        public double MaximumTemperatureCHdd
        {
            get { return _maximumTemperatureCHdd; }
            set
            {
                lock (WriteLock)
                {
                    if (_maximumTemperatureCHdd == value)
                        return;

                    _maximumTemperatureCHdd = value;
                }

                OnChanged();
            }
        }

        private double _maximumTemperatureCSsd;

        public double MaximumTemperatureCSsd
        {
            get { return _maximumTemperatureCSsd; }
            set
            {
                lock (WriteLock)
                {
                    if (_maximumTemperatureCSsd == value)
                        return;

                    _maximumTemperatureCSsd = value;
                }

                OnChanged();
            }
        }

        private bool _equalizeTemperatures;

        public bool EqualizeTemperatures
        {
            get { return _equalizeTemperatures; }
            set
            {
                lock (WriteLock)
                {
                    if (_equalizeTemperatures == value)
                        return;

                    _equalizeTemperatures = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Defaults to 3.0 since version 10, paired with EqualizeTemperatures being true.
        /// </summary>
        private double _equalizeTemperaturesAllowTemperatureFloatC;

        public double EqualizeTemperaturesAllowTemperatureFloatC
        {
            get { return _equalizeTemperaturesAllowTemperatureFloatC; }
            set
            {
                lock (WriteLock)
                {
                    if (_equalizeTemperaturesAllowTemperatureFloatC == value)
                        return;

                    _equalizeTemperaturesAllowTemperatureFloatC = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// The three filesystem recheck intervals all default to 30 days, set together by the
        /// version 12 block.
        /// </summary>
        private TimeSpan? _recheckFilesystemIntervalSsd;

        public TimeSpan? RecheckFilesystemIntervalSsd
        {
            get { return _recheckFilesystemIntervalSsd; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckFilesystemIntervalSsd == value)
                        return;

                    _recheckFilesystemIntervalSsd = value;
                }

                OnChanged();
            }
        }

        private TimeSpan? _recheckFilesystemInterval;

        public TimeSpan? RecheckFilesystemInterval
        {
            get { return _recheckFilesystemInterval; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckFilesystemInterval == value)
                        return;

                    _recheckFilesystemInterval = value;
                }

                OnChanged();
            }
        }

        private TimeSpan? _recheckFilesystemIntervalCloudDrive;

        public TimeSpan? RecheckFilesystemIntervalCloudDrive
        {
            get { return _recheckFilesystemIntervalCloudDrive; }

            set
            {
                lock (WriteLock)
                {
                    if (_recheckFilesystemIntervalCloudDrive == value)
                        return;

                    _recheckFilesystemIntervalCloudDrive = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Added at version 13 with a default of false. Records already at 13 or above keep their
        /// stored value.
        /// </summary>
        private bool _wakeUpToScan;

        public bool WakeUpToScan
        {
            get { return _wakeUpToScan; }
            set
            {
                lock (WriteLock)
                {
                    if (_wakeUpToScan == value)
                        return;

                    _wakeUpToScan = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Default level since version 15 is Medium.
        /// </summary>
        public enum ThrashingSensitivityLevels
        {
            Low,
            Medium,
            High,
        }

        private ThrashingSensitivityLevels? _thrashingSensitivity;

        public ThrashingSensitivityLevels? ThrashingSensitivity
        {
            get { return _thrashingSensitivity; }
            set
            {
                lock (WriteLock)
                {
                    if (_thrashingSensitivity == value)
                        return;

                    _thrashingSensitivity = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// None is 0 and the four device bits give All = 15. The version 15 default is Removable |
        /// CloudDrive = 4 | 8 = 12.
        /// </summary>
        [Flags]
        public enum ThrashingDeviceTypesFlags
        {
            None = 0,
            SeekPenalty = 1 << 0,
            NonSeekPenalty = 1 << 1,
            Removable = 1 << 2,
            CloudDrive = 1 << 3,
            All = SeekPenalty | NonSeekPenalty | Removable | CloudDrive
        }

        /// <summary>
        /// Null is distinct from None (0). The migration never writes null, but a caller can.
        /// </summary>
        private ThrashingDeviceTypesFlags? _thrashingDeviceTypes;

        public ThrashingDeviceTypesFlags? ThrashingDeviceTypes
        {
            get { return _thrashingDeviceTypes; }
            set
            {
                lock (WriteLock)
                {
                    if (_thrashingDeviceTypes == value)
                        return;

                    _thrashingDeviceTypes = value;
                }

                OnChanged();
            }
        }

        /// <summary>
        /// Get-only and created with the instance, then filled only by the version 27 block when
        /// createDefaultProfiles is true. Assigning through the indexer replaces any existing entry
        /// for that key. Changes to the dictionary do not take WriteLock and do not call OnChanged.
        /// </summary>
        public Dictionary<SettingsDefaults.Profiles, SettingsDefaults> Profiles { get; } = new Dictionary<SettingsDefaults.Profiles, SettingsDefaults>();

        /// <summary>
        /// Computed from GetType(), so the key follows the runtime type of the instance rather than
        /// the declared SettingsInfo type.
        /// </summary>
        protected override string PersistentKey
        {
            get { return GetType().GetPartialAssemblyQualifiedName(); }
        }

        /// <summary>
        /// Runs the base defaults first, then the version chain with profile creation enabled. This
        /// public path is the only one that fills Profiles.
        /// </summary>
        public override void SetDefaults(BelviRo.OmniStore.Store store)
        {
            base.SetDefaults(store);
            SetDefaults(store, createDefaultProfiles: true);
        }

        /// <summary>
        /// Compares each block's version number with Version, and Version rises inside every block
        /// that runs. So the blocks apply strictly in ascending order, and any starting Version
        /// below 27 ends at 27. A stored Version of 27 or more skips every block. Each property
        /// write inside a block calls OnChanged if its value changed, and the closing check calls
        /// OnChanged once more when Version moved from defaultVersion.
        /// </summary>
        private void SetDefaults(BelviRo.OmniStore.Store store, bool createDefaultProfiles)
        {
            // Captured before any block runs, so the final comparison detects whether the
            // migration changed anything at all.
            var defaultVersion = Version;

            {
                // The base block: an instance at Version 0 receives every scheduling, recheck, I/O
                // and sleep default here.
                var newVersion = 9;

                if (Version < newVersion)
                {
                    StartStopAutomatically = true;
                    StartStopPausedUntil = null;
                    ScanTimeOfDay = TimeSpan.Zero;
                    ScanDuration = TimeSpan.Zero;
                    ScanDaysOfWeek = DayOfWeekFlags.All;
                    ScanPastDue = null;
                    AutoScanCloudDrivesDelay = TimeSpan.FromHours(1);
                    NoAutoScanRemovableDevices = true;
                    AutoScanRemovableDevicesDelay = TimeSpan.FromHours(1);
                    NoAutomaticScanOnBattery = true;
                    RecheckReadableInterval = TimeSpan.FromDays(30);
                    RecheckReadableIntervalCloudDrive = null;
                    RecheckReadableIntervalSsd = TimeSpan.FromDays(7);
                    // These three lines read the readable intervals just assigned above, so they
                    // must stay after them. Moving them earlier would copy the previous values,
                    // which are zero and null on a fresh instance.
                    RecheckUnreadableInterval = RecheckReadableInterval;
                    RecheckUnreadableIntervalCloudDrive = RecheckReadableIntervalCloudDrive;
                    RecheckUnreadableIntervalSsd = RecheckReadableIntervalSsd;
                    HotDiskThrottleSpeed = 20.0;
                    SuspendOnHotDisk = true;
                    BackgroundIo = true;
                    PreventSleep = true;
                    // false on Windows and null elsewhere, the only platform-dependent default in
                    // the chain.
                    DisableTeldeToScanner = OperatingSystem.IsWindows() ? false : null;
                    Version = newVersion;
                }
            }

            {
                // Version numbers skip values, so a record stored at 11 starts with the version 12
                // block, and one stored at 14 starts with the version 15 block.
                var newVersion = 10;
                if (Version < newVersion)
                {
                    AutoMaximumOperatingTemperature = true;
                    AutoMaximumOperatingTemperatureThresholdCSsd = 5;
                    AutoMaximumOperatingTemperatureThresholdCHdd = null;
                    MaximumTemperatureCHdd = 54.0;
                    MaximumTemperatureCSsd = 70.0;
                    EqualizeTemperatures = true;
                    EqualizeTemperaturesAllowTemperatureFloatC = 3.0;
                    Version = newVersion;
                }
            }

            {
                // Adds the three filesystem recheck intervals, each 30 days.
                var newVersion = 12;

                if (Version < newVersion)
                {
                    RecheckFilesystemIntervalSsd = TimeSpan.FromDays(30);
                    RecheckFilesystemInterval = TimeSpan.FromDays(30);
                    RecheckFilesystemIntervalCloudDrive = TimeSpan.FromDays(30);
                    Version = newVersion;
                }
            }

            {
                var newVersion = 13;

                if (Version < newVersion)
                {
                    WakeUpToScan = false;
                    Version = newVersion;
                }
            }

            {
                // Adds the thrashing settings: Medium sensitivity, applied to removable and cloud
                // drives only.
                var newVersion = 15;

                if (Version < newVersion)
                {
                    ThrashingSensitivity = ThrashingSensitivityLevels.Medium;
                    ThrashingDeviceTypes = ThrashingDeviceTypesFlags.Removable | ThrashingDeviceTypesFlags.CloudDrive;
                    Version = newVersion;
                }
            }

            {
                // Version advances to 27 even when createDefaultProfiles is false, so the
                // temporary instance inside SettingsDefaults finishes at 27 with an empty
                // Profiles. The snapshots are built from a fresh SettingsInfo, not from this
                // record, so a record migrated from an older Version gets profiles based on the
                // current defaults rather than on its own saved values.
                var newVersion = 27;
                if (Version < newVersion)
                {
                    // Create the defaults.
                    if (createDefaultProfiles)
                    {
                        Profiles[SettingsDefaults.Profiles.Default] = new SettingsDefaults(store, SettingsDefaults.Profiles.Default);
                        Profiles[SettingsDefaults.Profiles.Nightly] = new SettingsDefaults(store, SettingsDefaults.Profiles.Nightly);
                        Profiles[SettingsDefaults.Profiles.Weekend] = new SettingsDefaults(store, SettingsDefaults.Profiles.Weekend);
                        Profiles[SettingsDefaults.Profiles.Manual] = new SettingsDefaults(store, SettingsDefaults.Profiles.Manual);
                    }

                    Version = newVersion;
                }
            }

            // Must be last.

            if (Version != defaultVersion)
                OnChanged();
        }
    }
}
