/*
 * Tests the disk record types beneath the views: range arithmetic on BlockDeviceRanges, the ratios
 * and dates derived from a check record, change events, two disks persisting across a store
 * reload, and how the service lifecycle maps to service states. Device, DeviceId and Check build
 * standalone records. Only the restart test puts them into a store, one backed by JSON files in a
 * temporary folder.
 */
#pragma warning disable CS0618 // IncursSeekPenalty is required although obsolete
using BelviRo.OmniStore;
using BelviRo.OmniStore.NodeStores;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges;
using TeldeTo.Cloud.Comm.Plumbing.Service.ActiveStates;
using static TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges.BlockDeviceRange.Conditions;

namespace TeldeToCloud.Tests.CommTests;

public class DiskInfoTests
{
    /// <summary>
    /// Defaults to a 512-byte block size; one ratio test passes 0 to cover a device with no block
    /// size.
    /// </summary>
    static BlockDeviceInfo Device(uint blockSize = 512) => new()
    {
        Id = "disk0", LogicalBlockSize = blockSize, IsCloudDrive = false, IsRemovable = false,
        PluggedInAt = TimeSpan.Zero, IncursSeekPenalty = true, BusType = default, UsbHardwareIds = new("1", "2", "3"),
    };

    static DeviceIdInfo DeviceId(ulong size) => new()
    {
        Size = size, Model = "m", SerialNumber = "s", Signature = "sig", FileSystemSignatures = [],
    };

    /// <summary>
    /// Applies the ranges in order within one synchronous change, so a later range overwrites the
    /// part of an earlier one that it covers.
    /// </summary>
    static BlockDeviceCheckInfo Check(params BlockDeviceRange[] ranges)
    {
        var check = new BlockDeviceCheckInfo();
        using (var change = check.Ranges.UsingChangeContext(synchronous: true))
            foreach (var range in ranges)
                check.Ranges.Union(change, range);
        return check;
    }

    [Fact]
    public void Union_overwrites_the_covered_part_and_merges_touching_ranges_checked_close_together()
    {
        // Starts from a single never-checked range 0–100.
        var ranges = new BlockDeviceRanges([new BlockDeviceRange(0, 100)]);
        var now = DateTime.UtcNow;

        // 40–60, checked now, and 60–100, checked five minutes later, touch and share a condition,
        // so they merge into one readable range 40–100; 0–40 stays never-checked.
        ranges.Union(new BlockDeviceRange(40, 20, Readable, checkedDate: now));
        ranges.Union(new BlockDeviceRange(60, 40, Readable, checkedDate: now.AddMinutes(5)));

        Assert.Equal([(0L, 40L, NeverChecked), (40L, 60L, Readable)],
            ranges.Values.Select(r => (r.Offset, r.Length, r.Condition)));
        // Cutting out 50–60 leaves readable 40–50 and 60–100, 50 LBAs in all, and 90 LBAs overall.
        ranges.Difference(new BlockDeviceRange(50, 10));
        Assert.Equal(50, ranges.OfCondition(Readable).Size);
        Assert.Equal(90, ranges.Size);

        // 90–100 checked two hours later is too far apart in time to merge, so it splits 60–100
        // into 60–90 and 90–100: with 0–40 and 40–50 that makes four ranges.
        ranges.Union(new BlockDeviceRange(90, 10, Readable, checkedDate: now.AddHours(2)));
        Assert.Equal(4, ranges.Count);
    }

