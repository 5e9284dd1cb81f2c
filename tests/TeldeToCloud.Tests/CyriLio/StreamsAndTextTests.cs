/*
 * Checks stream wrappers and byte and text helpers on in-memory data. StreamSegment exposes a
 * fixed window of a seekable base stream and closes the base only when it owns it. KeepOpenStream
 * and PassThroughStream differ in whether disposing closes the base, and DuplicatingStream writes
 * the same bytes to a base and its copies. The remaining tests cover copying, zero-filling and
 * pattern checks on streams and arrays, Base36 encoding and generation, and StringFingerprint
 * matching.
 */
using CyriLio.Extensions;
using CyriLio.IO;
using CyriLio.Util.Text;

namespace TeldeToCloud.Tests.CyriLio;

public class StreamsAndTextTests
{
    [Fact]
    public void StreamSegment_ReadsAndWritesOnlyItsWindow()
    {
        var baseStream = new MemoryStream(Enumerable.Range(0, 100).Select(i => (byte)i).ToArray());
        // The window starts at base offset 10 and is 20 bytes long, covering base bytes 10 to 29;
        // segment positions are relative to that start.
        using var segment = new StreamSegment(baseStream, 10, 20, ownsBaseStream: false);

        var buffer = new byte[50];
        segment.Position = 15;
        Assert.Equal(5, segment.Read(buffer, 0, 50)); // clamped at the segment end
        // Segment position 15 is base offset 25, and each base byte holds its own index, so the
        // first byte read is 25.
        Assert.Equal(25, buffer[0]);
        // At the window end a read returns 0, though the base still has 70 more bytes.
        Assert.Equal(0, segment.Read(buffer, 0, 1));

        // 20 back from the end of a 20-byte window is segment position 0, which maps to base
        // offset 10.
        segment.Seek(-20, SeekOrigin.End);
        segment.Write([0xFF], 0, 1);
        Assert.Equal(0xFF, baseStream.ToArray()[10]);
        // 21 bytes exceed the 20-byte window, so the write throws instead of clamping as reads do.
        Assert.Throws<IOException>(() => segment.Write(new byte[21], 0, 21));

        segment.Position = -1;
        // The negative position is taken by the setter but fails on the next read.
        Assert.Throws<IOException>(() => segment.Read(buffer, 0, 1));
    }

    [Fact]
    public void StreamSegment_ClosesBaseOnlyWhenOwned()
    {
        var kept = new MemoryStream(new byte[8]);
        new StreamSegment(kept, 0, 8, ownsBaseStream: false).Dispose();
        Assert.True(kept.CanRead);

        var owned = new MemoryStream(new byte[8]);
        // Without the ownsBaseStream argument the segment owns the base and disposes it.
        new StreamSegment(owned, 0, 8).Dispose();
        Assert.False(owned.CanRead);

        // The constructor requires a seekable base and throws IOException otherwise.
        Assert.Throws<IOException>(() => new StreamSegment(new NonSeekable(), 0, 1));
    }

    [Fact]
    public void KeepOpenStream_LeavesBaseOpen_PassThroughStreamClosesIt()
    {
        var baseStream = new MemoryStream();
        using (var keep = new KeepOpenStream(baseStream))
            keep.Write([1, 2, 3], 0, 3);
        Assert.Equal(new byte[] { 1, 2, 3 }, baseStream.ToArray());
        Assert.True(baseStream.CanWrite);

        // Unlike KeepOpenStream, PassThroughStream closes the base when disposed.
        new PassThroughStream(baseStream).Dispose();
        Assert.False(baseStream.CanWrite);
    }

    [Fact]
    public void DuplicatingStream_WritesEveryCopyAtTheBaseOffset()
    {
        var main = new MemoryStream();
        var copy = new MemoryStream();
        copy.Write(new byte[10], 0, 10); // copy is ahead of the base

        using (var dup = new DuplicatingStream(main, ownsStreamsToDuplicate: true, copy))
        {
            // Both streams get 7, 8 at offset 0, so each copy is written at the base's position,
            // not at its own position 10.
            dup.Write([7, 8], 0, 2);
        }

        Assert.Equal(new byte[] { 7, 8 }, main.ToArray()[..2]);
        Assert.Equal(new byte[] { 7, 8 }, copy.ToArray()[..2]);
        Assert.False(copy.CanWrite); // owned copies are disposed
        Assert.False(main.CanWrite);
    }

