/*
 * Reads and writes primitive values for the packet formats. The ...At readers take a segment and a
 * ref offset relative to the segment start, read at Offset plus that position and advance it by
 * the bytes consumed, so a caller chains reads in wire order. The Write... methods append the same
 * encodings to a Stream. Numbers go through BitConverter and so use the host's byte order, and
 * each reader mirrors the writer of the same type, which lets composite values such as strings and
 * Regex round-trip.
 */
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace CyleNor.Extensions;

internal static class ParsingExtensions
{
    /// <summary>
    /// Tests whether size bytes starting at offset still fit in the segment: with Count 10 and
    /// offset 8, size 2 fits and size 3 does not. The fixed-size readers below do not check this
    /// themselves, so callers test first.
    /// </summary>
    public static bool HasMoreDataAt(this ArraySegment<byte> data, int offset, int size)
    {
        return (offset + size) <= data.Count;
    }

    /// <summary>
    /// Any nonzero byte reads as true; WriteBool only writes 0 or 1.
    /// </summary>
    public static bool ToBoolAt(this ArraySegment<byte> data, ref int offset)
    {
        return data.ToByteAt(ref offset) != 0;
    }

    public static Guid ToGuidAt(this ArraySegment<byte> data, ref int offset)
    {
        byte[] bytes = new byte[16];

        Buffer.BlockCopy(data.Array ?? throw new NullReferenceException("GUID data cannot be null."), data.Offset + offset, bytes, 0, 16);

        offset += 16;

        return new Guid(bytes);
    }

    public static byte ToByteAt(this ArraySegment<byte> data, ref int offset)
    {
        var result = data.Array[data.Offset + offset];
        offset++;

        return result;
    }

    public static ushort ToUInt16At(this ArraySegment<byte> data, ref int offset)
    {
        var result = BitConverter.ToUInt16(data.Array, data.Offset + offset);
        offset += 2;

        return result;
    }

    public static uint ToUInt32At(this ArraySegment<byte> data, ref int offset)
    {
        var result = BitConverter.ToUInt32(data.Array, data.Offset + offset);
        offset += 4;

        return result;
    }

    public static ulong ToUInt64At(this ArraySegment<byte> data, ref int offset)
    {
        var result = BitConverter.ToUInt64(data.Array, data.Offset + offset);
        offset += 8;

        return result;
    }

    public static short ToInt16At(this ArraySegment<byte> data, ref int offset)
    {
        var result = BitConverter.ToInt16(data.Array, data.Offset + offset);
        offset += 2;

        return result;
    }

    public static int ToInt32At(this ArraySegment<byte> data, ref int offset)
    {
        var result = BitConverter.ToInt32(data.Array, data.Offset + offset);
        offset += 4;

        return result;
    }

    public static long ToInt64At(this ArraySegment<byte> data, ref int offset)
    {
        var result = BitConverter.ToInt64(data.Array, data.Offset + offset);
        offset += 8;

        return result;
    }

    public static double ToDoubleAt(this ArraySegment<byte> data, ref int offset)
    {
        var result = BitConverter.ToDouble(data.Array, data.Offset + offset);
        offset += 8;

        return result;
    }

    /// <summary>
    /// Reinterprets 16 raw bytes as the in-memory layout of a decimal, the same bytes WriteDecimal
    /// stores.
    /// </summary>
    public static decimal ToDecimalAt(this ArraySegment<byte> data, ref int offset)
    {
        unsafe
        {
            decimal result;

            fixed (byte* p = &data.Array[data.Offset + offset])
            {
                result = *(decimal*)p;
            }

            offset += 16;

            return result;
        }
    }

    /// <summary>
    /// Reads a 2-byte length prefix followed by that many UTF-8 bytes. A zero length yields null,
    /// so an empty string and a null string written by WriteUInt16String read back the same. A
    /// prefix longer than the bytes left in the segment throws before decoding.
    /// </summary>
    public static string ToUInt16StringAt(this ArraySegment<byte> data, ref int offset)
    {
        ushort length = BitConverter.ToUInt16(data.Array, data.Offset + offset);
        offset += 2;

        if (length == 0)
            return null;

        if (length > data.Count - offset)
            throw new ArgumentOutOfRangeException(nameof(offset), "String length exceeds the available data.");

        string result = Encoding.UTF8.GetString(data.Array, data.Offset + offset, length);
        offset += length;

        return result;
    }

    public static string ToInt32StringAt(this ArraySegment<byte> data, ref int offset)
    {
        int length = BitConverter.ToInt32(data.Array, data.Offset + offset);
        offset += 4;

        if (length == 0)
            return null;

        // The 4-byte prefix is signed, so negative lengths are rejected as well as lengths past
        // the segment end.
        if (length < 0 || length > data.Count - offset)
            throw new ArgumentOutOfRangeException(nameof(offset), "String length exceeds the available data.");

        string result = Encoding.UTF8.GetString(data.Array, data.Offset + offset, length);
        offset += length;

        return result;
    }

