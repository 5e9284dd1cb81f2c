using System.Runtime.InteropServices;
using System.Text;

namespace CyriLio.Util.Memory
{
    /// <summary>
    /// Readers and writers over unmanaged memory and byte arrays. Numbers are read little-endian.
    /// Byte and string reads swap the two bytes of each 16-bit word when asked to (bool? swap), or,
    /// when swap is null, when a SwapWordBytesScope on this thread says so (ATA IDENTIFY strings).
    /// </summary>
    public class Ptr
    {
        protected Ptr() { }

        [ThreadStatic] private static bool _swapWordBytes;

        /// <summary>
        /// Sets this thread's word-byte-swap mode until disposed, then restores the previous mode.
        /// </summary>
        public sealed class SwapWordBytesScope : IDisposable
        {
            private readonly bool _previous;
            private bool _disposed;

            private SwapWordBytesScope(bool swap)
            {
                _previous = _swapWordBytes;
                _swapWordBytes = swap;
            }

            public static SwapWordBytesScope Create(bool swap) => new(swap);

            public static bool IsActive => _swapWordBytes;

            public void Dispose()
            {
                if (_disposed) return;
                _disposed = true;
                _swapWordBytes = _previous;
            }
        }

        private static void SwapWords(byte[] bytes, bool? swap)
        {
            if (!(swap ?? _swapWordBytes)) return;
            for (int i = 0; i + 1 < bytes.Length; i += 2)
                (bytes[i], bytes[i + 1]) = (bytes[i + 1], bytes[i]);
        }

        public static IntPtr Add(IntPtr ptr, int offset) => ptr + offset;

        public static void Zero(IntPtr ptr, int size)
        {
            unsafe { new Span<byte>(ptr.ToPointer(), size).Clear(); }
        }

        public static byte GetByteAt(IntPtr ptr, int offset) => Marshal.ReadByte(ptr, offset);
        public static ushort GetUShortAt(IntPtr ptr, int offset) => (ushort)Marshal.ReadInt16(ptr, offset);
        public static int GetIntegerAt(IntPtr ptr, int offset) => Marshal.ReadInt32(ptr, offset);
        public static uint GetUIntegerAt(IntPtr ptr, int offset) => (uint)Marshal.ReadInt32(ptr, offset);
        public static ulong GetULongAt(IntPtr ptr, int offset) => (ulong)Marshal.ReadInt64(ptr, offset);
        public static void SetUShortAt(IntPtr ptr, int offset, ushort value) => Marshal.WriteInt16(ptr, offset, (short)value);

        /// <summary>The 4 bits of the byte at offset that start at bit shift (0 = low nibble, 4 = high).</summary>
        public static byte GetNibbleAt(IntPtr ptr, int offset, int shift) => (byte)((GetByteAt(ptr, offset) >> shift) & 0x0F);

        public static ushort GetUShortAt(byte[] data, int offset) => BitConverter.ToUInt16(data, offset);
        public static ulong GetULongAt(byte[] data, int offset) => BitConverter.ToUInt64(data, offset);

        public static byte[] GetBytes(IntPtr ptr, int offset, int length, bool? swap = null)
        {
            var bytes = new byte[length];
            Marshal.Copy(ptr + offset, bytes, 0, length);
            SwapWords(bytes, swap);
            return bytes;
        }

        public static string GetAsciiStringAt(IntPtr ptr, int offset, int length, bool? swap = null)
            => Encoding.ASCII.GetString(GetBytes(ptr, offset, length, swap));

        /// <summary>A UTF-16 string of length bytes, cut at its first NUL.</summary>
        public static string GetWCharStringAt(IntPtr ptr, int offset, int length)
        {
            var text = Encoding.Unicode.GetString(GetBytes(ptr, offset, length & ~1, false));
            int nul = text.IndexOf('\0');
            return nul < 0 ? text : text[..nul];
        }

        /// <summary>The NUL-separated UTF-16 strings of length bytes (REG_MULTI_SZ); empty entries are skipped.</summary>
        public static List<string> GetWCharStringsAt(IntPtr ptr, int offset, int length)
            => Encoding.Unicode.GetString(GetBytes(ptr, offset, length & ~1, false))
                .Split('\0', StringSplitOptions.RemoveEmptyEntries).ToList();

        public static void Copy(byte[] source, IntPtr destination, int length, bool? swap = null)
        {
            var bytes = source;
            if (swap ?? _swapWordBytes)
            {
                bytes = source[..length];
                SwapWords(bytes, true);
            }
            Marshal.Copy(bytes, 0, destination, length);
        }

        public static void Copy(IntPtr source, byte[] destination, int length, bool? swap = null)
        {
            var bytes = GetBytes(source, 0, length, swap);
            Array.Copy(bytes, destination, length);
        }

        public static bool IsFlagSet(ushort value, ushort flag) => (value & flag) == flag;
        public static bool IsFlagSet(byte value, byte flag) => (value & flag) == flag;
    }

    /// <summary>
    /// The Ptr readers written as extension methods on a pointer.
    /// </summary>
    public static class PtrExtensions
    {
        public static byte GetByteAt(this IntPtr ptr, int offset) => Ptr.GetByteAt(ptr, offset);
        public static ushort GetUShortAt(this IntPtr ptr, int offset) => Ptr.GetUShortAt(ptr, offset);
        public static int GetIntegerAt(this IntPtr ptr, int offset) => Ptr.GetIntegerAt(ptr, offset);
        public static byte GetNibbleAt(this IntPtr ptr, int offset, int shift) => Ptr.GetNibbleAt(ptr, offset, shift);
        public static byte[] GetBytes(this IntPtr ptr, int offset, int length, bool? swap = null) => Ptr.GetBytes(ptr, offset, length, swap);
        public static void Copy(this IntPtr ptr, byte[] destination, int length, bool? swap = null) => Ptr.Copy(ptr, destination, length, swap);
        public static void SetUShortAt(this IntPtr ptr, int offset, ushort value) => Ptr.SetUShortAt(ptr, offset, value);
    }
}

namespace CyriLio
{
    /// <summary>
    /// Lets code in CyriLio.* write Memory.Ptr.X for CyriLio.Util.Memory.Ptr.X.
    /// </summary>
    public static class Memory
    {
        public sealed class Ptr : Util.Memory.Ptr { private Ptr() { } }
    }
}
