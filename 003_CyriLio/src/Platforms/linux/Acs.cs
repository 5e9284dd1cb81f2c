using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.linux;

[SupportedOSPlatform("linux")]
public static class Acs
{
    /// SCSI generic ioctl definitions
    /// <remarks>
    /// <see href="https://github.com/torvalds/linux/blob/master/include/uapi/scsi/sg.h#L51">sg.h</see>
    /// </remarks>
    public const int SG_IO = 0x2285; /* similar effect as write() followed by read() */

    /// <summary>
    /// SCSI ATA PASS-THROUGH (12) Command
    /// </summary>
    /// <remarks>ATA device, specifies 12 byte CDB</remarks>
    /// <see href="https://www.t10.org/ftp/t10/document.98/98-211r1.pdf#page=108"/>
    public const byte SCSI_OPCODE_ATA_PT12 = 0xA1;
    /// <summary>
    /// The 16-byte form of the ATA pass-through command, next to the 12-byte form above.
    /// </summary>
    public const byte SCSI_OPCODE_ATA_PT16 = 0x85;

    /// <summary>
    /// The sg_io_hdr::dxfer_direction member can be set to SG_DXFER_NONE, SG_DXFER_TO_DEV or SG_DXFER_FROM_DEV
    /// </summary>
    public const int
        SG_DXFER_NONE = -1,
        SG_DXFER_TO_DEV = -2,
        SG_DXFER_FROM_DEV = -3;

    /// <summary>
    /// SAT command protocols
    /// </summary>
    /// <see href="https://www.t10.org/ftp/t10/document.03/03-309r0.pdf#page=19"/>
    [Flags]
    public enum SatProtocol : byte
    {
        /// <summary>
        /// The values are a protocol number, not bit flags, so they should not be combined despite
        /// the Flags attribute.
        /// </summary>
        NonData = 3,
        PioDataIn = 4,
        PioDataOut = 5,
    }

    /// <see href="https://www.kernel.org/doc/html/v4.9/scsi/sg.html#a-typical-usage-sequence-for-the-v3-interface"/>
    /// <see href="https://www.t10.org/ftp/t10/document.03/03-309r0.pdf#page=19"/>
    public struct sg_io_hdr
    {
        public int interface_id;        /* [i] 'S' for SCSI generic (required) */
        public int dxfer_direction;     /* [i] data transfer direction  */
        /// <summary>
        /// cmd_len must match the CDB that cmdp points to, e.g. 12 for ATA_PT12 and 16 for
        /// ATA_PT16.
        /// </summary>
        public byte cmd_len;            /* [i] SCSI command length ( <= 16 bytes) */
        public byte mx_sb_len;          /* [i] max length to write to sbp */
        public ushort iovec_count;      /* [i] 0 implies no scatter gather */
        public uint dxfer_len;          /* [i] byte count of data transfer */
        public nint dxferp;             /* [i], [*io] points to data transfer memory or scatter gather list */
        public nint cmdp;               /* [i], [*i] points to command to perform */
        public nint sbp;                /* [i], [*o] points to sense_buffer memory */
        /// <summary>
        /// Time is in milliseconds; uint.MaxValue means no timeout.
        /// </summary>
        public uint timeout;            /* [i] MAX_UINT->no timeout (unit: millisec) */
        public uint flags;              /* [i] 0 -> default, see SG_FLAG... */
        public int pack_id;             /* [i->o] unused internally (normally) */
        public nint usr_ptr;            /* [i->o] unused internally */
        public byte status;             /* [o] scsi status */
        public byte masked_status;      /* [o] shifted, masked scsi status */
        public byte msg_status;         /* [o] messaging level data (optional) */
        public byte sb_len_wr;          /* [o] byte count actually written to sbp */
        public ushort host_status;      /* [o] errors from host adapter */
        public ushort driver_status;    /* [o] errors from software driver */
        public int resid;               /* [o] dxfer_len - actual_transferred */
        public uint duration;           /* [o] time taken by cmd (unit: millisec) */
        public uint info;               /* [o] auxiliary information */
    }

    [DllImport("c", EntryPoint = "ioctl", ExactSpelling = true)]
    internal static extern unsafe int IoctlNative(int fd, nuint request, sg_io_hdr* cmd);

    public static unsafe int ioctl(int fd, nuint request, ref sg_io_hdr cmd)
    {
        int result;
        int errno;
        // The struct is pinned so the kernel can read and write it in place during the call.
        fixed (sg_io_hdr* cmdPtr = &cmd)
        {
            // errno is cleared first so a stale value is not reported when the call sets none.
            Marshal.SetLastSystemError(0);
            result = IoctlNative(fd, request, cmdPtr);
            errno = Marshal.GetLastSystemError();
        }
        // errno is stored as the last P/Invoke error so Marshal.GetLastPInvokeError reports it to
        // callers.
        Marshal.SetLastPInvokeError(errno);
        return result;
    }
}
