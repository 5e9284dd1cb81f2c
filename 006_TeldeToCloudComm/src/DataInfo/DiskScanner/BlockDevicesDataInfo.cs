/*
 * Keeps one lazily created shared instance over Main.Store that watches block devices and their
 * settings. It exposes two computed views: a cached list of BlockDeviceDataInfo wrappers, brought
 * in line with the store's devices on every read of BlockDevices, and the sorted, distinct
 * LocationCase values of devices that have settings. The watch registrations tie store changes to
 * the "BlockDevices" and "AllCases" property names.
 */
using BelviRo.Extensions;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using System.Collections.Generic;
using System.Linq;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner
{

    public class BlockDevicesDataInfo : BelviRo.DataInfo.BaseItemsDataInfo<BlockDeviceInfo>
    {

        /// <summary>
        /// Cached wrappers reused across reads of BlockDevices; only that getter changes this list.
        /// </summary>
        private readonly List<BlockDeviceDataInfo> _blockDevicesValue = new();

        public BlockDevicesDataInfo(Store store)
            : base(store, ShouldIncludeWithParents: true,
                  ThePropertyChangeTypes: PropertyChangeTypes.All)
        {
            // A device add, change or remove affects both the wrapper list and the case list, so
            // it is tied to both names.
            this.RegisterWatchType<BlockDeviceInfo>(
                PropertyChangeTypes.Add | PropertyChangeTypes.Change
                | PropertyChangeTypes.Remove,
                "BlockDevices", "AllCases");

            // Settings changes only matter to AllCases, because LocationCase is read from the
            // settings object.
            this.RegisterWatchType<BlockDeviceSettingsInfo>("AllCases");

            // Coalesce property changes for performance
            this.CoalescePropertyChanges = true;

            this.NoFilter = true;
        }

        public static BlockDevicesDataInfo Instance
        {
            get
            {
                // The lock makes the first creation happen once under concurrent callers; later
                // calls return the same object.
                lock (_instanceLock)
                {
                    _instanceValue ??= new BlockDevicesDataInfo(Main.Store);

                    return _instanceValue;
                }
            }
        }
        private static BlockDevicesDataInfo _instanceValue;
        private static readonly object _instanceLock = new();

        public IEnumerable<BlockDeviceDataInfo> BlockDevices
        {
            get
            {
                var items = this.Store.GetObjects<BlockDeviceInfo>(IncludeWithParents: true);

                ((IList<BlockDeviceDataInfo>)_blockDevicesValue).Synchronize(
                    (BlockDeviceDataInfo target) =>
                    {
                        // A wrapper with a null Item gets a fresh Guid as its key, so it can never
                        // match a source device's key.
                        return target.Item?.GetPersistentKey() ?? System.Guid.NewGuid().ToString();
                    },
                    items, (BlockDeviceInfo source) => source.GetPersistentKey(),
                        (BlockDeviceInfo source) => new BlockDeviceDataInfo(this.Store, source));

                // This exposes the live list rather than a copy, so a later read can change what
                // an earlier caller is enumerating.
                return _blockDevicesValue.AsEnumerable();
            }
        }

        public string[] AllCases
        {
            get
            {
                // The lock context stays held until the getter returns, covering the device query
                // and each settings lookup.
                using var _ = this.Store.UsingLockContext();

                // Example: devices whose settings have cases "B", "A" and "B", plus one device
                // without settings, give ["A", "B"]; ordering uses the default string comparer.
                return this.Store.GetObjects<BlockDeviceInfo>(IncludeWithParents: true)
                    .Where(device => this.Store.IsInStore(device))
                    .Select(device => new
                    {
                        Device = device,
                        DeviceSettings = this.Store.GetFirstObject<BlockDeviceSettingsInfo>(device)
                    })
                    .Where(a => a.DeviceSettings?.LocationCase != null)
                    .Select(a => a.DeviceSettings.LocationCase)
                    .Distinct()
                    .OrderBy(c => c)
                    .ToArray();
            }
        }

    }
}
