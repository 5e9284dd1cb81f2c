using System.Diagnostics;
using System.Runtime.Versioning;

namespace CyriLio.Extensions;

/// <summary>
/// Extension methods for <see cref="Stream"/> to support additional data manipulation operations.
/// </summary>
public static class StreamExtensions
{
    /// <summary>
    /// Advanced options for copying data between streams using <see cref="StreamExtensions"/>.CopyTo methods.
    /// </summary>
    public class AdvancedCopyToOptions
    {
        /// <summary>
        /// If specified and positive, the calculated buffer size will align down to a multiple of this value,
        /// and will never be smaller than this value.
        /// </summary>
        public int? BufferAlignment { get; set; }
    }

    /// <summary>
    /// A shared source of 4096 zero bytes for ZeroFill; it is only ever read.
    /// </summary>
    private static readonly byte[] zeros;

    static StreamExtensions()
    {
        zeros = new byte[4096];
    }

    /// <summary>
    /// Converts a stream to a byte array.
    /// </summary>
    /// <param name="stream">The stream to convert.</param>
    /// <returns>A byte array representing the stream contents.</returns>
    public static byte[] ToArray(this Stream stream)
    {
        if (stream.CanSeek)
        {
            byte[] data = new byte[stream.Length];
            long position = stream.Position;
            stream.Position = 0;
            int total = 0, read;
            while (total < data.Length && (read = stream.Read(data, total, data.Length - total)) > 0)
                total += read;
            // The position is restored so the seekable path leaves the stream where it found it.
            stream.Position = position;
            return data;
        }
        else
        {
            // For a non-seekable stream, the copy takes everything from the current position to
            // the end and consumes it.
            MemoryStream memoryStream = new MemoryStream();
            stream.CopyTo(memoryStream);
            return memoryStream.ToArray();
        }
    }

    /// <summary>
    /// Copies data from one stream to another stream.
    /// </summary>
    /// <param name="source">The source stream to read data from.</param>
    /// <param name="destination">The destination stream to write data to.</param>
    /// <param name="bufferSize">The size of the buffer to use for copying data.</param>
    /// <param name="length">The length of the data to copy.</param>
    public static void CopyTo(this Stream source, Stream destination, int bufferSize, long length)
    {
        byte[] buffer = new byte[bufferSize];

        long remaining = length;

        while (remaining > 0)
        {
            // Math.Min keeps the final read from going past length; the cast is safe because the
            // result never exceeds buffer.Length.
            int bytesRead = source.Read(buffer, 0, (int)Math.Min(remaining, buffer.Length));
            destination.Write(buffer, 0, bytesRead);
            remaining -= bytesRead;

            // If the source ends early, fewer than length bytes are copied and no error is raised.
            if (bytesRead == 0)
            {
                break; // Source stream exhausted prematurely
            }
        }
    }

    /// <summary>
    /// Copies data from one stream to another stream with advanced options for buffer size adjustment and performance
    /// optimization.
    /// </summary>
    /// <param name="source">The source stream to read data from.</param>
    /// <param name="destination">The destination stream to write data to.</param>
    /// <param name="initialBufferSize">The initial buffer size to use.</param>
    /// <param name="maximumBufferSize">The maximum buffer size to use.</param>
    /// <param name="desiredTimeForIo">The desired time for I/O operations.</param>
    /// <param name="length">The length of the data to copy.</param>
    /// <param name="advancedOptions">The advanced options for the copy operation.</param>
    /// <remarks>
    /// This method attempts to adjust the buffer size to keep reading and writing each block within the desired
    /// <see cref="TimeSpan"/>. The buffer size will grow larger in size if I/O is faster, and smaller if I/O is slower. <br />
    /// The buffer size will never be higher than <paramref name="maximumBufferSize"/>.
    /// </remarks>
    public static void CopyTo(this Stream source, Stream destination, int initialBufferSize, int maximumBufferSize, TimeSpan desiredTimeForIo, long length, AdvancedCopyToOptions? advancedOptions = null)
    {
        // The buffer is allocated once at maximum size, and nextBufferSize only selects how much
        // of it is used. initialBufferSize must not exceed maximumBufferSize, or Read rejects the
        // count.
        byte[] buffer = new byte[maximumBufferSize];

        long remaining = length;
        var nextBufferSize = initialBufferSize;
        while (remaining > 0)
        {
            Stopwatch readWatch = Stopwatch.StartNew();
            int bytesRead = source.Read(buffer, 0, (int)Math.Min(remaining, nextBufferSize));
            readWatch.Stop();

            Stopwatch writeWatch = Stopwatch.StartNew();
            destination.Write(buffer, 0, bytesRead);
            writeWatch.Stop();

            remaining -= bytesRead;

            if (bytesRead == 0)
            {
                break; // End of the source stream
            }

            var systemProcessingTimeTick = readWatch.ElapsedTicks;
            var ioProcessingTimeTicks = writeWatch.ElapsedTicks;
            // The slower of the read and the write drives the resize.
            var ioTime = systemProcessingTimeTick > ioProcessingTimeTicks ? readWatch : writeWatch;

            var calculatedBufferSize = CalculateCopyToBufferSize(nextBufferSize, ioTime, desiredTimeForIo, advancedOptions?.BufferAlignment);
            // A null result keeps the current size; every applied size is capped at
            // maximumBufferSize.
            if (calculatedBufferSize.HasValue)
                nextBufferSize = Math.Min(calculatedBufferSize.Value, maximumBufferSize);
        }
    }

