/*
 * Works out how one disk is shown, using records read from an object store. It produces an overall
 * condition, an icon name, a short text, and structured statuses for the surface scan, the file
 * systems and the on-disk health check. Each getter takes the store's lock and returns a neutral
 * value once the disk has left the store. Otherwise it reads the related records through the
 * lookup properties and walks an ordered list of checks in which the first match wins. ImageName
 * relies on Condition, and the scan status relies on ShortText, so these share their order of
 * checks. The constructor can register watches that tie changes in the disk, its controller, its
 * child records and the global scanner settings to the named properties.
 */
using BelviRo.DataInfo;
using BelviRo.Extensions;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Extensions;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;
using System;
using System.Collections.Generic;
using System.Linq;


namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner
{

    /// <summary>
    /// Wraps one BlockDeviceInfo, held as Item, and derives display state from it and from the
    /// records the store links to it. Every public value is computed on read, so it always reflects
    /// the store at the moment it is read.
    /// </summary>
    public class BlockDeviceStatusDataInfo : BaseSpecificItemDataInfo<BlockDeviceInfo>
    {

        /// <summary>
        /// With watch set to false, nothing is registered: the instance still computes every value
        /// on demand but is not tied to any store changes.
        /// </summary>
        public BlockDeviceStatusDataInfo(BelviRo.OmniStore.Store store, BlockDeviceInfo specificItem, bool watch = true) : base(store, specificItem)
        {
            if (!watch)
                return;

            // Changes to the disk record itself are watched, separately from the typed watches
            // below.
            RegisterWatchSelf();
            // The controller is the disk's parent in the store, and Condition and ShortText
            // require it. Its changes are therefore tied to those properties and to the values
            // built from them.
            RegisterWatchType<ControllerInfo>("Condition", "ImageName", "ShortText", "ScannerStatus");
            // Only the scan record's watch lists VolumeStatus, because VolumeStatus reads the scan
            // record's active-scan and file-system-scan flags.
            RegisterChildWatchType<BlockDeviceScanInfo>("Condition", "ImageName", "ShortText", "ScannerStatus", "VolumeStatus");
            RegisterChildWatchType<BlockDeviceCheckInfo>("Condition", "ImageName", "ShortText", "ScannerStatus");
            // The per-disk settings feed the SMART threshold checks, so a change there can alter
            // Condition, ShortText and HealthCheckStatus.
            RegisterChildWatchType<BlockDeviceSettingsInfo>("Condition", "ImageName", "ShortText", "HealthCheckStatus");
            RegisterChildWatchType<NvmeHealthInfo>("Condition", "ImageName", "ShortText", "HealthCheckStatus");
            RegisterChildWatchType<NvmeHealthIgnoreAttributeInfo>("Condition", "ImageName", "ShortText", "HealthCheckStatus");
            RegisterChildWatchType<SmartHealthInfo>("Condition", "ImageName", "ShortText", "HealthCheckStatus");
            RegisterChildWatchType<SmartMeaningsInfo>("Condition", "ImageName", "ShortText", "HealthCheckStatus");
            // Volume changes affect Condition and ShortText through the damaged and all-healthy
            // checks, and VolumeStatus through its per-status counts.
            RegisterChildWatchType<VolumeInfo>("Condition", "ImageName", "ShortText", "VolumeStatus");
            // The scanner settings are watched by type rather than as a child of this disk, since
            // the ScannerSettingsInfo lookup below reads the first such record in the whole store.
            RegisterWatchType<SettingsInfo>("HealthCheckStatus", "ShortText");

            // Set after every watch is registered. Several watched records often change together,
            // and this lets their notifications be grouped.
            CoalescePropertyChanges = true;
        }

        /// <summary>
        /// Uses "new" to hide a base member of the same name. Like the other lookups here, it
        /// queries the store again on every read, which is why the getters copy each lookup into a
        /// local once.
        /// </summary>
        private new DeviceIdInfo? DeviceIdInfo => Item.GetDeviceId(Store);
        private ControllerInfo? ControllerInfo => Store.GetParent(Item) as ControllerInfo;
        /// <summary>
        /// The scanner settings are global, unlike the other lookups, which are tied to this disk.
        /// </summary>
        private SettingsInfo? ScannerSettingsInfo => Store.GetFirstObject<SettingsInfo>();
        /// <summary>
        /// Each GetFirstObject call with Item as its argument is scoped to this disk. If several
        /// records of a type exist, only the first one returned is used.
        /// </summary>
        private BlockDeviceSettingsInfo? DiskSettingsInfo => Store.GetFirstObject<BlockDeviceSettingsInfo>(Item);
        private BlockDeviceScanInfo? DiskScanInfo => Store.GetFirstObject<BlockDeviceScanInfo>(Item);
        private BlockDeviceCheckInfo? DiskCheckInfo => Store.GetFirstObject<BlockDeviceCheckInfo>(Item);
        private NvmeHealthInfo? NvmeHealthInfo => Store.GetFirstObject<NvmeHealthInfo>(Item);
        private SmartHealthInfo? SmartHealthInfo => Store.GetFirstObject<SmartHealthInfo>(Item);
        /// <summary>
        /// The SMART meanings hang under the SMART record, not under the disk, so this is null
        /// whenever the disk has no SMART record.
        /// </summary>
        private SmartMeaningsInfo? SmartMeaningsInfo => SmartHealthInfo != null ? Store.GetFirstObject<SmartMeaningsInfo>(SmartHealthInfo) : null;
        /// <summary>
        /// Copying into an array gives one snapshot, so Length and the several LINQ passes in a
        /// getter all see the same volumes.
        /// </summary>
        private VolumeInfo[] VolumeInfos => [.. Store.GetObjects<VolumeInfo>(Item)];


        /// <summary>
        /// The order of tests sets the precedence: Bad, then WarningCritical, Warning, Hot,
        /// Progress and Good, with Unknown as the fallback. A disk that is both damaged and hot
        /// reports Bad.
        /// </summary>
        public OverallConditions Condition
        {
            get
            {
                // The lock is held until the getter returns, so all the records read below come
                // from one consistent view of the store.
                using var l = Store.UsingLockContext();

                // A disk removed from the store reports Unknown before any related record is
                // looked up.
                if (!Store.IsInStore(Item))
                    return OverallConditions.Unknown;

                var deviceIdInfo = DeviceIdInfo;
                var controllerInfo = ControllerInfo;
                var scannerInfo = DiskScanInfo;
                var checkInfo = DiskCheckInfo;
                var nvmeHealthInfo = NvmeHealthInfo;
                var smartHealthInfo = SmartHealthInfo;
                var diskSettingsInfo = DiskSettingsInfo;
                var volumeInfos = VolumeInfos;

                // Each of these records must exist for a verdict. If any one is missing, for
                // example a disk that has no NVMe health record, the result is Unknown. The SMART
                // meanings are not required and may be null.
                if (!Store.IsInStore(Item) || deviceIdInfo == null || controllerInfo == null || scannerInfo == null || checkInfo == null || nvmeHealthInfo == null || smartHealthInfo == null || diskSettingsInfo == null)
                    return OverallConditions.Unknown;

                // Read only after the SMART record is known to exist. It may still be null and is
                // passed on to the SMART helpers as it is.
                var smartMeaningsInfo = SmartMeaningsInfo;

                // Damage found by the surface check outranks every health and heat signal.
                if (checkInfo.IsUnhealthy())
                    return OverallConditions.Bad;

                // Failure prediction and pre-failure thresholds count only when SMART data is
                // available on this disk.
                if (smartHealthInfo.IsAvailable && (smartHealthInfo.PredictFailure || smartHealthInfo.IsPastThresholdPreFailure(smartMeaningsInfo, diskSettingsInfo)))
                    return OverallConditions.WarningCritical;

                if (nvmeHealthInfo.IsAnyCritical(Store))
                    return OverallConditions.WarningCritical;

                if (smartHealthInfo.IsAvailable && smartHealthInfo.HasWarning(smartMeaningsInfo, diskSettingsInfo))
                    return OverallConditions.Warning;

                // Unlike the two SMART checks around it, the SSD life warning is not gated on
                // IsAvailable.
                if (smartHealthInfo.GetSsdLifeWarningText(smartMeaningsInfo, diskSettingsInfo) != null)
                    return OverallConditions.Warning;

                if (nvmeHealthInfo.IsAnyWarnings(Store))
                    return OverallConditions.Warning;

                // File systems on the disk is damaged.
                if (volumeInfos.Any(v => v.HealthStatus?.HealthStatus == VolumeInfo.HealthStatuses.Unhealthy))
                    return OverallConditions.Warning;

                // Temperature is queried against Main.Store rather than this instance's Store, and
                // only its Result flag is used here.
                var isHot = Item.IsHot(Main.Store).Result;

                if (isHot)
                    return OverallConditions.Hot;

                // An active scan shows as Progress only when no health problem or heat was found
                // above.
                if (scannerInfo.IsActivelyScanning)
                    return OverallConditions.Progress;

                // Only an exact ratio of 1.0 counts as fully checked.
                if (checkInfo.CheckedRatio(Item, deviceIdInfo) == 1.0f)
                    return OverallConditions.Good;

                // A disk that has never been surface-checked still counts as Good when it has
                // volumes and every volume reports Healthy. With two volumes, one Healthy and one
                // never checked, the code falls through to Unknown.
                if (checkInfo.CheckedRatio(Item, deviceIdInfo) == 0.0f && volumeInfos.Length != 0)
                {
                    if (volumeInfos.All(v => v.HealthStatus?.HealthStatus == VolumeInfo.HealthStatuses.Healthy))
                        return OverallConditions.Good;
                }

                // Reached, for example, with a ratio of 0.4 and no problems, so a partly checked
                // disk is Unknown here even though ShortText shows "40.0% scanned".
                return OverallConditions.Unknown;
            }
        }

        /// <summary>
        /// Maps Condition to an icon name. Bad and WarningCritical share "critical", Progress uses
        /// "working-good", and Unknown falls to "na".
        /// </summary>
        public string ImageName
        {
            get
            {
                using var l = Store.UsingLockContext();

                // Checked before Condition is read, although Condition would itself return Unknown
                // and so lead to "na" anyway.
                if (!Store.IsInStore(Item))
                    return "na";

                switch (Condition)
                {
                    case OverallConditions.Good: return "good";
                    case OverallConditions.Hot: return "hot";
                    case OverallConditions.WarningCritical: return "critical";
                    case OverallConditions.Warning: return "warning";
                    case OverallConditions.Progress: return "working-good";
                    case OverallConditions.Bad: return "critical";
                    default: return "na";
                }
            }
        }

        /// <summary>
        /// Scan activity is tested before any health problem, unlike Condition. A damaged disk that
        /// is being scanned shows "Scanning 12.34%..." here while Condition reports Bad.
        /// </summary>
        public string ShortText
        {
            get
            {
                using var l = Store.UsingLockContext();

                if (!Store.IsInStore(Item))
                    return "N/A";

                var deviceIdInfo = DeviceIdInfo;
                var controllerInfo = ControllerInfo;
                var scannerInfo = DiskScanInfo;
                var checkInfo = DiskCheckInfo;
                var nvmeHealthInfo = NvmeHealthInfo;
                var smartHealthInfo = SmartHealthInfo;
                var diskSettingsInfo = DiskSettingsInfo;
                var volumeInfos = VolumeInfos;

                // Needs the same set of records as Condition. If any is missing the text is "N/A",
                // which keeps it in line with Condition returning Unknown.
                if (deviceIdInfo == null || controllerInfo == null || scannerInfo == null || checkInfo == null || nvmeHealthInfo == null || smartHealthInfo == null || diskSettingsInfo == null)
                    return "N/A";

                var smartMeaningsInfo = SmartMeaningsInfo;

                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Starting)
                    return "Starting scan...";

                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Stopping)
                    return "Stopping scan...";

                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Scanning)
                {
                    // A null file system percentage is read as 0 and shows no number. A value of
                    // 37.5 shows as "Scanning file system 37.50%...".
                    if (scannerInfo.IsScanningFileSystem)
                        return scannerInfo.FileSystemScanPercentComplete.GetValueOrDefault() == 0 ? "Scanning file system..." : $"Scanning file system {scannerInfo.FileSystemScanPercentComplete:0.00}%...";

                    // The whole-disk percentage uses two decimals, so 12.3456 becomes "Scanning
                    // 12.35%...".
                    return $"Scanning {scannerInfo.PercentComplete:0.00}%...";
                }

                // The throttled state uses the same file-system wording as plain scanning and only
                // marks throttling on the whole-disk text.
                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.ScanningThrottling)
                {
                    if (scannerInfo.IsScanningFileSystem)
                        return scannerInfo.FileSystemScanPercentComplete.GetValueOrDefault() == 0 ? "Scanning file system..." : $"Scanning file system {scannerInfo.FileSystemScanPercentComplete:0.00}%...";

                    return $"Scanning (throttling) {scannerInfo.PercentComplete:0.00}%...";
                }

                // The suspended and waiting states each name their reason and are tested before
                // any health result.
                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.SuspendedTooHot)
                    return "Waiting to scan (too hot)";

                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Suspended)
                    return "Waiting to scan (suspended)";

                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.SuspendedThrashing)
                    return "Waiting to scan (disk access)";

                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.SuspendedBusSaturated)
                    return "Waiting to scan (bus saturated)";

                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Waiting)
                    return "Waiting to scan";

                // From here the order matches Condition, so the text and the overall condition
                // name the same highest-ranked problem.
                if (checkInfo.IsUnhealthy())
                    return "Damaged";

                if (smartHealthInfo.IsAvailable && (smartHealthInfo.PredictFailure || smartHealthInfo.IsPastThresholdPreFailure(smartMeaningsInfo, diskSettingsInfo)))
                    return "SMART unhealthy";

                if (nvmeHealthInfo.IsAnyCritical(Store))
                    return "NVMe critical";

                if (smartHealthInfo.IsAvailable && smartHealthInfo.HasWarning(smartMeaningsInfo, diskSettingsInfo))
                    return "SMART warning";

                // As in Condition, the SSD life warning is shown even when SMART is not marked
                // available.
                if (smartHealthInfo.GetSsdLifeWarningText(smartMeaningsInfo, diskSettingsInfo) != null)
                    return "SSD life warning";

                if (nvmeHealthInfo.IsAnyWarnings(Store))
                    return "NVMe warning";

                // File systems on the disk are damaged.
                if (volumeInfos.Any(v => v.HealthStatus?.HealthStatus == VolumeInfo.HealthStatuses.Unhealthy))
                    return "File system damaged";

                // Computed once and reused by the checks that follow, where Condition calls
                // CheckedRatio again for each test.
                float checkedRatio = checkInfo.CheckedRatio(Item, deviceIdInfo);

                // With nothing checked, the text is "Healthy" only if volumes exist and all report
                // Healthy. An empty volume list gives "Not scanned".
                if (checkedRatio == 0.0f)
                {
                    if (volumeInfos.Length != 0)
                    {
                        if (volumeInfos.All(v => v.HealthStatus?.HealthStatus == VolumeInfo.HealthStatuses.Healthy))
                            return "Healthy";
                    }

                    return "Not scanned";
                }

                // A ratio of 0.456 gives "45.6% scanned". The format keeps one decimal.
                if (checkedRatio < 1.0f)
                    return $"{checkedRatio * 100:0.0}% scanned";

                // Reached when the ratio is 1.0 or more.
                return "Healthy";
            }
        }

        /// <summary>
        /// Carries one status as a condition value plus an icon name, a long text and a short text.
        /// The getters build a new one on each read, so a caller may change it without affecting
        /// other reads.
        /// </summary>
        public class StatusInfo<TConditions> : ICloneable where TConditions : IComparable
        {
            public TConditions Condition { get; set; } = default;
            public string? ImageName { get; set; } = null;
            public string? Text { get; set; } = null;
            public string? ShortText { get; set; } = null;
            /// <summary>
            /// True only for problem states: a damaged scan, unhealthy file systems, or any health
            /// check result other than Healthy or NotAvailable. Any other condition type,
            /// OverallConditions included, gives false.
            /// </summary>
            public bool IsLink
            {
                get
                {
                    // The cast through object converts the enum constant to TConditions. It runs
                    // only in the arm whose type test has matched, so the cast cannot meet the
                    // wrong type, and a comparer result of 0 means the two values are equal.
                    return typeof(TConditions) switch
                    {
                        var type when type == typeof(ScannerConditions) => Comparer<TConditions>.Default.Compare(Condition, (TConditions)(object)ScannerConditions.Bad) == 0,
                        var type when type == typeof(VolumeConditions) => Comparer<TConditions>.Default.Compare(Condition, (TConditions)(object)VolumeConditions.Unhealthy) == 0,
                        var type when type == typeof(HealthCheckConditions) => Comparer<TConditions>.Default.Compare(Condition, (TConditions)(object)HealthCheckConditions.Healthy) != 0 && Comparer<TConditions>.Default.Compare(Condition, (TConditions)(object)HealthCheckConditions.NotAvailable) != 0,
                        _ => false,
                    };
                }
            }

            public StatusInfo()
            {
            }

            public StatusInfo(TConditions condition, string imageName, string text, string shortText)
            {
                Condition = condition;
                ImageName = imageName;
                Text = text;
                ShortText = shortText;
            }

            /// <summary>
            /// A typed wrapper over Clone, so callers need no cast.
            /// </summary>
            public StatusInfo<TConditions> CloneMe()
            {
                return (StatusInfo<TConditions>)Clone();
            }

            /// <summary>
            /// A member-wise copy into a new instance, so setting a property on the copy leaves the
            /// original unchanged.
            /// </summary>
            public object Clone()
            {
                return new StatusInfo<TConditions>()
                {
                    Condition = Condition,
                    ImageName = ImageName,
                    ShortText = ShortText,
                    Text = Text
                };
            }

            /// <summary>
            /// Value equality over all four properties. Two separately built statuses with the same
            /// condition and texts compare equal, which lets a changed notification be told apart
            /// from an unchanged one.
            /// </summary>
            public override bool Equals(object? obj)
            {
                return obj is StatusInfo<TConditions> other &&
                       EqualityComparer<TConditions>.Default.Equals(Condition, other.Condition) &&
                       ImageName == other.ImageName &&
                       Text == other.Text &&
                       ShortText == other.ShortText;
            }

            /// <summary>
            /// Hashes the same four properties that Equals compares, so equal instances always
            /// produce equal hash codes.
            /// </summary>
            public override int GetHashCode()
            {
                return HashCode.Combine(Condition, ImageName, Text, ShortText);
            }
        }

        /// <summary>
        /// Declared from least to most severe, in the reverse of the order in which Condition tests
        /// them, leaving Unknown aside.
        /// </summary>
        public enum OverallConditions
        {
            Unknown,
            Good,
            Progress,
            Hot,
            Warning,
            WarningCritical,
            Bad
        }

        /// <summary>
        /// The values ScannerStatus produces. The Waiting and Progress pairs split a first check
        /// from a recheck, based on whether the whole disk has already been checked.
        /// </summary>
        public enum ScannerConditions
        {
            NeverChecked,
            GoodPartial,
            Good,
            WaitingFirstCheck,
            WaitingRecheck,
            ProgressMeasuring,
            ProgressFirstCheck,
            ProgressRecheck,
            Bad
        }

        /// <summary>
        /// The values VolumeStatus produces. NotAvailable covers missing data, unscanned or
        /// uncheckable file systems, and disks without file systems.
        /// </summary>
        public enum VolumeConditions
        {
            NotAvailable,
            Healthy,
            Scanning,
            Unhealthy
        }

        /// <summary>
        /// The values produced by the NVMe and SMART statuses. The Hot variants mark states in
        /// which the disk's temperature check reported it as hot.
        /// </summary>
        public enum HealthCheckConditions
        {
            NotAvailable,
            Healthy,
            Hot,
            Suspicious,
            SuspiciousHot,
            Failing
        }

        /// <summary>
        /// The surface scan's state for this disk: damage first, then a scan under way or waiting
        /// (a first check until the disk has been checked in full once, a recheck after), then how
        /// much of the disk has been checked.
        /// </summary>
        public StatusInfo<ScannerConditions> ScannerStatus
        {
            // The checks run in this order: damage, measuring, active scan, waiting, then how much
            // has been checked. The first that matches decides the result.
            get
            {
                // Only the device id, scan and check records are required here. The controller and
                // health records are not needed.
                using var l = Store.UsingLockContext();

                if (!Store.IsInStore(Item))
                    return new StatusInfo<ScannerConditions>(ScannerConditions.NeverChecked, "na", "N/A", "N/A");

                var deviceIdInfo = DeviceIdInfo;
                var scannerInfo = DiskScanInfo;
                var checkInfo = DiskCheckInfo;

                if (deviceIdInfo == null || scannerInfo == null || checkInfo == null)
                    return new StatusInfo<ScannerConditions>(ScannerConditions.NeverChecked, "na", "N/A", "N/A");

                // Damaged sectors found.
                if (checkInfo.IsUnhealthy())
                {
                    // Damage is reported even while a scan or measurement is under way.
                    return new StatusInfo<ScannerConditions>()
                    {
                        Condition = ScannerConditions.Bad,
                        ImageName = "critical",
                        Text = "The surface scan found damaged sectors on this disk.",
                        ShortText = "Damaged"
                    };
                }

                // Reused for the recheck decision and for the partial-percentage text.
                float checkedRatio = checkInfo.CheckedRatio(Item, deviceIdInfo);
                // True only for an exact 1.0, so a disk checked to 0.999 that scans again is still
                // on its first check.
                bool recheck = checkedRatio == 1.0f;

                // Measuring performance before the scan.
                if (scannerInfo.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Measuring)
                {
                    // Measuring is tested before IsActivelyScanning, so this state is reported on
                    // its own while it lasts.
                    return new StatusInfo<ScannerConditions>()
                    {
                        Condition = ScannerConditions.ProgressMeasuring,
                        ImageName = "working",
                        Text = "The performance of this disk is being measured before it is scanned.",
                        ShortText = "Measuring..."
                    };
                }

                // Scanning, for the first time or again.
                if (scannerInfo.IsActivelyScanning)
                {
                    // ShortText is read from the property above, which takes the lock again and
                    // yields the detailed progress text, such as "Scanning 12.34%...".
                    return new StatusInfo<ScannerConditions>()
                    {
                        Condition = recheck ? ScannerConditions.ProgressRecheck : ScannerConditions.ProgressFirstCheck,
                        ImageName = "working",
                        Text = recheck ? "This disk is being rescanned for problems." : "This disk is being scanned for problems for the first time.",
                        ShortText = ShortText
                    };
                }

                // Waiting to scan, for the first time or again.
                if (scannerInfo.IsWaiting)
                {
                    // The short text again comes from ShortText, which names the specific reason
                    // for waiting, such as the disk being too hot.
                    return new StatusInfo<ScannerConditions>()
                    {
                        Condition = recheck ? ScannerConditions.WaitingRecheck : ScannerConditions.WaitingFirstCheck,
                        ImageName = "na",
                        Text = recheck ? "This disk is waiting to be rescanned." : "This disk is waiting for its first scan.",
                        ShortText = ShortText
                    };
                }

                // Not scanned.
                if (checkedRatio == 0.0f)
                {
                    // Nothing has been checked and no scan is running or waiting.
                    return new StatusInfo<ScannerConditions>()
                    {
                        Condition = ScannerConditions.NeverChecked,
                        ImageName = "na",
                        Text = "This disk has not been scanned for problems.",
                        ShortText = "Not scanned"
                    };
                }

                // Partly scanned, no problems.
                if (checkedRatio < 1.0f)
                {
                    // A ratio of 0.25 gives "25.0% of this disk has been scanned and no problems
                    // were found."
                    return new StatusInfo<ScannerConditions>()
                    {
                        Condition = ScannerConditions.GoodPartial,
                        ImageName = "good",
                        Text = $"{checkedRatio * 100:0.0}% of this disk has been scanned and no problems were found.",
                        ShortText = $"{checkedRatio * 100:0.0}% scanned"
                    };
                }

                // Scanned in full, no problems.
                return new StatusInfo<ScannerConditions>()
                {
                    Condition = ScannerConditions.Good,
                    ImageName = "good",
                    Text = "This disk has been scanned in full and no problems were found.",
                    ShortText = "Healthy"
                };
            }
        }

        /// <summary>
        /// The checks run in this order: damaged volumes, an active file system scan, volumes that
        /// cannot be checked, volumes never checked, healthy volumes, no volumes, and finally
        /// unknown.
        /// </summary>
        public StatusInfo<VolumeConditions> VolumeStatus
        {
            get
            {
                using var l = Store.UsingLockContext();

                if (!Store.IsInStore(Item))
                    return new StatusInfo<VolumeConditions>(VolumeConditions.NotAvailable, "na", "N/A", "N/A");

                var scannerInfo = DiskScanInfo;
                var volumeInfos = VolumeInfos;

                // Only the scan record is required. The volume list may be empty and is handled
                // near the end.
                if (scannerInfo == null)
                    return new StatusInfo<VolumeConditions>(VolumeConditions.NotAvailable, "na", "N/A", "N/A");

                // File systems are damaged.
                {
                    // A deferred query over the snapshot array. Any and Count each enumerate it,
                    // but both see the same volumes.
                    var volumesDamaged = volumeInfos.Where(v => v.HealthStatus?.HealthStatus == VolumeInfo.HealthStatuses.Unhealthy);

                    if (volumesDamaged.Any())
                    {
                        int countDamaged = volumesDamaged.Count();

                        // With three damaged volumes, the text reads "3 file systems on this disk
                        // are damaged..." and the short text reads "File systems damaged".
                        return new StatusInfo<VolumeConditions>()
                        {
                            Condition = VolumeConditions.Unhealthy,
                            ImageName = "warning",
                            Text = countDamaged == 1 ? "A file system on this disk is damaged and needs to be repaired." : $"{countDamaged} file systems on this disk are damaged and need to be repaired.",
                            ShortText = "File system" + (countDamaged == 1 ? "" : "s") + " damaged"
                        };
                    }
                }

                // Scanning file systems.
                if (scannerInfo != null && scannerInfo.IsActivelyScanning && scannerInfo.IsScanningFileSystem)
                {
                    // Damaged volumes are reported first, so an active file system scan shows only
                    // when no volume is known to be damaged.
                    return new StatusInfo<VolumeConditions>()
                    {
                        Condition = VolumeConditions.Scanning,
                        ImageName = "working",
                        Text = "A file system on this disk is currently being scanned for problems.",
                        ShortText = "Scanning file system..."
                    };
                }

                // Cannot scan file systems.
                {
                    // Volumes marked CannotBeChecked are counted before volumes never checked and
                    // before healthy ones.
                    var volumesNotAvailable = volumeInfos.Where(v => v.HealthStatus?.HealthStatus == VolumeInfo.HealthStatuses.CannotBeChecked);

                    if (volumesNotAvailable.Any())
                    {
                        int countNotAvailable = volumesNotAvailable.Count();

                        // With exactly one such volume, the text adds when it was last tried,
                        // taken from that volume's CheckedAtUtc and converted by
                        // ToLocalStringWithTzUtc. With several volumes, no time is given.
                        return new StatusInfo<VolumeConditions>()
                        {
                            Condition = VolumeConditions.NotAvailable,
                            ImageName = "na",
                            Text = countNotAvailable == 1 ? "A file system on this disk cannot be scanned for problems. Last tried on " + volumesNotAvailable.First().HealthStatus.CheckedAtUtc.ToLocalStringWithTzUtc() + "." : $"{countNotAvailable} file systems on this disk cannot be scanned for problems.",
                            ShortText = "File system" + (countNotAvailable == 1 ? "" : "s") + " cannot be scanned"
                        };
                    }
                }

                // Not scanned.
                {
                    // A volume with no HealthStatus at all counts as never checked.
                    var volumesNotScanned = volumeInfos.Where(v => v.HealthStatus == null);

                    if (volumesNotScanned.Any())
                    {
                        int countNotScanned = volumesNotScanned.Count();

                        // The "none scanned" wording applies only when more than one volume exists
                        // and none has a status. The total comes from a fresh VolumeInfos read
                        // rather than the local snapshot.
                        if (countNotScanned > 1 && countNotScanned == VolumeInfos.Length)
                        {
                            return new StatusInfo<VolumeConditions>()
                            {
                                Condition = VolumeConditions.NotAvailable,
                                ImageName = "na",
                                Text = "No file systems on this disk have been scanned for problems.",
                                ShortText = "File systems not scanned"
                            };
                        }

                        // Covers one unscanned volume, including a disk whose only volume is
                        // unscanned, as well as a subset of several volumes.
                        return new StatusInfo<VolumeConditions>()
                        {
                            Condition = VolumeConditions.NotAvailable,
                            ImageName = "na",
                            Text = countNotScanned == 1 ? "A file system on this disk has not been scanned for problems." : $"{countNotScanned} file systems on this disk have not been scanned for problems.",
                            ShortText = "File system" + (countNotScanned == 1 ? "" : "s") + " not scanned"
                        };
                    }
                }

                // Healthy.
                {
                    // Reached only when no volume is damaged, uncheckable or unscanned and no file
                    // system scan is active. Volumes with any other status are left out of the
                    // count.
                    var volumesHealthy = volumeInfos.Where(v => v.HealthStatus?.HealthStatus == VolumeInfo.HealthStatuses.Healthy);

                    if (volumesHealthy.Any())
                    {
                        int countHealthy = volumesHealthy.Count();

                        // With exactly one healthy volume, the text adds the time of its last
                        // check. With several, it does not.
                        return new StatusInfo<VolumeConditions>()
                        {
                            Condition = VolumeConditions.Healthy,
                            ImageName = "good",
                            Text = countHealthy == 1 ? "A file system on this disk has been scanned and was healthy as of " + volumesHealthy.First().HealthStatus.CheckedAtUtc.ToLocalStringWithTzUtc() + "." : $"{countHealthy} file systems on this disk have been scanned and were healthy.",
                            ShortText = "File system" + (countHealthy == 1 ? "" : "s") + " healthy"
                        };
                    }
                }

                // No file systems.
                if (VolumeInfos.Length == 0)
                {
                    // An empty volume list is reported only after all the status checks, each of
                    // which found nothing.
                    return new StatusInfo<VolumeConditions>()
                    {
                        Condition = VolumeConditions.NotAvailable,
                        ImageName = "na",
                        Text = "No file systems on this disk can be scanned for problems.",
                        ShortText = "No file systems"
                    };
                }

                // Volumes exist, but none carries one of the statuses tested above. The count
                // comes from a fresh VolumeInfos read.
                return new StatusInfo<VolumeConditions>()
                {
                    Condition = VolumeConditions.NotAvailable,
                    ImageName = "na",
                    Text = VolumeInfos.Length == 1 ? "A file system on this disk has an unknown status." : $"{VolumeInfos.Length} file systems on this disk have unknown statuses.",
                    ShortText = "File system" + (VolumeInfos.Length == 1 ? "" : "s") + " unknown"
                };
            }
        }

        /// <summary>
        /// Builds the health status from NVMe attributes. HealthCheckStatus uses it when the NVMe
        /// record is marked available.
        /// </summary>
        private StatusInfo<HealthCheckConditions> NvmeStatus
        {
            get
            {
                using var l = Store.UsingLockContext();

                var scannerSettingsInfo = ScannerSettingsInfo;
                var nvmeHealthInfo = NvmeHealthInfo;

                // The global scanner settings record must also exist, although nothing further is
                // read from it here.
                if (!Store.IsInStore(Item) || scannerSettingsInfo == null || nvmeHealthInfo == null)
                    return new StatusInfo<HealthCheckConditions>(HealthCheckConditions.NotAvailable, "na", "N/A", "N/A");

                // Attributes are read through Main.Store and copied into an array, so the two
                // searches below scan the same snapshot.
                var attributes = nvmeHealthInfo.GetAttributes(Main.Store).ToArray();

                // An unavailable NVMe record, or one with no attributes, yields NotAvailable with
                // a descriptive text instead of "N/A".
                if (!nvmeHealthInfo.IsAvailable || attributes == null || !attributes.Any())
                    return new StatusInfo<HealthCheckConditions>(HealthCheckConditions.NotAvailable, "na", "The NVMe health check is not available.", "N/A");

                // Only the first critical attribute and the first warning attribute that are not
                // ignored are examined.
                var criticalAttribute = attributes.FirstOrDefault(na => na.HealthCondition == NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Critical && !na.IsIgnored(Main.Store));
                var warningAttribute = attributes.FirstOrDefault(na => na.HealthCondition == NvmeHealthInfoExtensions.NvmeAttribute.HealthConditions.Warning && !na.IsIgnored(Main.Store));

                // Temperature is queried once here and reused by both the warning branch and the
                // heat branch.
                var isHotResult = Item.IsHot(Main.Store);

                // A critical attribute makes the disk Failing whether or not it is hot. The text
                // is that attribute's own description.
                if (criticalAttribute != null)
                {
                    return new StatusInfo<HealthCheckConditions>()
                    {
                        Condition = HealthCheckConditions.Failing,
                        ImageName = "critical",
                        Text = criticalAttribute.HealthConditionDescription,
                        ShortText = "Failing"
                    };
                }

                // A warning attribute gives SuspiciousHot when the disk is hot and Suspicious
                // otherwise, with the attribute's description as text.
                if (warningAttribute != null)
                {
                    return new StatusInfo<HealthCheckConditions>()
                    {
                        Condition = isHotResult.Result ? HealthCheckConditions.SuspiciousHot : HealthCheckConditions.Suspicious,
                        ImageName = "warning",
                        Text = warningAttribute.HealthConditionDescription,
                        ShortText = "Warning"
                    };
                }

                // Heat is reported only when no non-ignored critical or warning attribute exists.
                if (isHotResult.Result)
                {
                    // The detailed sentence with both temperatures is built only when the maximum
                    // was exceeded and both the current and maximum values are known. Otherwise
                    // the shorter sentence is used.
                    var info = new StatusInfo<HealthCheckConditions>()
                    {
                        Condition = HealthCheckConditions.Hot,
                        ImageName = "hot",
                        Text = isHotResult != null && isHotResult.ExceededMaximumTemperature && isHotResult.CurrentTemperatureC.HasValue && isHotResult.MaximumTemperatureC.HasValue ? $"The NVMe health check is not detecting any problems with this disk. However, the disk is running hot at a temperature of {isHotResult.CurrentTemperatureC.Value.ToTemperatureText()} which exceeds its {(isHotResult.ExceededMaximumTemperature ? "maximum" : "warning")} operating temperature of {isHotResult.MaximumTemperatureC.Value.ToTemperatureText()}. This {(isHotResult.ExceededMaximumTemperature ? "could damage the disk and significantly shorten its lifespan" : "may shorten its lifespan")}." + (isHotResult.CurrentTemperatureC.HasValue ? string.Empty : Environment.NewLine) : "The NVMe health check is not detecting any problems with this disk. However, the disk is running hot.",
                        ShortText = "Hot"
                    };

                    return info;
                }

                // Reached when the NVMe data is available, no non-ignored attribute is critical or
                // warning, and the disk is not hot.
                return new StatusInfo<HealthCheckConditions>()
                {
                    Condition = HealthCheckConditions.Healthy,
                    ImageName = "good",
                    Text = "The NVMe health check is not detecting any problems with this disk.",
                    ShortText = "Healthy"
                };
            }
        }

        /// <summary>
        /// Builds the health status from SMART data, for disks whose NVMe record is not marked
        /// available. The checks run in this order: failure prediction, advisory thresholds,
        /// warnings, SSD life, heat.
        /// </summary>
        private StatusInfo<HealthCheckConditions> SmartStatus
        {
            get
            {
                using var l = Store.UsingLockContext();

                var scannerSettingsInfo = ScannerSettingsInfo;
                var smartHealthInfo = SmartHealthInfo;
                var diskSettingsInfo = DiskSettingsInfo;

                // The per-disk settings are required because the threshold checks below take them
                // as input. The global settings record must also exist.
                if (!Store.IsInStore(Item) || scannerSettingsInfo == null || smartHealthInfo == null || diskSettingsInfo == null)
                    return new StatusInfo<HealthCheckConditions>(HealthCheckConditions.NotAvailable, "na", "N/A", "N/A");

                // May be null, and is passed on to every SMART helper as it is.
                var smartMeaningsInfo = SmartMeaningsInfo;

                if (!smartHealthInfo.IsAvailable)
                    return new StatusInfo<HealthCheckConditions>()
                    {
                        Condition = HealthCheckConditions.NotAvailable,
                        ImageName = "na",
                        ShortText = "N/A",
                        Text = "The SMART health check is not available."
                    };

                // A failure prediction or a crossed pre-failure threshold outranks heat, so no
                // temperature is mentioned here.
                if (smartHealthInfo.PredictFailure || smartHealthInfo.IsPastThresholdPreFailure(smartMeaningsInfo, diskSettingsInfo))
                    return new StatusInfo<HealthCheckConditions>()
                    {
                        Condition = HealthCheckConditions.Failing,
                        ImageName = "critical",
                        Text = "The SMART health check is predicting imminent disk failure. The disk may fail at any time.",
                        ShortText = "Failing"
                    };

                // Attributes past their advisory tolerances. The icon stays "warning" even when
                // the disk is hot, unlike the two warning branches below.
                if (smartHealthInfo.IsPastThresholdAdvisory(smartMeaningsInfo, diskSettingsInfo))
                {
                    var isHotResult = Item.IsHot(Main.Store);
                    var info = new StatusInfo<HealthCheckConditions>()
                    {
                        ImageName = "warning"
                    };

                    if (isHotResult.Result)
                    {
                        info.Condition = HealthCheckConditions.SuspiciousHot;
                        // The temperature appears only when a maximum temperature is known. The
                        // sentence then prints the current temperature, not the maximum.
                        info.Text = isHotResult.MaximumTemperatureC != null ? "The SMART health check is not predicting imminent disk failure. However, some attributes are operating past manufacturer specified tolerances. The disk is also running hot at a temperature of " + isHotResult.CurrentTemperatureC?.ToTemperatureText() + "." : "The SMART health check is not predicting imminent disk failure. However, some attributes are operating past manufacturer specified tolerances. The disk is also running hot.";
                        info.ShortText = "Suspicious";
                    }
                    else
                    {
                        info.Condition = HealthCheckConditions.Suspicious;
                        info.Text = "The SMART health check is not predicting imminent disk failure. However, some attributes are operating past manufacturer specified tolerances.";
                        info.ShortText = "Suspicious";
                    }

                    return info;
                }

                // In this branch and the SSD life branch, heat switches the icon to "hot" as well
                // as making the condition SuspiciousHot.
                if (smartHealthInfo.HasWarning(smartMeaningsInfo, diskSettingsInfo))
                {
                    var isHotResult = Item.IsHot(Main.Store);
                    var info = new StatusInfo<HealthCheckConditions>();

                    if (isHotResult.Result)
                    {
                        info.Condition = HealthCheckConditions.SuspiciousHot;
                        info.ImageName = "hot";
                        info.Text = isHotResult.MaximumTemperatureC != null ? "The SMART health check is not predicting imminent disk failure. However, some attributes are showing signs that the disk could be failing. The disk is also running hot at a temperature of " + isHotResult.CurrentTemperatureC?.ToTemperatureText() + "." : "The SMART health check is not predicting imminent disk failure. However, some attributes are showing signs that the disk could be failing. The disk is also running hot.";
                        info.ShortText = "Suspicious";
                    }
                    else
                    {
                        info.Condition = HealthCheckConditions.Suspicious;
                        info.ImageName = "warning";
                        info.Text = "The SMART health check is not predicting imminent disk failure. However, some attributes are showing signs that the disk could be failing.";
                        info.ShortText = "Suspicious";
                    }

                    return info;
                }

                // A non-null result means an SSD life warning applies. Its text is used as the
                // status text, with the heat sentence appended when the disk is hot.
                string? warningText = smartHealthInfo.GetSsdLifeWarningText(smartMeaningsInfo, diskSettingsInfo);

                if (warningText != null)
                {
                    var isHotResult = Item.IsHot(Main.Store);
                    var info = new StatusInfo<HealthCheckConditions>();

                    if (isHotResult.Result)
                    {
                        info.Condition = HealthCheckConditions.SuspiciousHot;
                        info.ImageName = "hot";
                        info.Text = isHotResult.MaximumTemperatureC != null ? $"{warningText} The disk is also running hot at a temperature of " + isHotResult.CurrentTemperatureC?.ToTemperatureText() + "." : $"{warningText} The disk is also running hot.";
                        info.ShortText = "Suspicious";
                    }
                    else
                    {
                        info.Condition = HealthCheckConditions.Suspicious;
                        info.ImageName = "warning";
                        info.Text = warningText;
                        info.ShortText = "Suspicious";
                    }

                    return info;
                }

                // Heat alone, with no SMART problem found, gives Hot. The temperature is queried
                // again just below to build the text.
                if (Item.IsHot(Main.Store).Result)
                {
                    var isHotResult = Item.IsHot(Main.Store);
                    var info = new StatusInfo<HealthCheckConditions>()
                    {
                        Condition = HealthCheckConditions.Hot,
                        ImageName = "hot",
                        ShortText = "Hot"
                    };

                    // The wording is chosen in this order: the maximum temperature exceeded, the
                    // warning temperature exceeded, a known current temperature, and finally a
                    // generic sentence.
                    if (isHotResult.ExceededMaximumTemperature)
                        info.Text = $"The disk is running hot at a temperature of {isHotResult.CurrentTemperatureC?.ToTemperatureText()}, which exceeds its maximum operating temperature of {isHotResult.MaximumTemperatureC?.ToTemperatureText()}. This could damage the disk and significantly shorten its lifespan.";
                    else if (isHotResult.ExceededWarningTemperature)
                        info.Text = $"The disk is running hot at a temperature of {isHotResult.CurrentTemperatureC?.ToTemperatureText()} which exceeds its warning temperature of {isHotResult.WarningTemperatureC?.ToTemperatureText()}. This may shorten the disk's lifespan.";
                    else if (isHotResult.CurrentTemperatureC != null)
                        info.Text = $"The disk is running hot at a temperature of {isHotResult.CurrentTemperatureC?.ToTemperatureText()}.";
                    else
                        info.Text = $"The disk is running hot.";

                    return info;
                }

                // Reached when SMART is available, no threshold, warning or SSD life check fired,
                // and the disk is not hot.
                return new StatusInfo<HealthCheckConditions>()
                {
                    Condition = HealthCheckConditions.Healthy,
                    ImageName = "good",
                    Text = "The SMART health check is not detecting any problems with this disk.",
                    ShortText = "Healthy"
                };
            }
        }

        /// <summary>
        /// The NVMe record decides which check is used. If it is missing, the result is
        /// NotAvailable even when SMART data exists. If it is available, the NVMe status is used,
        /// and otherwise the SMART status.
        /// </summary>
        public StatusInfo<HealthCheckConditions> HealthCheckStatus
        {
            get
            {
                using var l = Store.UsingLockContext();

                // A removed disk's records are not read.
                var nvmeHealthInfo = Store.IsInStore(Item) ? NvmeHealthInfo : null;

                if (nvmeHealthInfo == null)
                    return new StatusInfo<HealthCheckConditions>(HealthCheckConditions.NotAvailable, "na", "N/A", "N/A");

                // Only the selected status is computed, so the other check's records are not read.
                var statusInfo = nvmeHealthInfo.IsAvailable ? NvmeStatus : SmartStatus;

                // Both NvmeStatus and SmartStatus build a new object on each read. Overwriting its
                // text here therefore affects only this result, and it gives every unavailable
                // case the same wording.
                if (statusInfo.Condition == HealthCheckConditions.NotAvailable)
                    statusInfo.Text = "The on-disk health check is not available.";

                return statusInfo;
            }
        }


    }
}
