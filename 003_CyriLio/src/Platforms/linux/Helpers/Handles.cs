using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.Win32.SafeHandles;

using static CyriLio.Platforms.linux.Libc;

namespace CyriLio.Platforms.linux.Helpers
{
    [SupportedOSPlatform("linux")]
    public static class Handles
    {
        #region P/Invoke

        /// <summary>
        /// Opens a raw descriptor with open(2). The caller owns the handle and must dispose it.
        /// Throws Win32Exception carrying errno on failure.
        /// </summary>
        public static SafeFileHandle OpenHandle(string path, bool bypassCache = false, bool isReadOnly = true, bool isOverlappedIo = false)
        {
            var architecture = RuntimeInformation.ProcessArchitecture;
            // ARM uses a different set of flag values, because O_DIRECT and related bits are
            // numbered differently on those architectures.
            if (architecture is Architecture.Arm or Architecture.Arm64 or Architecture.Armv6)
            {
                return OpenHandle_ARM(path, bypassCache: bypassCache, isReadOnly: isReadOnly, isOverlappedIo: isOverlappedIo);
            }

            var flags = isReadOnly ? OpenFlags.O_RDONLY : OpenFlags.O_RDWR;
            if (bypassCache)
            {
                // O_DIRECT usually needs buffers, offsets and lengths aligned to the device's
                // block size; unaligned reads then fail with EINVAL.
                flags |= OpenFlags.O_DIRECT;
            }
            if (isOverlappedIo)
            {
                // Overlapped I/O is mapped to non-blocking mode; it does not give asynchronous
                // completion.
                flags |= OpenFlags.O_NONBLOCK;
            }

            var handle = open(path, flags, 0);
            if (handle < 0)
            {
                var errno = Marshal.GetLastPInvokeError();
                throw new System.ComponentModel.Win32Exception(errno, $"Failed to open '{path}' (flags=0x{flags:X}), errno={errno}: {Marshal.GetLastPInvokeErrorMessage()}");
            }

            return new SafeFileHandle(handle, ownsHandle: true);
        }

        private static SafeFileHandle OpenHandle_ARM(string path, bool bypassCache = false, bool isReadOnly = true, bool isOverlappedIo = false)
        {
            var flags = isReadOnly ? OpenFlags_ARM.O_RDONLY : OpenFlags_ARM.O_RDWR;
            if (bypassCache)
            {
                flags |= OpenFlags_ARM.O_DIRECT;
            }
            if (isOverlappedIo)
            {
                flags |= OpenFlags_ARM.O_NONBLOCK;
            }

            // The ARM values are cast to the common enum only to fit the open signature; the bits
            // themselves are the ARM ones.
            var handle = open(path, (OpenFlags)flags, 0);
            if (handle < 0)
            {
                var errno = Marshal.GetLastPInvokeError();
                throw new System.ComponentModel.Win32Exception(errno, $"Failed to open '{path}' (flags=0x{flags:X}), errno={errno}: {Marshal.GetLastPInvokeErrorMessage()}");
            }

            return new SafeFileHandle(handle, ownsHandle: true);
        }

        #endregion

        #region Wrapper Methods

        /// <summary>
        /// Reads up to <paramref name="count"/> bytes from a file descriptor and writes them into a caller-provided buffer.
        /// </summary>
        /// <param name="handle">File descriptor</param>
        /// <param name="buffer">Buffer for storing the file content</param>
        /// <param name="count">The maximum number of bytes to read. If <paramref name="count"/> is <see langword="null"/>, <paramref name="buffer"/> will be used.</param>
        /// <returns>Return the number of read bytes upon success or zero indicates no data (end of file).</returns>
        public static unsafe int Read(SafeFileHandle handle, Span<byte> buffer, int? count = null)
        {
            if (handle == null)
            {
                throw new ArgumentNullException(nameof(handle));
            }

            // Returns 0 without calling read, which a caller cannot tell apart from end of file.
            if (buffer.IsEmpty)
            {
                return 0;
            }

            if (count == null)
            {
                count = buffer.Length;
            }
            // A count of 0 still reaches read(2) and returns 0.
            if (count < 0 || count > buffer.Length)
            {
                throw new ArgumentOutOfRangeException(nameof(count), "Count must be between 0 and the length of the buffer.");
            }

            // The span is pinned only for the length of the call; read(2) writes straight into its
            // memory.
            fixed (byte* pBuffer = &buffer.GetPinnableReference())
            {
                var rc = read(handle.DangerousGetHandle().ToInt32(), (nint)pBuffer, (int)count);
                if (rc < 0)
                {
                    var errno = Marshal.GetLastPInvokeError();
                    throw new IOException($"Native read failed, errno={errno}: {Marshal.GetLastPInvokeErrorMessage()}");
                }

                // Short reads are possible, so callers must loop to fill the buffer.
                return rc;
            }
        }

        /// <summary>
        /// Reposition read/write file offset
        /// </summary>
        /// <param name="handle">File descriptor</param>
        /// <param name="offset">Offset</param>
        /// <param name="whence"><see cref="SEEK"/></param>
        /// <returns>Return the resulting offset location as measured in bytes from the beginning of the file. On error, the value (long)-1 is returned.</returns>
        public static long Seek(SafeFileHandle handle, long offset, SEEK whence)
        {
            if (handle == null)
            {
                throw new ArgumentNullException(nameof(handle));
            }

            // The descriptor is truncated to int, which is enough for Linux file descriptors.
            var rc = lseek(handle.DangerousGetHandle().ToInt32(), offset, whence);
            if (rc == -1) // (long)-1
            {
                var errno = Marshal.GetLastPInvokeError();
                throw new IOException($"Native lseek failed, errno={errno}: {Marshal.GetLastPInvokeErrorMessage()}");
            }

            return rc;
        }

        #endregion
    }
}
