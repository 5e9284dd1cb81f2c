/*
 * Byte-array helpers for the packet code. FastEquals compares two byte ranges for equal length and
 * content: three overloads wrap plain arrays as whole-array segments and pass them to the
 * pointer-based segment version. ToGuid builds a Guid from 16 bytes inside a segment. The two
 * FromBson overloads use Newtonsoft.Json to deserialize a BSON slice of an array, either untyped
 * or into T.
 */
using System;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;

namespace CyleNor.Extensions;

public static class BytesExtensions
{
    public static bool FastEquals(this byte[] data1, byte[] data2)
    {
        return FastEquals(new ArraySegment<byte>(data1), new ArraySegment<byte>(data2));
    }

    public static bool FastEquals(this ArraySegment<byte> data1, byte[] data2)
    {
        return FastEquals(data1, new ArraySegment<byte>(data2));
    }

    public static bool FastEquals(this byte[] data1, ArraySegment<byte> data2)
    {
        return FastEquals(new ArraySegment<byte>(data1), data2);
    }

    /// <summary>
    /// Different lengths return false at once. Equal-length ranges, including two empty ones, are
    /// compared byte by byte from each segment's Offset, returning at the first difference.
    /// </summary>
    public unsafe static bool FastEquals(this ArraySegment<byte> data1, ArraySegment<byte> data2)
    {
        if (data1.Count != data2.Count)
            return false;

        fixed (byte* buffer1 = data1.Array)
        fixed (byte* buffer2 = data2.Array)
        {
            for (int ip = 0; ip < data1.Count; ip++)
            {
                var pb1 = buffer1 + data1.Offset + ip;
                var pb2 = buffer2 + data2.Offset + ip;

                if (*pb1 != *pb2)
                    return false;
            }
        }

        return true;
    }

    public static Guid ToGuid(this ArraySegment<byte> data, int offset = 0)
    {
        byte[] bytes = new byte[16];

        // Reads 16 bytes starting offset bytes past the segment start, in the order the
        // Guid(byte[]) constructor expects. Unlike ToGuidAt in ParsingExtensions, no position is
        // advanced.
        Buffer.BlockCopy(data.Array ?? throw new NullReferenceException("GUID data cannot be null."), data.Offset + offset, bytes, 0, 16);

        return new Guid(bytes);
    }

    public static object FromBson(this byte[] data, int offset = 0, int? length = null)
    {
        if (offset >= data.Length)
        {
            throw new ArgumentException("Offset cannot exceed data length.", nameof(offset));
        }

        // Offset must lie inside the array, so an empty array always throws. With no length the
        // slice runs to the end: 100 bytes at offset 10 gives 90.
        int length2 = length ?? data.Length - offset;

        if (offset + length2 > data.Length)
        {
            throw new ArgumentException("Length cannot exceed data length.", nameof(length));
        }

        using var ms = new MemoryStream(data, offset, length2, false);

        var reader = new BsonDataReader(ms);
        return new JsonSerializer().Deserialize(reader);
    }

    public static T FromBson<T>(this byte[] data, int offset = 0, int? length = null)
    {
        if (offset >= data.Length)
        {
            throw new ArgumentException("Offset cannot exceed data length.", nameof(offset));
        }

        int length2 = length ?? data.Length - offset;

        if (offset + length2 > data.Length)
        {
            throw new ArgumentException("Length cannot exceed data length.", nameof(length));
        }

        using var ms = new MemoryStream(data, offset, length2, false);

        var reader = new BsonDataReader(ms);
        return new JsonSerializer().Deserialize<T>(reader);
    }
}
