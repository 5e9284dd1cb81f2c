/*
 * Shows how the Binder mirrors objects into dictionaries that stand in for targets. A target is
 * spawned for each mapped object and for each child object or list item. Properties are copied
 * through registered converters where a type matches, and later PropertyChanged events are pushed
 * into the target until the object binder is disposed. The second test covers a binder that only
 * fills keys the target already has, and sources that produce no dictionary target.
 */
using System.ComponentModel;
using CyriLio.Util.DataInfoBinder;
using CyriLio.Util.DataInfoBinder.Attributes;
using Converters = CyriLio.Util.DataInfoBinder.Converters;

namespace TeldeToCloud.Tests.CyriLio;

public class DataInfoBinderTests
{
    public class Disk : INotifyPropertyChanged
    {
        private int _temperature = 30;
        public string Model { get; set; } = "TEST DISK";
        public int Temperature
        {
            get => _temperature;
            // Only Temperature raises PropertyChanged, so it is the only property whose later
            // changes can reach the target.
            set { _temperature = value; PropertyChanged?.Invoke(this, new(nameof(Temperature))); }
        }
        public DateTime Seen { get; set; } = new(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc);
        public IEnumerable<ushort> Sectors { get; set; } = [1, 26];
        /// <summary>
        /// NotDataInfoBindable keeps Secret out of every target.
        /// </summary>
        [NotDataInfoBindable] public string Secret { get; set; } = "hidden";
        public Partition Main { get; set; } = new() { Label = "root" };
        public List<Partition> Partitions { get; set; } = [new() { Label = "a" }, new() { Label = "b" }];
        public event PropertyChangedEventHandler? PropertyChanged;
    }

    public class Partition
    {
        public string Label { get; set; } = "";
    }

    private sealed class IsoDate : Converters.Converter<DateTime, string>
    {
        public override string Convert(DateTime value) => value.ToString("O");
    }

    private sealed class Hex : Converters.Converter<ushort, string>
    {
        public override string Convert(ushort value) => $"0x{value:X}";
    }

    private static (Binder binder, List<(Dictionary<string, object> target, Binder.SpawnContext context)> spawned) NewBinder()
    {
        var spawned = new List<(Dictionary<string, object>, Binder.SpawnContext)>();
        var binder = new Binder();
        // Every target spawned for Disk or Partition is recorded with its context, in the order
        // created, so the tests can inspect children and their parent binder.
        Func<Binder.SpawnContext, object?> spawn = ctx => { var d = new Dictionary<string, object>(); spawned.Add((d, ctx)); return d; };
        binder.MapType<Disk>(spawn);
        binder.MapType<Partition>(spawn);
        binder.AddConverter(new IsoDate());
        binder.AddConverter(new Hex());
        return (binder, spawned);
    }

    [Fact]
    public async Task Binder_CopiesPropertiesChildrenAndChanges()
    {
        var (binder, spawned) = NewBinder();
        var disk = new Disk();
        Assert.True(binder.TryBind(disk, null, out var objectBinder));
        var target = (IDictionary<string, object>)objectBinder!.Target;

        Assert.Equal("TEST DISK", target["Model"]);
        Assert.Equal(30, target["Temperature"]);
        Assert.Equal("2026-01-02T03:04:05.0000000Z", target["Seen"]);
        // The IEnumerable<ushort> is converted item by item with Hex: 26 becomes "0x1A".
        Assert.Equal(new object[] { "0x1", "0x1A" }, target["Sectors"]);
        Assert.False(target.ContainsKey("Secret"));

        // the child object and each list item get their own bound target
        var children = spawned.Skip(1).ToList();
        Assert.Equal(["root", "a", "b"], children.Select(c => c.target["Label"]));
        Assert.All(children, c => Assert.Same(objectBinder, c.context.ParentBinder));

        disk.Temperature = 41;
        // The change is applied asynchronously, so the test polls for up to 100 × 20 ms.
        for (int i = 0; i < 100 && (int)target["Temperature"] != 41; i++)
            await Task.Delay(20);
        Assert.Equal(41, target["Temperature"]);

        objectBinder.Dispose();
        disk.Temperature = 50;
        // After Dispose, no change should arrive, even after this 400 ms wait.
        await Task.Delay(400);
        Assert.Equal(41, target["Temperature"]);
    }

    [Fact]
    public void Binder_BindExistingOnlyAndUnmappedSources()
    {
        // With BindExistingOnly only keys already in the target are written, so "old" is
        // overwritten and no other property is added.
        var strictBinder = new Binder(ctx => ctx.Source is Disk ? new Dictionary<string, object> { ["Model"] = "old" } : null) { BindExistingOnly = true };
        Assert.True(strictBinder.TryBind(new Disk(), null, out var ob));
        var target = (IDictionary<string, object>)ob!.Target;
        Assert.Equal("TEST DISK", target["Model"]);
        Assert.Single(target);

        // BindAllPropertiesOn<Disk> removes that restriction for Disk, so Temperature is now
        // copied as well.
        strictBinder.BindAllPropertiesOn<Disk>();
        Assert.True(strictBinder.TryBind(new Disk(), null, out ob));
        Assert.Equal(30, ((IDictionary<string, object>)ob!.Target)["Temperature"]);

        Assert.False(new Binder().TryBind(new Disk(), null, out var none));
        Assert.Null(none);
        // The spawner returns a plain object instead of a dictionary, so binding fails.
        Assert.False(new Binder(_ => new object()).TryBind(new Disk(), null, out _)); // not a dictionary target
    }
}
