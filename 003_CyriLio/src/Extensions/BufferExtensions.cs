using System.Runtime.Versioning;

namespace CyriLio.Extensions;

/// <summary>
/// Provides extension methods for working with <see cref="ArraySegment{T}"/> and <see cref="byte[]"/>.
/// </summary>
public static class BufferExtensions
{
    /// <summary>
    /// A shared, read-only block of 4096 zero bytes that every IsAllZeros call compares against;
    /// writing to it would corrupt all later checks.
    /// </summary>
    private static readonly byte[] zeros;

    static BufferExtensions()
    {
        zeros = new byte[4096];
    }

    /// <summary>
    /// Zero-fills the contents of the specified <see cref="ArraySegment{T}"/>.
    /// </summary>
    /// <param name="buffer">The buffer to zero-fill.</param>
    /// <remarks>
    /// This method fills the buffer with zeros. On Windows platforms, it attempts to use a memset-based
    /// Zero-fill approach. On non-Windows platforms, it uses a fallback method.
    /// </remarks>
    [SupportedOSPlatform("windows")]
    public static void ZeroFill(this ArraySegment<byte> buffer)
    {
        // Offset and Count are widened to ulong. For a segment built over an array they are never
        // negative.
        Fill(buffer.Array, (ulong)buffer.Offset, (ulong)buffer.Count, 0);
    }

    /// <summary>
    /// Fills the contents of the specified <see cref="ArraySegment{T}"/> with a specified byte value.
    /// </summary>
    /// <param name="buffer">The buffer to Fill.</param>
    /// <param name="value">The byte value to fill the buffer with.</param>
    /// <remarks>
    /// This method fills the buffer with the specified byte value. On Windows platforms, it attempts to use
    /// a memset-based Fill approach. On non-Windows platforms, it uses a fallback method.
    /// </remarks>
    [SupportedOSPlatform("windows")]
    public static void Fill(this ArraySegment<byte> buffer, byte value)
    {
        Fill(buffer.Array, (ulong)buffer.Offset, (ulong)buffer.Count, value);
    }

    /// <summary>
    /// Zero-fills the contents of the specified byte array.
    /// </summary>
    /// <param name="buffer">The byte array to zero-fill.</param>
    /// <remarks>
    /// This method fills the byte array with zeros. On Windows platforms, it attempts to use a memset-based
    /// Zero-fill approach. On non-Windows platforms, it uses a fallback method.
    /// </remarks>
    [SupportedOSPlatform("windows")]
    public static void ZeroFill(this byte[] buffer)
    {
        Fill(buffer, 0, (ulong)buffer.Length, 0);
    }

    /// <summary>
    /// Fills the contents of the specified byte array with a specified byte value.
    /// </summary>
    /// <param name="buffer">The byte array to Fill.</param>
    /// <param name="value">The byte value to fill the array with.</param>
    /// <remarks>
    /// This method fills the byte array with the specified byte value. On Windows platforms, it attempts to use
    /// a memset-based Fill approach. On non-Windows platforms, it uses a fallback method.
    /// </remarks>
    [SupportedOSPlatform("windows")]
    public static void Fill(this byte[] buffer, byte value)
    {
        Fill(buffer, 0, (ulong)buffer.Length, value);
    }

    /// <summary>
    /// Fills the contents of the specified byte array starting from the specified offset with a specified byte value.
    /// </summary>
    /// <param name="buffer">The byte array to Fill.</param>
    /// <param name="offset">The offset within the byte array to start filling from.</param>
    /// <param name="length">The number of bytes to Fill.</param>
    /// <param name="value">The byte value to fill the array with.</param>
    /// <remarks>
    /// This method fills the byte array with the specified byte value starting from the specified offset.
    /// On Windows platforms, it attempts to use a memset-based Fill approach. On non-Windows platforms, it uses
    /// a fallback method.
    /// </remarks>
    [SupportedOSPlatform("windows")]
    public static unsafe void Fill(this byte[] buffer, ulong offset, ulong length, byte value)
    {
        // fixed pins the array so the GC cannot move it while native code writes through the
        // pointer. Offset and length are not checked against the array here, so the caller must
        // keep offset + length within the array.
        fixed (byte* ptr = buffer)
            Fill(ptr, offset, length, value);
    }

