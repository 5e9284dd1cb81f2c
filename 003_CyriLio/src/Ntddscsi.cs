/*
 * Mirrors the SCSI port driver header for platform invoke. It declares device I/O control codes
 * for SCSI, ATA and multipath pass-through requests, plus the request structures a caller lays out
 * in unmanaged memory and sends with them. The codes come from Winioctl.CTL_CODE applied to
 * FILE_DEVICE.CONTROLLER with function numbers 0x401 through 0x410. Sequential layout makes the
 * marshaler reproduce the native field order and padding. Nothing here opens a device or issues a
 * request; it holds declarations only.
 */
using Microsoft.Win32.SafeHandles;
using System;
using System.Runtime.InteropServices;
using static CyriLio.Ntddscsi;
using static CyriLio.Winioctl;

namespace CyriLio
{
    public static class Ntddscsi
    {
        /*----------------------------------------------------------------------------*
         *
         * Module Name:
         *
         *    ntddscsi.h
         *
         * Abstract:
         *
         *    This module contains structures and definitions for the
         *    SCSI port driver.
         *
         *----------------------------------------------------------------------------*/

        public const int FILE_DEVICE_SCSI = 0x0000001b;
        public const FILE_DEVICE IOCTL_SCSI_BASE = FILE_DEVICE.CONTROLLER;

        public const string DD_SCSI_DEVICE_NAME = @"\\Device\\ScsiPort";

        /// <summary>
        /// These are static readonly rather than const because each value comes from a method call,
        /// so the codes are computed when the class is first initialized. Every code here uses
        /// FILE_DEVICE.CONTROLLER, not FILE_DEVICE_SCSI.
        /// </summary>
        public static readonly int IOCTL_SCSI_PASS_THROUGH = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0401, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);
        public static readonly int IOCTL_SCSI_MINIPORT = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0402, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);
        public static readonly int IOCTL_SCSI_GET_INQUIRY_DATA = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0403, METHOD.BUFFERED, FILE.ANY_ACCESS);
        public static readonly int IOCTL_SCSI_GET_CAPABILITIES = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0404, METHOD.BUFFERED, FILE.ANY_ACCESS);
        public static readonly int IOCTL_SCSI_PASS_THROUGH_DIRECT = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0405, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);
        public static readonly int IOCTL_SCSI_GET_ADDRESS = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0406, METHOD.BUFFERED, FILE.ANY_ACCESS);
        public static readonly int IOCTL_SCSI_RESCAN_BUS = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0407, METHOD.BUFFERED, FILE.ANY_ACCESS);
        public static readonly int IOCTL_SCSI_GET_DUMP_POINTERS = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0408, METHOD.BUFFERED, FILE.ANY_ACCESS);
        public static readonly int IOCTL_SCSI_FREE_DUMP_POINTERS = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0409, METHOD.BUFFERED, FILE.ANY_ACCESS);

        public static readonly int IOCTL_IDE_PASS_THROUGH = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x040A, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);
        public static readonly int IOCTL_ATA_PASS_THROUGH = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x040B, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);
        public static readonly int IOCTL_ATA_PASS_THROUGH_DIRECT = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x040C, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);
        public static readonly int IOCTL_ATA_MINIPORT = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x040D, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);

        public static readonly int IOCTL_MINIPORT_PROCESS_SERVICE_IRP = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x040E, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);

        public static readonly int IOCTL_MPIO_PASS_THROUGH_PATH = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x040F, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);
        public static readonly int IOCTL_MPIO_PASS_THROUGH_PATH_DIRECT = Winioctl.CTL_CODE(FILE_DEVICE.CONTROLLER, 0x0410, METHOD.BUFFERED, FILE.READ_ACCESS | FILE.WRITE_ACCESS);


        /// <summary>
        /// With an 8-byte inline Signature, the marshaled size is 28 bytes (4 + 8 + 4×4).
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct SRB_IO_CONTROL
        {
            public int HeaderLength;

            /// <summary>
            /// ByValArray makes the marshaler copy exactly 8 bytes inline, so the structure size
            /// does not depend on the managed array.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public Byte[] Signature;

            public int Timeout;
            public int ControlCode;
            public int ReturnCode;
            public int Length;
        }

        /// <summary>
        /// Because DataBufferOffset is pointer-sized, the marshaled size depends on process
        /// bitness. Length plus seven bytes gives 9, padded to 12, and the two uints reach 20. On
        /// 64-bit the offset aligns to 24 and ends at 32, SenseInfoOffset at 36 and Cdb at 52,
        /// padded to 56. On 32-bit the steps are 24, 28 and 44. Length must hold the size for the
        /// running process.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct SCSI_PASS_THROUGH
        {
            public ushort Length;
            public byte ScsiStatus;
            public byte PathId;
            public byte TargetId;
            public byte Lun;
            public byte CdbLength;
            public byte SenseInfoLength;
            /// <summary>
            /// Takes one of SCSI_IOCTL_DATA_OUT, SCSI_IOCTL_DATA_IN or SCSI_IOCTL_DATA_UNSPECIFIED
            /// declared below.
            /// </summary>
            public byte DataIn;
            public uint DataTransferLength;
            public uint TimeOutValue;
            /// <summary>
            /// Offset from the start of the request buffer to the data area, pointer-sized like
            /// ULONG_PTR in the native header.
            /// </summary>
            public nint DataBufferOffset;
            public uint SenseInfoOffset;
            /// <summary>
            /// Always 16 bytes inline; CdbLength tells how many of them the command uses.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public Byte[] Cdb;
        }

        /// <summary>
        /// Marshals to 8 bytes: a uint Length followed by four one-byte address parts.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct SCSI_ADDRESS
        {
            public uint Length;
            public byte PortNumber;
            public byte PathId;
            public byte TargetId;
            public byte Lun;
        }

        /// <summary>
        /// Direction values for SCSI_PASS_THROUGH.DataIn.
        /// </summary>
        public const byte SCSI_IOCTL_DATA_OUT = 0;
        public const byte SCSI_IOCTL_DATA_IN = 1;
        public const byte SCSI_IOCTL_DATA_UNSPECIFIED = 2;


        /// <summary>
        /// Bits combine, so DRDY_REQUIRED | DATA_IN is 0x0003. The leading underscore on
        /// _48BIT_COMMAND is needed because C# identifiers cannot start with a digit.
        /// </summary>
        [Flags]
        public enum ATA_FLAGS : ushort
        {
            DRDY_REQUIRED = 0x0001,
            DATA_IN       = 0x0002,
            DATA_OUT      = 0x0004,
            _48BIT_COMMAND = 0x0008,
            USE_DMA = 0x0010,
            NO_MULTIPLE = 0x0020,
        }
        /// <summary>
        /// The pointer-sized offset changes the size here too. Fields reach 20 bytes after
        /// Reserved2, so on 64-bit four padding bytes align DataBufferOffset to 24, and the two
        /// 8-byte task files end at 48. On 32-bit the total is 40.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct ATA_PASS_THROUGH_EX
        {
            public ushort Length;
            public ATA_FLAGS AtaFlags;
            public byte PathId;
            public byte TargetId;
            public byte Lun;
            public byte Reserved1;
            public uint DataTransferLength;
            public uint TimeOutValue;
            public uint Reserved2;
            public nint DataBufferOffset;
            /// <summary>
            /// ATA task-file register images, 8 bytes each; PreviousTaskFile carries the high-order
            /// bytes used with _48BIT_COMMAND.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public Byte[] PreviousTaskFile;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public Byte[] CurrentTaskFile;
        }
    }
}