    [Fact]
    public void StreamExtensions_CopyToArrayZeroFillAndPatterns()
    {
        var source = new MemoryStream(Enumerable.Range(1, 10).Select(i => (byte)i).ToArray());
        var destination = new MemoryStream();
        // Only 7 of the 10 bytes are copied, and 7 is not a multiple of the 3-byte buffer, so the
        // last chunk is cut short.
        source.CopyTo(destination, bufferSize: 3, length: 7);
        Assert.Equal(new byte[] { 1, 2, 3, 4, 5, 6, 7 }, destination.ToArray());

        source.Position = 0;
        Assert.Equal(Enumerable.Range(1, 10).Select(i => (byte)i), StreamExtensions.ToArray(source)); // the extension, not MemoryStream's own
        Assert.Equal(0, source.Position); // put back after the read

        // copying more than the source holds stops at its end without error
        var shortCopy = new MemoryStream();
        new MemoryStream([1, 2]).CopyTo(shortCopy, 16, 100);
        Assert.Equal(2, shortCopy.Length);

        // The stream holds 10000 bytes of 0xAA with the position in the middle, so "from current
        // position" means the second half.
        var data = new MemoryStream(Enumerable.Repeat((byte)0xAA, 10000).ToArray()) { Position = 5000 };
        Assert.True(data.IsAll(0xAA, fromCurrentPosition: false));
        // Clears bytes 5000 to 9999 and puts the position back at 5000.
        data.ZeroFill(fromCurrentPosition: true);
        Assert.Equal(5000, data.Position);
        Assert.False(data.IsAllZeros(fromCurrentPosition: false));
        Assert.True(data.IsAllZeros(fromCurrentPosition: true));
        data.Position = data.Length;
        // At the end nothing is left to fill, which counts as an invalid argument.
        Assert.Throws<ArgumentException>(() => data.ZeroFill(fromCurrentPosition: true));
    }

    [Fact]
    public void BufferExtensions_FillAndTestRanges()
    {
        var buffer = new byte[300];
        Assert.True(buffer.IsAllZeros());
        buffer.Fill(100, 50, 0x5A);
        Assert.True(buffer.IsAll(100, 50, 0x5A));
        // Starting at 99 takes in byte 99, which is still zero.
        Assert.False(buffer.IsAll(99, 50, 0x5A));
        Assert.True(buffer.IsAllZeros(150, 150));
        Assert.Equal(0, buffer[150]);

        var segment = new ArraySegment<byte>(buffer, 100, 50);
        // Zero-filling the segment clears base bytes 100 to 149, the only non-zero bytes, so the
        // whole array is zero again.
        segment.ZeroFill();
        Assert.True(buffer.IsAllZeros());
        buffer.Fill(0xFF);
        Assert.True(buffer.IsAll(0xFF));
    }

    [Fact]
    public void Base36Converter_EncodesUnsignedLittleEndianAndGenerates()
    {
        // 36 is 1×36 + 0, so "10".
        Assert.Equal("10", Base36Converter.Encode([0x24]));
        // Bytes are read little-endian, so [0x00, 0x01] is 256 = 7×36 + 4.
        Assert.Equal("74", Base36Converter.Encode([0x00, 0x01])); // 256
        Assert.Equal("0", Base36Converter.Encode([0x00]));
        // Empty input gives null, unlike a single zero byte, which gives "0".
        Assert.Null(Base36Converter.Encode([]));
        // 1295 = 35×36 + 35, and digit 35 is Z in upper case.
        Assert.Equal("ZZ", Base36Converter.Encode(BitConverter.GetBytes((ushort)1295), Base36Converter.CaseTypes.Upper));

        var generated = Base36Converter.Generate(12);
        Assert.Equal(12, generated!.Length);
        Assert.All(generated, c => Assert.Contains(c, "0123456789abcdefghijklmnopqrstuvwxyz"));
        // Length 0 gives null, while a negative length throws.
        Assert.Null(Base36Converter.Generate(0));
        Assert.Throws<ArgumentOutOfRangeException>(() => Base36Converter.Generate(-1));
    }

    [Fact]
    public void StringFingerprint_MatchesOnlyTheSameText()
    {
        var fingerprint = StringFingerprint.FromString("device-serial");
        Assert.True(fingerprint.EqualsString("device-serial"));
        // Matching is case-sensitive and rejects a longer string with the same start.
        Assert.False(fingerprint.EqualsString("device-seriaL"));
        Assert.False(fingerprint.EqualsString("device-serial2"));
        Assert.Equal(StringFingerprint.FromString(null!), StringFingerprint.FromString(""));
        // The text form ends with -13, matching the 13 characters of "device-serial".
        Assert.EndsWith("-13", fingerprint.ToString());
    }

    /// <summary>
    /// A MemoryStream that reports CanSeek as false, to reach StreamSegment's seekability check.
    /// </summary>
    private sealed class NonSeekable : MemoryStream
    {
        public override bool CanSeek => false;
    }
}