    /// <summary>
    /// Fills the contents of the specified byte array starting from the specified offset with a specified byte value.
    /// </summary>
    /// <param name="buffer">The byte array to Fill.</param>
    /// <param name="offset">The offset within the byte array to start filling from.</param>
    /// <param name="length">The number of bytes to Fill.</param>
    /// <param name="value">The byte value to fill the array with.</param>
    /// <remarks>
    /// This method fills the byte array with the specified byte value starting from the specified offset.
    /// On Windows platforms, it attempts to use a memset-based Fill approach. On non-Windows platforms, it uses
    /// a fallback method.
    /// </remarks>
    [SupportedOSPlatform("windows")]
    public static unsafe void Fill(byte* buffer, ulong offset, ulong length, byte value)
    {
        // Plain pointer arithmetic with no bounds check. Both branches below write exactly length
        // bytes from this point, and a length of zero writes nothing.
        byte* ptr = buffer + offset;

        if (OperatingSystem.IsWindows())
        {
            // Fast approach with memset
            Crt.memset((void*)ptr, value, (uint)length);
        }
        else
        {
            // Slow approach by looping
            for (uint i = 0; i < length; i++)
            {
                ptr[i] = value;
            }
        }
    }

    /// <summary>
    /// Checks whether all bytes of the specified <see cref="ArraySegment{T}"/> are zero.
    /// </summary>
    /// <param name="buffer">The buffer to check.</param>
    /// <returns>True if all bytes are zero; otherwise, false.</returns>
    public static bool IsAllZeros(this ArraySegment<byte> buffer)
    {
        return IsAllZeros(buffer.Array, (ulong)buffer.Offset, (ulong)buffer.Count);
    }

    /// <summary>
    /// Checks whether all bytes of the specified byte array are zero.
    /// </summary>
    /// <param name="buffer">The byte array to check.</param>
    /// <returns>True if all bytes are zero; otherwise, false.</returns>
    public static bool IsAllZeros(this byte[] buffer)
    {
        return IsAllZeros(buffer, 0, (ulong)buffer.Length);
    }

    /// <summary>
    /// Checks whether all bytes of the specified byte array, starting from the specified offset, are zero.
    /// </summary>
    /// <param name="buffer">The byte array to check.</param>
    /// <param name="offset">The offset within the byte array to start checking from.</param>
    /// <param name="length">The number of bytes to check.</param>
    /// <returns>True if all bytes are zero; otherwise, false.</returns>
    public static unsafe bool IsAllZeros(this byte[] buffer, ulong offset, ulong length)
    {
        fixed (byte* ptr = buffer)
            return IsAllZeros(ptr, offset, length);
    }

    /// <summary>
    /// Checks whether all bytes of the specified memory, starting from the specified offset, are zero.
    /// </summary>
    /// <param name="buffer">The memory to check.</param>
    /// <param name="offset">The offset to start checking from.</param>
    /// <param name="length">The number of bytes to check.</param>
    /// <returns>True if all bytes are zero; otherwise, false.</returns>
    /// <remarks>
    /// On Windows platforms, blocks are compared with memcmp. On non-Windows platforms, it uses a fallback method.
    /// </remarks>
    public static unsafe bool IsAllZeros(byte* buffer, ulong offset, ulong length)
    {
        // The zero block is pinned once for the whole scan rather than once per block.
        fixed (byte* zerosPtr = zeros)
        {
            byte* ptr = buffer + offset;

            // The scan walks in 4096-byte blocks. For example, a length of 10000 is checked as
            // 4096, 4096 and 1808 bytes. A length of zero skips the loop and returns true.
            for (uint position = 0; position < length; position += (uint)zeros.Length)
            {
                uint blockSize = (uint)zeros.Length;
                // Only the last block is clipped, to the bytes that remain.
                if (blockSize > length - position)
                    blockSize = (uint)(length - position);

                // memcmp returns zero only when every byte of the block matches the reference.
                if (OperatingSystem.IsWindows())
                {
                    // Fast approach with memcmp
                    if (Crt.memcmp(ptr + position, zerosPtr, blockSize) != 0)
                        return false;
                }
                else
                {
                    // Slow approach by looping
                    for (uint i = 0; i < blockSize; i++)
                    {
                        if (ptr[position + i] != 0)
                            return false;
                    }
                }
            }
        }

        // Reached when no block differed, which includes a length of zero.
        return true;
    }

