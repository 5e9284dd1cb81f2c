// Follows a disk in the store with the Comm view models and prints what they show:
//   dotnet run --project examples/Comm
// A 100-block disk with its id, scan and check records goes into an in-memory store; the scan then runs over
// it, one part turns out unreadable, and the disk's status and the roll-up over all disks are printed each step.
#pragma warning disable CS0618 // IncursSeekPenalty is required although obsolete
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges;
using static TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges.BlockDeviceRange.Conditions;

var store = Store.Create(true, false);
var device = new BlockDeviceInfo
{
    Id = "disk0", LogicalBlockSize = 512, IsCloudDrive = false, IsRemovable = false,
    PluggedInAt = TimeSpan.Zero, IncursSeekPenalty = true, BusType = default, UsbHardwareIds = new("1", "2", "3"),
};
var deviceId = new DeviceIdInfo { Size = 51200, Model = "Example disk", SerialNumber = "S123", Signature = "sig", FileSystemSignatures = [] };
device.UpdateDeviceKey(store, deviceId, Guid.NewGuid());
var (scan, check) = (new BlockDeviceScanInfo(), new BlockDeviceCheckInfo());
Union(new BlockDeviceRange(0, 100));
store.Add(device);
store.Add(deviceId);
store.Add(scan, device);
store.Add(check, device);
Console.WriteLine($"Disk {device.Id}: {deviceId.Model}, serial {deviceId.SerialNumber}, {deviceId.Size:#,0} bytes in blocks of {device.LogicalBlockSize}");

var view = new BlockDeviceDataInfo(store, device);
var status = new BlockDeviceStatusDataInfo(store, device, watch: false);
Print("Added, never scanned");

scan.ScanStatus = BlockDeviceScanInfo.ScanStatuses.Scanning;
Union(Read(0, 50));
Print("Scanning, first half read");

Union(Read(50, 40));
Union(Read(90, 10, Unreadable));
scan.ScanStatus = BlockDeviceScanInfo.ScanStatuses.NotScanning;
Print("Scan done, last 10 blocks unreadable");

var all = new BlockDevicesStatusDataInfo(store);
Console.WriteLine($"All disks: {all.ScannerStatus.Condition}: {all.ScannerStatus.Text.ReplaceLineEndings(" ")}");
Console.WriteLine($"  worst disk {all.WorstScannerConditionDiskPersistentKey}; file systems: {all.VolumeStatus.Text}");

void Union(BlockDeviceRange range)
{
    using var change = check.Ranges.UsingChangeContext(synchronous: true);
    check.Ranges.Union(change, range);
}

static BlockDeviceRange Read(long offset, long length, BlockDeviceRange.Conditions condition = Readable) =>
    new(offset, length, condition, checkedDate: DateTime.UtcNow);

void Print(string step)
{
    // The disk view follows the scan record on the store's change thread; give it a moment.
    var scanning = scan.ScanStatus == BlockDeviceScanInfo.ScanStatuses.Scanning;
    SpinWait.SpinUntil(() => view.IsScanningOrWaiting == scanning, 3000);
    Console.WriteLine($"{step}: scanner {status.ScannerStatus.Condition} '{status.ScannerStatus.ShortText}'"
        + $"{(status.ScannerStatus.IsLink ? " (link)" : "")}, scanning or waiting: {view.IsScanningOrWaiting}");
}