    /// <summary>
    /// Inverse of WriteDateTime: reads the Int64 from DateTime.ToBinary, which keeps the Kind along
    /// with the ticks.
    /// </summary>
    public static DateTime ToDateTimeAt(this ArraySegment<byte> data, ref int offset)
    {
        return DateTime.FromBinary(data.ToInt64At(ref offset));
    }

    public static TimeSpan ToTimeSpanAt(this ArraySegment<byte> data, ref int offset)
    {
        return TimeSpan.FromTicks(data.ToInt64At(ref offset));
    }

    /// <summary>
    /// Fields must come in WriteRegEx order: the pattern as an Int32-prefixed string, the options
    /// as an Int32, then the match timeout in ticks.
    /// </summary>
    public static Regex ToRegExAt(this ArraySegment<byte> data, ref int offset)
    {
        var pattern = data.ToInt32StringAt(ref offset);
        var options = (RegexOptions)data.ToInt32At(ref offset);
        var matchTimeout = data.ToTimeSpanAt(ref offset);

        var result = new Regex(pattern, options, matchTimeout);

        return result;
    }

    /// <summary>
    /// Copies exactly destination.Length bytes. ArraySegment.Slice throws if that range runs past
    /// the segment, and the offset moves only after a successful copy.
    /// </summary>
    public static void CopyToSpanAt(this ArraySegment<byte> data, ref int offset, Span<byte> destination)
    {
        ((ReadOnlySpan<byte>)data.Slice(offset, destination.Length)).CopyTo(destination);
        offset += destination.Length;
    }

    /// <summary>
    /// Null is written as an empty string, that is, a 4-byte zero prefix with no payload.
    /// </summary>
    public static void WriteInt32String(this Stream stream, string text)
    {
        if (text is null)
            text = "";

        byte[] buffer = Encoding.UTF8.GetBytes(text);

        stream.Write(BitConverter.GetBytes(buffer.Length));
        stream.Write(buffer);
    }

    public static void WriteUInt16String(this Stream stream, string text)
    {
        if (text is null)
            text = "";

        byte[] buffer = Encoding.UTF8.GetBytes(text);

        // The limit counts encoded bytes, not characters: "héllo" has 5 characters but 6 UTF-8
        // bytes, so it is written as prefix 6 followed by 6 bytes.
        if (buffer.Length > ushort.MaxValue)
            throw new Exception("Text too long. Cannot exceed " + ushort.MaxValue + " encoded bytes.");

        stream.Write(BitConverter.GetBytes((ushort)buffer.Length));
        stream.Write(buffer);
    }

    public static void WriteBool(this Stream stream, bool value)
    {
        stream.WriteByte((byte)(value ? 1 : 0));
    }

    public static void WriteInt16(this Stream stream, short value)
    {
        stream.Write(BitConverter.GetBytes(value));
    }

    public static void WriteUInt16(this Stream stream, ushort value)
    {
        stream.Write(BitConverter.GetBytes(value));
    }

    public static void WriteInt32(this Stream stream, int value)
    {
        stream.Write(BitConverter.GetBytes(value));
    }

    public static void WriteUInt32(this Stream stream, uint value)
    {
        stream.Write(BitConverter.GetBytes(value));
    }

    public static void WriteInt64(this Stream stream, long value)
    {
        stream.Write(BitConverter.GetBytes(value));
    }

    public static void WriteUInt64(this Stream stream, ulong value)
    {
        stream.Write(BitConverter.GetBytes(value));
    }

    public static void WriteDouble(this Stream stream, double value)
    {
        stream.Write(BitConverter.GetBytes(value));
    }

    /// <summary>
    /// Stores the decimal's 16 in-memory bytes unchanged, for ToDecimalAt to read back.
    /// </summary>
    public static void WriteDecimal(this Stream stream, decimal value)
    {
        unsafe
        {
            byte[] bytes = new byte[16];
            fixed (byte* p = bytes)
            {
                *(decimal*)p = value;
            }
            stream.Write(bytes);
        }
    }

    public static void WriteDateTime(this Stream stream, DateTime value)
    {
        stream.WriteInt64(value.ToBinary());
    }

    public static void WriteTimeSpan(this Stream stream, TimeSpan value)
    {
        stream.WriteInt64(value.Ticks);
    }

    public static void WriteRegEx(this Stream stream, Regex value)
    {
        // Regex.ToString returns the pattern; the options enum is cast to Int32 and the timeout
        // goes out as ticks, matching ToRegExAt.
        stream.WriteInt32String(value.ToString());
        stream.WriteInt32((int)value.Options);
        stream.WriteTimeSpan(value.MatchTimeout);
    }

    public static void WriteGuid(this Stream stream, Guid value)
    {
        stream.Write(value.ToByteArray());
    }
}
