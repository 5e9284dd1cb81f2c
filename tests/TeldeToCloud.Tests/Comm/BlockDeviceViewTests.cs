/*
 * Tests the data views built over a disk's store records: the single-disk view, its scanner and
 * health status, the roll-up across all disks, the disk list, and text derived from NVMe data.
 * Each test gets a fresh store holding one controller and adds disks through AddDisk. It then
 * changes a scan status or the checked ranges and reads the views. Values read right after a
 * synchronous range change, or from a newly built view, are asserted at once. Changes that arrive
 * through PropertyChanged are polled with SpinWait because the event may be raised on another
 * thread.
 */
#pragma warning disable CS0618 // IncursSeekPenalty is required although obsolete
using System.Collections.Concurrent;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges;
using static TeldeTo.Cloud.Comm.DataInfo.DiskScanner.BlockDeviceStatusDataInfo;
using static TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges.BlockDeviceRange.Conditions;

namespace TeldeToCloud.Tests.CommTests;

public class BlockDeviceViewTests
{
    /// <summary>
    /// xUnit builds a new instance for each test, so every test starts with its own store and
    /// controller.
    /// </summary>
    readonly Store _store = Store.Create(true, false);
    readonly ControllerInfo _controller = new() { Id = "controller0", Name = "SATA" };

    /// <summary>
    /// The controller must be in the store before AddDisk adds devices as its children.
    /// </summary>
    public BlockDeviceViewTests() => _store.Add(_controller);

    // A 100-LBA disk under the controller with its device id, scan and check records; the check
    // holds the given ranges.
    (BlockDeviceInfo Device, BlockDeviceScanInfo Scan, BlockDeviceCheckInfo Check) AddDisk(params BlockDeviceRange[] checkedRanges)
    {
        // Every call creates a new device object with the same Id "disk0"; UpdateDeviceKey below
        // gives each one a fresh Guid.
        var device = new BlockDeviceInfo
        {
            Id = "disk0", LogicalBlockSize = 512, IsCloudDrive = false, IsRemovable = false,
            PluggedInAt = TimeSpan.Zero, IncursSeekPenalty = true, BusType = default, UsbHardwareIds = new("1", "2", "3"),
        };
        // A size of 51200 bytes at the 512-byte block size gives the 100 LBAs that the base range
        // covers.
        var deviceId = new DeviceIdInfo { Size = 51200, Model = "m", SerialNumber = "s", Signature = "sig", FileSystemSignatures = [] };
        device.UpdateDeviceKey(_store, deviceId, Guid.NewGuid());
        var (scan, check) = (new BlockDeviceScanInfo(), new BlockDeviceCheckInfo());
        // The never-checked base range 0–100 is applied first, so later ranges overwrite the parts
        // they cover. The change is disposed before the check is stored, so the check already
        // holds its ranges when the store receives it.
        using (var change = check.Ranges.UsingChangeContext(synchronous: true))
            foreach (var range in checkedRanges.Prepend(new BlockDeviceRange(0, 100)))
                check.Ranges.Union(change, range);
        // The device goes under the controller, and the scan and check records go under the
        // device, which is where the views look for them.
        _store.Add(device, _controller);
        _store.Add(deviceId);
        _store.Add(scan, device);
        _store.Add(check, device);
        return (device, scan, check);
    }

    /// <summary>
    /// Builds a range checked now, readable unless another condition is given.
    /// </summary>
    static BlockDeviceRange Read(long offset, long length, BlockDeviceRange.Conditions condition = Readable) =>
        new(offset, length, condition, checkedDate: DateTime.UtcNow);

    [Fact]
    public void Disk_view_follows_its_scan_record()
    {
        var (device, scan, _) = AddDisk();
        var view = new BlockDeviceDataInfo(_store, device);
        var changed = new ConcurrentQueue<string>();
        view.PropertyChanged += (_, e) => changed.Enqueue(e.PropertyName!);
        Assert.False(view.IsScanningOrWaiting);

        scan.ScanStatus = BlockDeviceScanInfo.ScanStatuses.Scanning;

        // Waits up to three seconds for the notification, since it may be raised on another
        // thread.
        Assert.True(SpinWait.SpinUntil(() => changed.Contains(nameof(view.IsScanningOrWaiting)), 3000));
        Assert.True(view.IsScanningOrWaiting);
        Assert.Equal("disk0", view.DeviceId);

        // Measuring is the first phase of a running scan.
        scan.ScanStatus = BlockDeviceScanInfo.ScanStatuses.Measuring;
        // No wait is needed here: this asserts only that Measuring also counts as scanning.
        Assert.True(view.IsScanningOrWaiting);
    }