    /// <summary>
    /// Checks whether all bytes of the specified <see cref="ArraySegment{T}"/> equal the specified pattern.
    /// </summary>
    /// <param name="buffer">The buffer to check.</param>
    /// <param name="pattern">The pattern to check against.</param>
    /// <returns>True if all bytes equal the pattern; otherwise, false.</returns>
    public static bool IsAll(this ArraySegment<byte> buffer, byte pattern)
    {
        return IsAll(buffer.Array, (ulong)buffer.Offset, (ulong)buffer.Count, pattern);
    }

    /// <summary>
    /// Checks whether all bytes of the specified byte array equal the specified pattern.
    /// </summary>
    /// <param name="buffer">The byte array to check.</param>
    /// <param name="pattern">The pattern to check against.</param>
    /// <returns>True if all bytes equal the pattern; otherwise, false.</returns>
    public static bool IsAll(this byte[] buffer, byte pattern)
    {
        return IsAll(buffer, 0, (ulong)buffer.Length, pattern);
    }

    /// <summary>
    /// Checks whether all bytes of the specified byte array, starting from the specified offset, equal the
    /// specified pattern.
    /// </summary>
    /// <param name="buffer">The byte array to check.</param>
    /// <param name="offset">The offset within the byte array to start checking from.</param>
    /// <param name="length">The number of bytes to check.</param>
    /// <param name="pattern">The pattern to check against.</param>
    /// <returns>True if all bytes equal the pattern; otherwise, false.</returns>
    public static unsafe bool IsAll(this byte[] buffer, ulong offset, ulong length, byte pattern)
    {
        fixed (byte* ptr = buffer)
            return IsAll(ptr, offset, length, pattern);
    }

    /// <summary>
    /// Checks whether all bytes of the specified memory, starting from the specified offset, equal the
    /// specified pattern.
    /// </summary>
    /// <param name="buffer">The memory to check.</param>
    /// <param name="offset">The offset to start checking from.</param>
    /// <param name="length">The number of bytes to check.</param>
    /// <param name="pattern">The pattern to check against.</param>
    /// <returns>True if all bytes equal the pattern; otherwise, false.</returns>
    /// <remarks>
    /// On Windows platforms, blocks are compared with memcmp. On non-Windows platforms, it uses a fallback method.
    /// </remarks>
    public static unsafe bool IsAll(byte* buffer, ulong offset, ulong length, byte pattern)
    {
        // A fresh block is built for each call because the pattern differs between calls and
        // cannot be shared the way the zero block is.
        byte[] patternBlock = new byte[4096];

        fixed (byte* patternPtr = patternBlock)
        {
            byte* ptr = buffer + offset;

            if (OperatingSystem.IsWindows())
            {
                // The whole reference block is filled once before scanning, so every memcmp
                // compares against the same 4096 pattern bytes.
                Crt.memset((void*)patternPtr, pattern, (uint)patternBlock.Length);
            }
            else
            {
                for (uint i = 0; i < patternBlock.Length; i++)
                {
                    patternPtr[i] = pattern;
                }
            }

            // Same block walk as IsAllZeros. The first mismatching block returns false without
            // scanning the rest.
            for (uint position = 0; position < length; position += (uint)patternBlock.Length)
            {
                uint blockSize = (uint)patternBlock.Length;
                if (blockSize > length - position)
                    blockSize = (uint)(length - position);

                if (OperatingSystem.IsWindows())
                {
                    // Fast approach with memcmp
                    if (Crt.memcmp(ptr + position, patternPtr, blockSize) != 0)
                        return false;
                }
                else
                {
                    // Slow approach by looping
                    for (uint i = 0; i < blockSize; i++)
                    {
                        if (ptr[position + i] != pattern)
                            return false;
                    }
                }
            }
        }

        return true;
    }
}
