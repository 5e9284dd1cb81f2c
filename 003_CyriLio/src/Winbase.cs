/*
 * Declares kernel32's CreateFile and DeviceIoControl with their flag enums, plus the SCSI miniport
 * SMART control codes. A device is opened with CreateFile, usually with OPEN_EXISTING. Its raw
 * handle is then passed to DeviceIoControl with one of the Scsi codes and caller-allocated in and
 * out buffers. Because DeviceIoControl takes an IntPtr, the SafeFileHandle must stay alive and
 * undisposed for the whole call.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.Win32.SafeHandles;

namespace CyriLio
{
    /// <summary>
    /// The kernel32 file and device-control calls of winbase.h (Windows SDK values).
    /// </summary>
    [SupportedOSPlatform("windows")]
    public static partial class Winbase
    {
        /// <summary>
        /// NONE opens a device for queries without read or write access.
        /// </summary>
        [Flags]
        public enum EFileAccess : uint
        {
            NONE = 0,
            GENERIC_READ = 0x80000000,
            GENERIC_WRITE = 0x40000000,
        }

        /// <summary>
        /// These let other handles open the same device at the same time.
        /// </summary>
        [Flags]
        public enum EFileShare : uint
        {
            FILE_SHARE_READ = 0x00000001,
            FILE_SHARE_WRITE = 0x00000002,
            FILE_SHARE_DELETE = 0x00000004,
        }

        public enum ECreationDisposition : uint
        {
            OPEN_EXISTING = 3,
        }

        /// <summary>
        /// NO_BUFFERING needs sector-aligned buffers and sizes. OVERLAPPED needs a non-zero
        /// lpOverlapped in later I/O calls.
        /// </summary>
        [Flags]
        public enum EFileAttributes : uint
        {
            FILE_ATTRIBUTE_DEVICE = 0x00000040,
            FILE_ATTRIBUTE_NORMAL = 0x00000080,
            FILE_FLAG_NO_BUFFERING = 0x20000000,
            FILE_FLAG_OVERLAPPED = 0x40000000,
        }

        /// <summary>
        /// On failure the returned handle's IsInvalid is true, and the error comes from
        /// Marshal.GetLastWin32Error.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "CreateFileW", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern SafeFileHandle CreateFile(string lpFileName, EFileAccess dwDesiredAccess, EFileShare dwShareMode,
            IntPtr lpSecurityAttributes, ECreationDisposition dwCreationDisposition, EFileAttributes dwFlagsAndAttributes, IntPtr hTemplateFile);

        /// <summary>
        /// Returns false on failure; lpBytesReturned holds how many bytes were written to
        /// lpOutBuffer.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        public static extern bool DeviceIoControl(IntPtr hDevice, uint dwIoControlCode, IntPtr lpInBuffer, uint nInBufferSize,
            IntPtr lpOutBuffer, uint nOutBufferSize, out uint lpBytesReturned, IntPtr lpOverlapped);
    }

    /// <summary>
    /// The SCSI miniport SMART control codes of ntddscsi.h.
    /// </summary>
    public static partial class Scsi
    {
        /// <summary>
        /// Each code is the device type shifted left 16 plus a function number. For example, 0x1B
        /// &lt;&lt; 16 = 0x1B0000, and adding 0x0501 gives 0x1B0501.
        /// </summary>
        private const int FILE_DEVICE_SCSI = 0x0000001B;
        public const int IOCTL_SCSI_MINIPORT_IDENTIFY = (FILE_DEVICE_SCSI << 16) + 0x0501;
        public const int IOCTL_SCSI_MINIPORT_READ_SMART_ATTRIBS = (FILE_DEVICE_SCSI << 16) + 0x0502;
        public const int IOCTL_SCSI_MINIPORT_READ_SMART_THRESHOLDS = (FILE_DEVICE_SCSI << 16) + 0x0503;
        public const int IOCTL_SCSI_MINIPORT_ENABLE_SMART = (FILE_DEVICE_SCSI << 16) + 0x0504;
        public const int IOCTL_SCSI_MINIPORT_RETURN_STATUS = (FILE_DEVICE_SCSI << 16) + 0x0506;
        public const int IOCTL_SCSI_MINIPORT_SAVE_ATTRIBUTE_VALUES = (FILE_DEVICE_SCSI << 16) + 0x0508;
        public const int IOCTL_SCSI_MINIPORT_EXECUTE_OFFLINE_DIAGS = (FILE_DEVICE_SCSI << 16) + 0x0509;
        public const int IOCTL_SCSI_MINIPORT_READ_SMART_LOG = (FILE_DEVICE_SCSI << 16) + 0x050B;
        public const int IOCTL_SCSI_MINIPORT_WRITE_SMART_LOG = (FILE_DEVICE_SCSI << 16) + 0x050C;
    }
}