    /// <summary>
    /// Copies data from one stream to another indefinitely until the end of the source stream is reached.<br />
    /// Use this method when the length of the source stream is unknown.
    /// </summary>
    /// <param name="source">The source stream to read data from.</param>
    /// <param name="destination">The destination stream to write data to.</param>
    /// <param name="initialBufferSize">The initial buffer size to use.</param>
    /// <param name="maximumBufferSize">The maximum buffer size to use.</param>
    /// <param name="desiredTimeForIo">The desired time for I/O operations.</param>
    /// <param name="advancedOptions">The advanced options for the copy operation.</param>
    /// <remarks>
    /// This method attempts to adjust the buffer size to keep reading and writing each block within the desired
    /// <see cref="TimeSpan"/>. The buffer size will grow larger in size if I/O is faster, and smaller if I/O is slower. <br />
    /// The buffer size will never be higher than <paramref name="maximumBufferSize"/>.
    /// </remarks>
    public static void CopyTo(this Stream source, Stream destination, int initialBufferSize,
        int maximumBufferSize, TimeSpan desiredTimeForIo, AdvancedCopyToOptions? advancedOptions = null)
    {
        byte[] buffer = new byte[maximumBufferSize];

        var nextBufferSize = initialBufferSize;
        while (true)
        {
            Stopwatch readWatch = Stopwatch.StartNew();
            // With no length bound, the loop stops only on a zero-byte read.
            int bytesRead = source.Read(buffer, 0, nextBufferSize);
            readWatch.Stop();

            Stopwatch writeWatch = Stopwatch.StartNew();
            destination.Write(buffer, 0, bytesRead);
            writeWatch.Stop();

            if (bytesRead == 0)
            {
                break; // End of the source stream
            }

            var systemProcessingTimeTick = readWatch.ElapsedTicks;
            var ioProcessingTimeTicks = writeWatch.ElapsedTicks;
            var ioTime = systemProcessingTimeTick > ioProcessingTimeTicks ? readWatch : writeWatch;

            var calculatedBufferSize = CalculateCopyToBufferSize(nextBufferSize, ioTime, desiredTimeForIo, advancedOptions?.BufferAlignment);
            if (calculatedBufferSize.HasValue)
                nextBufferSize = Math.Min(calculatedBufferSize.Value, maximumBufferSize);
        }
    }

    private static int? CalculateCopyToBufferSize(int currentBufferSize, Stopwatch ioTime, TimeSpan desiredIoTime, int? bufferAlignment)
    {
        // A ratio above 1 means the block finished faster than desired, so the buffer grows. For
        // example, a desired 100 ms against 25 ms taken gives a ratio of 4.
        var ratio = desiredIoTime.TotalMilliseconds / ioTime.Elapsed.TotalMilliseconds;

        // NaN results from 0/0, when both the desired and the measured time are zero; the size is
        // then left unchanged.
        if (double.IsNaN(ratio))
            return null;

        // Positive infinity comes from a positive desired time and a zero measurement. The caller
        // then caps the size at maximumBufferSize.
        if (double.IsPositiveInfinity(ratio))
            return AlignBuffer(int.MaxValue, bufferAlignment);

        if (double.IsNegativeInfinity(ratio))
            return bufferAlignment ?? 1;

        double newSizeDouble = currentBufferSize * ratio;
        if (double.IsNaN(newSizeDouble))
            return null;

        // Clamping before the int cast keeps the cast in range; a negative ratio ends up at 1.
        if (newSizeDouble < 1)
            newSizeDouble = 1;

        if (newSizeDouble > int.MaxValue)
            newSizeDouble = int.MaxValue;

        int newBufferSize = (int)newSizeDouble;

        // The size moves only halfway toward the target. For example, 65536 with ratio 4 targets
        // 262144, so the next size is 163840; with ratio 0.5 it targets 32768, so the next size is
        // 49152.
        if (newBufferSize > currentBufferSize)
        {
            // Adding half the difference keeps the sum within int range, since the target is at
            // most int.MaxValue.
            return AlignBuffer(currentBufferSize + (newBufferSize - currentBufferSize) / 2, bufferAlignment);
        }
        else
        {
            return AlignBuffer(currentBufferSize - (currentBufferSize - newBufferSize) / 2, bufferAlignment);
        }
    }

