/*
 * Checks the library's serialization extensions and value helpers one at a time, each as a round
 * trip or a fixed expected value. BSON must keep unsigned and ulong-backed enum values, JSON must
 * keep concrete types behind interface properties and fail on unknown type names, GuidV5 must
 * match a known hash, and the release channel comparer must give a fixed order.
 */
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Info;

namespace TeldeToCloud.Tests.ClientLibraryTests;

public class SerializationTests
{
    public enum Wide : ulong { Small = 1, Huge = ulong.MaxValue - 1 }

    public class Counters
    {
        public uint Count32 { get; set; }
        public ulong Count64 { get; set; }
        public ulong? Missing { get; set; }
        public Wide Flag { get; set; }
    }

    [Fact]
    public void Unsigned_values_beyond_the_signed_range_survive_bson()
    {
        // BSON stores only signed 32- and 64-bit integers; ulong.MaxValue is beyond long.MaxValue
        // and uint.MaxValue is beyond int.MaxValue, so these values test how the extensions carry
        // them.
        var sent = new Counters { Count32 = uint.MaxValue, Count64 = ulong.MaxValue, Flag = Wide.Huge };

        var received = sent.ToBsonBytes().FromBson<Counters>()!;

        Assert.Equal(uint.MaxValue, received.Count32);
        Assert.Equal(ulong.MaxValue, received.Count64);
        Assert.Null(received.Missing);
        Assert.Equal(Wide.Huge, received.Flag);
    }

    public interface IShape { }
    public class Square : IShape { public int Side { get; set; } }
    public class Drawing
    {
        public IShape? Shape { get; set; }
        public Type? Kind { get; set; }
    }

    [Fact]
    public void Json_keeps_concrete_types_behind_interfaces_and_type_values()
    {
        var json = new Drawing { Shape = new Square { Side = 3 }, Kind = typeof(Square) }.ToJson();

        var received = json.FromJson<Drawing>()!;

        Assert.Equal(3, Assert.IsType<Square>(received.Shape).Side);
        Assert.Equal(typeof(Square), received.Kind);
    }

    [Fact]
    public void Json_with_an_unknown_type_name_fails()
    {
        // Nested type names contain '+', so the JSON names SerializationTests+Square; replacing it
        // with a type that does not exist must make reading fail.
        var json = new Drawing { Kind = typeof(Square) }.ToJson().Replace("+Square", "+Circle");

        Assert.ThrowsAny<Newtonsoft.Json.JsonSerializationException>(() => json.FromJson<Drawing>());
    }

    [Fact]
    public void GuidV5_is_the_sha1_of_the_text_with_version_and_variant_bits()
    {
        // SHA-1("abc") = a9993e36 4706816a ba3e2571 7850c26c 9cd0d89d
        Assert.Equal(Guid.Parse("a9993e36-4706-516a-ba3e-25717850c26c"), new GuidV5("abc").Value);
        // The first 16 hash bytes are kept; 0x81 becomes 0x51 because byte 6 takes version 5 in
        // its top nibble, and 0xba already has the variant bits 10, so it stays.
        Assert.NotEqual(new GuidV5("abc").Value, new GuidV5("abd").Value);
        Assert.Throws<ArgumentException>(() => new GuidV5(""));
    }

    [Fact]
    public void Release_channels_sort_unknown_first_then_release_beta_dev()
    {
        var channels = new List<string> { "DEV", "x", "RELEASE", "BETA", "beta" };

        channels.Sort(UpdateSettingsInfo.ReleaseChannelComparer.Instance);

        // Names the comparer does not know sort first; lowercase "beta" is one of them along with
        // "x", so only the last three positions are checked.
        Assert.Equal(["RELEASE", "BETA", "DEV"], channels.Skip(2));
    }
}