    [Fact]
    public void Scanner_status_follows_the_scan_and_the_checked_share()
    {
        var (device, scan, check) = AddDisk();
        var status = new BlockDeviceStatusDataInfo(_store, device, watch: false);
        // The base range 0–100 is entirely never-checked, so nothing has been scanned yet.
        Assert.Equal(ScannerConditions.NeverChecked, status.ScannerStatus.Condition);

        using (var change = check.Ranges.UsingChangeContext(synchronous: true))
            check.Ranges.Union(change, Read(0, 50));
        // Reading 0–50 marks 50 of the 100 LBAs, which gives "50.0% scanned" and a partial good
        // condition.
        Assert.Equal((ScannerConditions.GoodPartial, "50.0% scanned"), (status.ScannerStatus.Condition, status.ScannerStatus.ShortText));

        scan.ScanStatus = BlockDeviceScanInfo.ScanStatuses.Scanning;
        // While scanning with part of the disk still unchecked, the condition is
        // ProgressFirstCheck. After 50–100 is read the whole disk has been checked, and the
        // running scan becomes ProgressRecheck.
        Assert.Equal(ScannerConditions.ProgressFirstCheck, status.ScannerStatus.Condition);
        using (var change = check.Ranges.UsingChangeContext(synchronous: true))
            check.Ranges.Union(change, Read(50, 50));
        Assert.Equal(ScannerConditions.ProgressRecheck, status.ScannerStatus.Condition);
        scan.ScanStatus = BlockDeviceScanInfo.ScanStatuses.NotScanning;
        // With the scan stopped and every LBA readable, the condition is Good, and a good result
        // is not shown as a link.
        Assert.Equal(ScannerConditions.Good, status.ScannerStatus.Condition);
        Assert.False(status.ScannerStatus.IsLink);

        // Once the device is removed, the status has nothing to read, so the scanner, the short
        // text and the health check all fall back to their not-available values.
        _store.Remove(device);
        Assert.Equal((ScannerConditions.NeverChecked, "N/A"), (status.ScannerStatus.Condition, status.ScannerStatus.ShortText));
        Assert.Equal("N/A", status.ShortText);
        Assert.Equal(HealthCheckConditions.NotAvailable, status.HealthCheckStatus.Condition);
    }

    [Fact]
    public void Damage_outweighs_a_running_scan_and_links()
    {
        // 90 readable LBAs and 10 unreadable ones: the damage is reported as Bad even though the
        // scan is running, and the status becomes a link.
        var (device, scan, _) = AddDisk(Read(0, 90), Read(90, 10, Unreadable));
        scan.ScanStatus = BlockDeviceScanInfo.ScanStatuses.Scanning;

        var scanner = new BlockDeviceStatusDataInfo(_store, device, watch: false).ScannerStatus;

        Assert.Equal((ScannerConditions.Bad, "Damaged"), (scanner.Condition, scanner.ShortText));
        Assert.True(scanner.IsLink);
    }

