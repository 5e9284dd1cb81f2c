/*
 * Provides the NVMe pass-through command structure and an ioctl declaration for sending it to an
 * NVMe device descriptor.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.linux;

/// <summary>
/// The NVMe admin pass-through of linux/nvme_ioctl.h.
/// </summary>
[SupportedOSPlatform("linux")]
public static class NVMe
{
    /// <summary>
    /// Sequential layout with natural alignment gives 72 bytes, matching the kernel struct; addr
    /// holds the data buffer's address as a number, data_len its length.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct nvme_passthru_cmd
    {
        public byte opcode;
        public byte flags;
        public ushort rsvd1;
        public uint nsid;
        public uint cdw2;
        public uint cdw3;
        public ulong metadata;
        public ulong addr;
        public uint metadata_len;
        public uint data_len;
        public uint cdw10;
        public uint cdw11;
        public uint cdw12;
        public uint cdw13;
        public uint cdw14;
        public uint cdw15;
        public uint timeout_ms;
        public uint result;
    }

    /// <summary>
    /// The command is passed by reference, so the completion value the kernel writes into result
    /// reaches the caller.
    /// </summary>
    [DllImport("libc", SetLastError = true)]
    public static extern int ioctl(int fd, ulong request, ref nvme_passthru_cmd cmd);
}