    private static int AlignBuffer(int size, int? alignment)
    {
        if (alignment == null || alignment <= 0)
            return size;

        // Sizes below the alignment round up to it, and larger sizes round down. For example, with
        // an alignment of 4096, 100 becomes 4096 and 10000 becomes 8192.
        if (size < alignment)
            return alignment.Value;

        int remainder = size % alignment.Value;
        return size - remainder;
    }

    /// <summary>
    /// Fills the stream with zeros up to its end.
    /// </summary>
    /// <param name="buffer">The stream to Fill.</param>
    /// <param name="fromCurrentPosition">If true, start filling from the current position; otherwise from offset 0.</param>
    /// <remarks>
    /// This method writes zeros up to the end of the stream and restores the original position afterwards.
    /// </remarks>
    public static void ZeroFill(this Stream buffer, bool fromCurrentPosition)
    {
        // From the current position at the end of the stream this throws. From offset 0 on an
        // empty stream, nothing is written.
        if (fromCurrentPosition && !(buffer.Position < buffer.Length))
            throw new ArgumentException("Stream does not contain any additional space.");

        // The position is saved first so the finally block can restore it even if a Write throws.
        var currentPosition = buffer.Position;
        if (!fromCurrentPosition)
            buffer.Position = 0;
        try
        {
            // Only existing bytes are overwritten and the length never grows. For example, a
            // length of 10000 from offset 0 is written as 4096, 4096 and 1808 bytes.
            while (buffer.Position < buffer.Length)
            {
                int bytesRemaining = zeros.Length;
                if (buffer.Position + bytesRemaining > buffer.Length)
                    bytesRemaining = (int)(buffer.Length - buffer.Position);

                buffer.Write(zeros, 0, bytesRemaining);
            }
        }
        finally
        {
            // Restore the position
            buffer.Position = currentPosition;
        }
    }

    /// <summary>
    /// Checks whether all bytes in the stream are the specified pattern.<br/>
    /// The check resets the position to the starting position of the stream once finished.
    /// </summary>
    /// <param name="buffer">The stream to check.</param>
    /// <param name="pattern">The pattern to check against.</param>
    /// <param name="fromCurrentPosition">If true, start checking from the current position of the stream; otherwise from offset 0.</param>
    /// <returns>True if all bytes are the pattern; otherwise, false.</returns>
    public static bool IsAll(this Stream buffer, byte pattern, bool fromCurrentPosition)
    {
        // Position and Length are used, so the stream must be seekable.
        if (fromCurrentPosition && !(buffer.Position < buffer.Length))
            throw new ArgumentException("Stream does not contain any additional data.");

        var currentPosition = buffer.Position;

        if (!fromCurrentPosition)
            buffer.Position = 0;
        try
        {
            var bytes = new byte[4096];
            while (true)
            {
                // Read may return fewer bytes than requested, so only the bytes actually read are
                // checked.
                var read = buffer.Read(bytes, 0, bytes.Length);
                if (read == 0)
                    return true;

                if (!bytes.IsAll(0, (ulong)read, pattern))
                    return false;
            }
        }
        finally
        {
            // Restore the position
            buffer.Position = currentPosition;
        }
    }

    /// <summary>
    /// Checks whether all bytes in the stream are zero.<br/>
    /// The check resets the position to the starting position of the stream once finished.
    /// </summary>
    /// <param name="buffer">The stream to check.</param>
    /// <param name="fromCurrentPosition">If true, start checking from the current position of the stream; otherwise from offset 0.</param>
    public static bool IsAllZeros(this Stream buffer, bool fromCurrentPosition)
    {
        if (fromCurrentPosition && !(buffer.Position < buffer.Length))
            throw new ArgumentException("Stream does not contain any additional data.");

        var currentPosition = buffer.Position;

        if (!fromCurrentPosition)
            buffer.Position = 0;
        try
        {
            var bytes = new byte[4096];
            while (true)
            {
                var read = buffer.Read(bytes, 0, bytes.Length);
                if (read == 0)
                    return true;

                // Only the first read bytes are checked; the rest of the array may still hold data
                // from an earlier pass.
                if (!bytes.IsAllZeros(0, (ulong)read))
                    return false;
            }
        }
        finally
        {
            // Restore the position
            buffer.Position = currentPosition;
        }
    }
}