    [Fact]
    public void Check_ratios_count_lbas_against_the_device_size()
    {
        var day = new DateTime(2025, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        // After the overwrites the check holds 0–50 readable, 50–60 unreadable, 60–70 readable
        // three days later and 70–100 never checked.
        var check = Check(new BlockDeviceRange(0, 100), new BlockDeviceRange(0, 50, Readable, checkedDate: day),
            new BlockDeviceRange(50, 10, Unreadable), new BlockDeviceRange(60, 10, Readable, checkedDate: day.AddDays(3)));

        // 100 LBAs of 512 bytes; 60 readable, 70 checked.
        Assert.Equal(0.6f, check.HealthyRatio(Device(), DeviceId(51200)), 3);
        Assert.Equal(0.7f, check.CheckedRatio(Device(), DeviceId(51200)), 3);
        // The unreadable 50–60 range makes the check unhealthy. The oldest readable date is that
        // of 0–50, not the later one of 60–70.
        Assert.True(check.IsUnhealthy());
        Assert.Equal(day, check.OldestReadableUtc());
    }

    [Fact]
    public void Check_ratios_without_a_size_and_dates_without_reads()
    {
        // A check holding only a readable 0–10 range, with no base range.
        var check = Check(new BlockDeviceRange(0, 10, Readable));

        // A zero block size yields a healthy ratio of 1, and a zero device size yields a checked
        // ratio of 0.
        Assert.Equal(1f, check.HealthyRatio(Device(0), DeviceId(5120)));
        Assert.Equal(0f, check.CheckedRatio(Device(), DeviceId(0)));
        Assert.False(check.IsUnhealthy());
        // An empty check has no readable date and reports DateTime.MaxValue.
        Assert.Equal(DateTime.MaxValue, Check().OldestReadableUtc());
    }

    [Fact]
    public void Range_change_is_a_change_of_the_check_info()
    {
        var check = Check();
        var changeId = check.ChangeId;
        int changes = 0;
        check.Changed += _ => changes++;

        using (var change = check.Ranges.UsingChangeContext(synchronous: true))
            check.Ranges.Union(change, new BlockDeviceRange(0, 8, Unreadable));

        // A change to the ranges counts as exactly one change of the check: Changed fires once and
        // ChangeId moves on.
        Assert.Equal(1, changes);
        Assert.NotEqual(changeId, check.ChangeId);
    }

    [Fact]
    public void Two_disks_keep_their_records_across_a_restart()
    {
        var folder = Directory.CreateTempSubdirectory("comm");
        try
        {
            // The store writes persistent records as JSON files in the temporary folder; a second
            // store opened on the same folder reads them back.
            var store = Store.Create(true, false, new JsonNodeStore(folder));
            var controller = new ControllerInfo { Id = "controller0", Name = "SATA" };
            store.AddPersistent(controller);
            var metricsIds = new Dictionary<string, string>();
            // The two devices share their Id and device-id fields; the location case is what tells
            // them apart after the reload.
            foreach (var (lbas, locationCase) in new[] { (10L, "A"), (20L, "B") })
            {
                var device = Device();
                device.UpdateDeviceKey(store, DeviceId(51200), Guid.NewGuid());
                store.AddPersistent(device, controller);
                store.AddPersistent(Check(new BlockDeviceRange(0, lbas, Readable)), device);
                store.AddPersistent(new BlockDeviceSettingsInfo { LocationCase = locationCase }, device);
                store.AddPersistent(new MetricsInfo(), device);
                // The metrics object id is recorded before the restart so it can be compared with
                // the one read back.
                metricsIds[locationCase] = new BlockDeviceDataInfo(store, device).MetricsCloudObjectId;
            }
            // One file for the controller plus four records for each of two disks makes nine. The
            // wait allows for the files appearing after AddPersistent returns.
            Assert.True(SpinWait.SpinUntil(() => folder.GetFiles().Length == 9, 5000));

            var reloaded = Store.Create(true, false, new JsonNodeStore(folder));

            // IncludeWithParents lets the query find the devices nested under the controller; each
            // device is keyed by its location case.
            var disks = reloaded.GetObjects<BlockDeviceInfo>(IncludeWithParents: true)
                .ToDictionary(device => reloaded.GetFirstObject<BlockDeviceSettingsInfo>(device).LocationCase!);
            Assert.Equal(10, reloaded.GetFirstObject<BlockDeviceCheckInfo>(disks["A"]).Ranges.Size);
            Assert.Equal(20, reloaded.GetFirstObject<BlockDeviceCheckInfo>(disks["B"]).Ranges.Size);
            Assert.Equal(metricsIds, disks.ToDictionary(disk => disk.Key, disk => new BlockDeviceDataInfo(reloaded, disk.Value).MetricsCloudObjectId));
            // Each disk's metrics id survives the reload, and the two disks have different ids.
            Assert.NotEqual(metricsIds["A"], metricsIds["B"]);
        }
        finally
        {
            // The folder is deleted even when an assertion fails.
            folder.Delete(true);
        }
    }

    [Fact]
    public void Service_state_follows_the_lifecycle()
    {
        var lifecycle = new ServiceLifecycleActiveState();
        var service = new ServiceDataInfo(lifecycle);

        // Initializing maps to Starting, NotRunning with an exception maps to ErrorStarting with
        // that exception's message, and Running maps to Running.
        lifecycle.SetState(ServiceLifecycleActiveState.ServiceLifecycleStates.Initializing);
        Assert.Equal(ServiceDataInfo.ServiceStates.Starting, service.ServiceState);
        lifecycle.SetState(ServiceLifecycleActiveState.ServiceLifecycleStates.NotRunning, new InvalidOperationException("no disk access"));
        Assert.Equal(ServiceDataInfo.ServiceStates.ErrorStarting, service.ServiceState);
        Assert.Equal("no disk access", service.ServiceStartError);
        lifecycle.SetState(ServiceLifecycleActiveState.ServiceLifecycleStates.Running);
        Assert.Equal(ServiceDataInfo.ServiceStates.Running, service.ServiceState);
    }

    [Fact]
    public async Task Active_states_are_active_only_when_every_condition_is()
    {
        var first = new ServiceLifecycleActiveState();
        var second = new ServiceLifecycleActiveState();
        var states = new ActiveStates(first, second);

        first.SetState(ServiceLifecycleActiveState.ServiceLifecycleStates.Running);
        // With only one of the two states running, the combined state is given time to settle and
        // must still be inactive.
        await Task.Delay(600);
        Assert.False(states.IsActive);

        second.SetState(ServiceLifecycleActiveState.ServiceLifecycleStates.Running);
        // Polls for up to 4 seconds (40 × 100 ms) after both states are running.
        for (int i = 0; i < 40 && !states.IsActive; i++)
            await Task.Delay(100);
        Assert.True(states.IsActive);
    }
}