    [Fact]
    public void Disks_roll_up_to_the_worst_disk_or_a_summary()
    {
        // An empty store rolls up to the no-disks text.
        Assert.Equal("No disks.", new BlockDevicesStatusDataInfo(_store).ScannerStatus.Text);

        // One disk checked over 60 of its 100 LBAs, with no damage, gives a partial good summary.
        AddDisk(Read(0, 60));
        var partlyScanned = new BlockDevicesStatusDataInfo(_store).ScannerStatus;
        Assert.Equal((ScannerConditions.GoodPartial, "No problems found on any scanned disks."), (partlyScanned.Condition, partlyScanned.Text));

        // A second, fully readable disk keeps the same summary text.
        var (device, _, check) = AddDisk(Read(0, 100));
        var allGood = new BlockDevicesStatusDataInfo(_store);
        Assert.Equal("No problems found on any scanned disks.", allGood.ScannerStatus.Text);
        // A disk without volumes has no file-system status.
        Assert.Equal((VolumeConditions.NotAvailable, "No file systems scanned."), (allGood.VolumeStatus.Condition, allGood.VolumeStatus.Text));

        // Marking 0–10 of the second disk unreadable makes it the worst disk. A new roll-up is
        // built after each change, so these checks do not depend on change notifications.
        using (var change = check.Ranges.UsingChangeContext(synchronous: true))
            check.Ranges.Union(change, Read(0, 10, Unreadable));
        var rollUp = new BlockDevicesStatusDataInfo(_store);
        Assert.Equal(ScannerConditions.Bad, rollUp.ScannerStatus.Condition);
        Assert.StartsWith("A disk is experiencing the following:", rollUp.ScannerStatus.Text);
        Assert.Equal(device.GetPersistentKey(), rollUp.WorstScannerConditionDiskPersistentKey);

        // From here the roll-up must update itself: removing the disks has to raise
        // PropertyChanged, and the worst-disk key then falls back to null.
        var changed = new ConcurrentQueue<string>();
        rollUp.PropertyChanged += (_, e) => changed.Enqueue(e.PropertyName!);
        // ToArray takes a fixed copy before any disk is removed.
        foreach (var disk in _store.GetObjects<BlockDeviceInfo>(_controller).ToArray())
            _store.Remove(disk);
        Assert.True(SpinWait.SpinUntil(() => !changed.IsEmpty, 3000));
        Assert.Equal(("No disks.", null), (rollUp.ScannerStatus.Text, rollUp.WorstScannerConditionDiskPersistentKey));
    }

    [Fact]
    public void Disk_list_holds_the_disks_under_their_controller()
    {
        var (first, _, _) = AddDisk();
        var (second, _, _) = AddDisk();
        _store.Add(new BlockDeviceSettingsInfo { LocationCase = "B" }, first);
        _store.Add(new BlockDeviceSettingsInfo { LocationCase = "A" }, second);

        var list = new BlockDevicesDataInfo(_store);

        // The list keeps the order the disks were added in, while AllCases comes back as A then B,
        // not in that order.
        Assert.Equal([first, second], list.BlockDevices.Select(view => view.Item));
        Assert.Equal(["A", "B"], list.AllCases);
    }

    [Fact]
    public void Nvme_temperatures_show_in_celsius()
    {
        var identify = new byte[4096];
        // 343 K is written as the warning threshold and 310 K as the current temperature at offset
        // 1 of the health log.
        BitConverter.GetBytes((ushort)343).CopyTo(identify, 0x10A); // warning threshold, kelvin
        var (device, _, _) = AddDisk();
        device.NvmeControllerIdentifyData = identify;
        var log = new byte[512];
        BitConverter.GetBytes((ushort)310).CopyTo(log, 1);
        _store.Add(new NvmeHealthInfo { PersistentKeyValue = "nvme0", Data = log }, device);

        var view = new BlockDeviceDataInfo(_store, device);

        // Both values are shown in Celsius to one decimal: 310 − 273.15 = 36.85 shows as 36.9, and
        // 343 − 273.15 = 69.85 shows as 69.9, the first line of the maximum text.
        Assert.Equal("36.9˚C", view.TemperatureText);
        Assert.Equal("36.9", view.NvmeHealth.CurrentTemperatureText);
        Assert.StartsWith("Warning: 69.9\n", view.NvmeHealth.MaximumTemperatureText);
    }

    [Fact]
    public void Vendor_prefix_shows_the_registry_name()
    {
        var identify = new byte[4096];
        // These three identify-data bytes are looked up as an organizationally unique identifier.
        identify[0x49] = 0x38; identify[0x4A] = 0x25; identify[0x4B] = 0x00;
        var (device, _, _) = AddDisk();
        device.NvmeControllerIdentifyData = identify;

        var oui = new BlockDeviceDetailsDataInfo(_store, device).OrganizationallyUniqueIdentifier;

        // The title starts with the registry name on a line of its own, and the attribute status
        // is Yes.
        Assert.StartsWith("Samsung Electronics Co., Ltd., Memory Division\n", oui.Title);
        Assert.Equal(BlockDeviceDetailsDataInfo.DiskAttribute.Statuses.Yes, oui.Status);
    }
}
