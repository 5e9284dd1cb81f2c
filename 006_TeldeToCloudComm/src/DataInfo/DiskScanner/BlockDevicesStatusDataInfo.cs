/*
 * Combines per-disk status into one summary. Any watched store change schedules an Update, which
 * builds a BlockDeviceStatusDataInfo for each device, then picks the worst disk for the overall
 * condition and for each of the scanner, volume and health-check conditions. It copies that disk's
 * condition, image and text into the summary StatusInfo objects, replacing the text with a fixed
 * summary when nothing is wrong. The chosen worst-disk objects are kept alive with their
 * persistent keys, and every other per-disk object is disposed at once. Listeners get
 * PropertyChanged with an empty name, which marks every property as possibly changed.
 */
using CyriLio.Util.DataInfoBinder.Attributes;
using BelviRo.Actions;
using BelviRo.DataInfo;
using BelviRo.Disposable;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;
using System;
using System.Linq;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner
{
    public class BlockDevicesStatusDataInfo : BelviRo.DataInfo.BaseItemsDataInfo<BlockDeviceInfo>, System.ComponentModel.INotifyPropertyChanged, IDisposable
    {

        public BlockDevicesStatusDataInfo(Store store)
            : base(store, ShouldIncludeWithParents: true,
                  ThePropertyChangeTypes: PropertyChangeTypes.Add | PropertyChangeTypes.Change
                  | PropertyChangeTypes.Remove)
        {
            // Every registration names "Items", so changes to controllers, settings and the
            // per-device records all lead into the same refresh.
            this.RegisterWatchType<ControllerInfo>("Items");
            this.RegisterChildWatchType<BlockDeviceScanInfo>("Items");
            this.RegisterChildWatchType<BlockDeviceCheckInfo>("Items");
            this.RegisterChildWatchType<SmartHealthInfo>("Items");
            this.RegisterChildWatchType<NvmeHealthInfo>("Items");
            this.RegisterChildWatchType<NvmeHealthIgnoreAttributeInfo>("Items");
            this.RegisterChildWatchType<BlockDeviceSettingsInfo>("Items");
            this.RegisterChildWatchType<SmartMeaningsInfo>("Items");
            this.RegisterChildWatchType<VolumeInfo>("Items");
            this.RegisterWatchType<SettingsInfo>("Items");

            this.RegisterNoFilter("Items");

            // OnPropertyChanged calls this action's CallDelayed rather than calling Update
            // directly.
            _updateSoon = new RepeatableAction(Update, 500);

            // One Update runs here so the summary is filled before the first store change arrives.
            this.Update();
        }

        static private readonly object InstanceLock = new();

        public static BlockDevicesStatusDataInfo Instance
        {
            get
            {
                // Same lazy singleton pattern: the lock ensures only one instance is built from
                // Main.Store.
                lock (InstanceLock)
                {
                    InstanceValue ??= new BlockDevicesStatusDataInfo(Main.Store);

                    return InstanceValue;
                }
            }
        }
        private static BlockDevicesStatusDataInfo InstanceValue;

        private readonly RepeatableAction _updateSoon;

        public BlockDeviceStatusDataInfo.OverallConditions Condition { get; set; }

        public string ImageName
        {
            get
            {
                // WarningCritical and Bad share "critical", and Progress maps to "working-good".
                // Good, Warning and Hot use their lowercased enum names, so renaming those members
                // changes the image names. Any other value, including Unknown, gives "na"; for
                // example, Hot gives "hot".
                return Condition switch
                {
                    BlockDeviceStatusDataInfo.OverallConditions.Good => nameof(BlockDeviceStatusDataInfo.OverallConditions.Good).ToLower(),
                    BlockDeviceStatusDataInfo.OverallConditions.Progress => "working-good",
                    BlockDeviceStatusDataInfo.OverallConditions.WarningCritical => "critical",
                    BlockDeviceStatusDataInfo.OverallConditions.Warning => nameof(BlockDeviceStatusDataInfo.OverallConditions.Warning).ToLower(),
                    BlockDeviceStatusDataInfo.OverallConditions.Hot => nameof(BlockDeviceStatusDataInfo.OverallConditions.Hot).ToLower(),
                    BlockDeviceStatusDataInfo.OverallConditions.Bad => "critical",
                    _ => "na",
                };
            }
        }

        /// <summary>
        /// Kept from one Update to the next, then disposed when it is replaced or when this object
        /// is disposed; the key property beside it names the same device.
        /// </summary>
        [NotDataInfoBindable]
        public BlockDeviceStatusDataInfo WorstConditionDisk { get; set; }

        public string WorstConditionDiskPersistentKey { get; set; }

        [NotDataInfoBindable]
        public BlockDeviceStatusDataInfo WorstScannerConditionDisk { get; set; }

        public string WorstScannerConditionDiskPersistentKey { get; set; }

        [NotDataInfoBindable]
        public BlockDeviceStatusDataInfo WorstVolumeConditionDisk { get; set; }

        public string WorstVolumeConditionDiskPersistentKey { get; set; }

        [NotDataInfoBindable]
        public BlockDeviceStatusDataInfo WorstHealthCheckConditionDisk { get; set; }

        public string WorstHealthCheckConditionDiskPersistentKey { get; set; }

        /// <summary>
        /// Update changes these StatusInfo objects in place and never replaces them, so anyone
        /// holding the reference sees new values.
        /// </summary>
        public BlockDeviceStatusDataInfo.StatusInfo<BlockDeviceStatusDataInfo.ScannerConditions> ScannerStatus { get; set; } = new();

        public BlockDeviceStatusDataInfo.StatusInfo<BlockDeviceStatusDataInfo.VolumeConditions> VolumeStatus { get; set; } = new();

        public BlockDeviceStatusDataInfo.StatusInfo<BlockDeviceStatusDataInfo.HealthCheckConditions> HealthCheckStatus { get; set; } = new();

        /// <summary>
        /// Raised once at the end of each successful Update, with an empty property name.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        private void Update()
        {
            // The lock context covers the whole update, including the disposals and the
            // PropertyChanged call, so handlers run while it is still held.
            using var _ = this.Store.UsingLockContext();

            var items = this.Items.ToArray();
            // With no disks, each check gets a fixed "No disks." state; the previous worst-disk
            // references are released and cleared.
            if (!items.Any())
            {
                this.WorstConditionDisk?.Dispose();
                this.WorstConditionDisk = null;
                this.WorstConditionDiskPersistentKey = null;
                this.WorstScannerConditionDisk?.Dispose();
                this.WorstScannerConditionDisk = null;
                this.WorstScannerConditionDiskPersistentKey = null;
                this.WorstVolumeConditionDisk?.Dispose();
                this.WorstVolumeConditionDisk = null;
                this.WorstVolumeConditionDiskPersistentKey = null;
                this.WorstHealthCheckConditionDisk?.Dispose();
                this.WorstHealthCheckConditionDisk = null;
                this.WorstHealthCheckConditionDiskPersistentKey = null;

                this.Condition = BlockDeviceStatusDataInfo.OverallConditions.Unknown;

                // The no-disk branch sets ShortText to "None", whereas the with-disks path falls
                // back to an empty string.
                this.ScannerStatus.Condition = BlockDeviceStatusDataInfo.ScannerConditions.NeverChecked;
                this.ScannerStatus.ImageName = "na";
                this.ScannerStatus.ShortText = "None";
                this.ScannerStatus.Text = "No disks.";

                this.VolumeStatus.Condition = BlockDeviceStatusDataInfo.VolumeConditions.NotAvailable;
                this.VolumeStatus.ImageName = "na";
                this.VolumeStatus.ShortText = "None";
                this.VolumeStatus.Text = "No disks.";

                this.HealthCheckStatus.Condition = BlockDeviceStatusDataInfo.HealthCheckConditions.NotAvailable;
                this.HealthCheckStatus.ImageName = "na";
                this.HealthCheckStatus.ShortText = "None";
                this.HealthCheckStatus.Text = "No disks.";
                this.PropertyChanged?.Invoke(this, new(String.Empty));
                return;
            }

            // Fresh status objects are built on every run; the finally block disposes each one
            // unless it was picked as a worst disk.
            var deviceStatuses = items.Select(d => new BlockDeviceStatusDataInfo(this.Store, d)).ToArray();

            try
            {
                // The previous worst disk is disposed before it is replaced; the new pick always
                // comes from this run's fresh objects.
                this.WorstConditionDisk?.Dispose();
                // The largest enum value counts as worst, so enum declaration order sets severity.
                // OrderByDescending is stable, so ties go to the earliest device in Items. Since
                // items is non-empty here, FirstOrDefault returns a real object.
                this.WorstConditionDisk = deviceStatuses.OrderByDescending(d => d.Condition).FirstOrDefault();
                this.WorstConditionDiskPersistentKey = this.WorstConditionDisk?.Item.GetPersistentKey();

                this.WorstScannerConditionDisk?.Dispose();
                // One disk can be worst for several checks, in which case the same object is held
                // by several properties.
                this.WorstScannerConditionDisk = deviceStatuses.OrderByDescending(d => d.ScannerStatus.Condition).FirstOrDefault();
                this.WorstScannerConditionDiskPersistentKey = this.WorstScannerConditionDisk?.Item.GetPersistentKey();

                this.WorstVolumeConditionDisk?.Dispose();
                this.WorstVolumeConditionDisk = deviceStatuses.OrderByDescending(d => d.VolumeStatus.Condition).FirstOrDefault();
                this.WorstVolumeConditionDiskPersistentKey = this.WorstVolumeConditionDisk?.Item.GetPersistentKey();

                this.WorstHealthCheckConditionDisk?.Dispose();
                this.WorstHealthCheckConditionDisk = deviceStatuses.OrderByDescending(d => d.HealthCheckStatus.Condition).FirstOrDefault();
                this.WorstHealthCheckConditionDiskPersistentKey = this.WorstHealthCheckConditionDisk?.Item.GetPersistentKey();

                // The Unknown fallback only applies when no worst disk was found, which cannot
                // happen on this path.
                this.Condition = this.WorstConditionDisk?.Condition ?? BlockDeviceStatusDataInfo.OverallConditions.Unknown;

                this.ScannerStatus.Condition = this.WorstScannerConditionDisk?.ScannerStatus.Condition ?? BlockDeviceStatusDataInfo.ScannerConditions.NeverChecked;
                this.ScannerStatus.ImageName = this.WorstScannerConditionDisk?.ScannerStatus.ImageName ?? "na";
                this.ScannerStatus.ShortText = this.WorstScannerConditionDisk?.ScannerStatus.ShortText ?? String.Empty;
                // When the worst disk is still NeverChecked, GoodPartial or Good, no disk reports a
                // problem, so a summary replaces that disk's own text.
                this.ScannerStatus.Text = this.WorstScannerConditionDisk?.ScannerStatus.Condition switch
                {
                    BlockDeviceStatusDataInfo.ScannerConditions.NeverChecked => "No disks scanned.",
                    BlockDeviceStatusDataInfo.ScannerConditions.Good or BlockDeviceStatusDataInfo.ScannerConditions.GoodPartial => "No problems found on any scanned disks.",
                    _ => $"A disk is experiencing the following:{Environment.NewLine}{this.WorstScannerConditionDisk?.ScannerStatus.Text}"
                };

                this.VolumeStatus.Condition = this.WorstVolumeConditionDisk?.VolumeStatus.Condition ?? BlockDeviceStatusDataInfo.VolumeConditions.NotAvailable;
                this.VolumeStatus.ImageName = this.WorstVolumeConditionDisk?.VolumeStatus.ImageName ?? "na";
                this.VolumeStatus.ShortText = this.WorstVolumeConditionDisk?.VolumeStatus.ShortText ?? String.Empty;
                // NotAvailable and Healthy get fixed summary texts. Any other condition puts a
                // heading line before the worst disk's own text, for example "A disk is
                // experiencing the following:" followed by a newline and that disk's text.
                this.VolumeStatus.Text = this.WorstVolumeConditionDisk?.VolumeStatus.Condition switch
                {
                    BlockDeviceStatusDataInfo.VolumeConditions.NotAvailable => "No file systems scanned.",
                    BlockDeviceStatusDataInfo.VolumeConditions.Healthy => "No problems found in any scanned file systems.",
                    _ => $"A disk is experiencing the following:{Environment.NewLine}{this.WorstVolumeConditionDisk?.VolumeStatus.Text}"
                };

                this.HealthCheckStatus.Condition = this.WorstHealthCheckConditionDisk?.HealthCheckStatus.Condition ?? BlockDeviceStatusDataInfo.HealthCheckConditions.NotAvailable;
                this.HealthCheckStatus.ImageName = this.WorstHealthCheckConditionDisk?.HealthCheckStatus.ImageName ?? "na";
                this.HealthCheckStatus.ShortText = this.WorstHealthCheckConditionDisk?.HealthCheckStatus.ShortText ?? String.Empty;
                // As for volumes, the summary cases are Healthy and NotAvailable.
                this.HealthCheckStatus.Text = this.WorstHealthCheckConditionDisk?.HealthCheckStatus.Condition switch
                {
                    BlockDeviceStatusDataInfo.HealthCheckConditions.Healthy => "No problems reported by any on-disk health checks.",
                    BlockDeviceStatusDataInfo.HealthCheckConditions.NotAvailable => "On-disk health checks are not available.",
                    _ => $"A disk is experiencing the following:{Environment.NewLine}{this.WorstHealthCheckConditionDisk?.HealthCheckStatus.Text}"
                };
            }
            finally
            {
                // This runs even if building the summary throws, so status objects that were not
                // picked are disposed either way, while the picked ones stay usable.
                foreach (var dev in deviceStatuses)
                {
                    if (dev != this.WorstConditionDisk
                        && dev != this.WorstScannerConditionDisk
                        && dev != this.WorstVolumeConditionDisk
                        && dev != this.WorstHealthCheckConditionDisk)
                    {
                        dev.Dispose();
                    }
                }
            }

            // Not reached if the try block throws, so listeners are only told after a complete
            // update.
            this.PropertyChanged?.Invoke(this, new(String.Empty));
        }

        /// <summary>
        /// Every watched change only schedules an Update through CallDelayed instead of running it
        /// inline.
        /// </summary>
        protected override bool OnPropertyChanged(string propertyName)
        {
            _updateSoon.CallDelayed();

            return true;
        }

        /// <summary>
        /// The base class is disposed first, then the four retained worst-disk objects; the others
        /// were already disposed in Update.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            if (disposing)
            {
                this.WorstConditionDisk?.Dispose();
                this.WorstScannerConditionDisk?.Dispose();
                this.WorstVolumeConditionDisk?.Dispose();
                this.WorstHealthCheckConditionDisk?.Dispose();
            }
        }

    }
}
