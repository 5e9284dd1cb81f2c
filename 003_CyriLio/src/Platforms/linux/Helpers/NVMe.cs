using System.Buffers;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using static CyriLio.Platforms.linux.NVMe;
using static CyriLio.Platforms.universal.Helpers.NVMe;

namespace CyriLio.Platforms.linux.Helpers;

[SupportedOSPlatform("linux")]
public static class NVMe
{
    /// <summary>
    /// Sends an Identify command for controller data structure (CNS=1) and returns a private
    /// 4096-byte copy of the result. Throws Win32Exception when the ioctl itself fails and
    /// InvalidOperationException when the drive reports a non-zero status.
    /// </summary>
    public static ReadOnlyMemory<byte> GetIdentifyController(
        string devicePath,
        ushort cntlid = 0)
    {
        // The handle is opened read-write; it is disposed on every exit path, including the throws
        // below.
        using var handle = Handles.OpenHandle(devicePath, isReadOnly: false);
        var devHandle = handle.DangerousGetHandle().ToInt32();

        // The pool may hand back a larger array, so only the first 4096 bytes are cleared, passed
        // to the drive and copied out.
        var buf = ArrayPool<byte>.Shared.Rent(4096);
        try
        {
            // Pooled arrays can hold another caller's data, so the buffer is zeroed before the
            // drive writes into it.
            Array.Clear(buf, 0, 4096);

            unsafe
            {
                // Pinning keeps the array from moving while the kernel writes to the address
                // placed in addr.
                fixed (byte* p = buf)
                {
                    var cmd = new nvme_passthru_cmd
                    {
                        opcode = 0x06,                     // Identify
                        nsid   = 0,
                        addr   = (ulong)p,
                        data_len = 4096,
                        cdw10  = 0x01u | ((uint)cntlid << 16) // CNS=1, CNTID in bits 31:16
                    };

                    // A return of -1 means the ioctl call itself failed (errno). Any other value
                    // is treated as the NVMe completion status.
                    int rc = ioctl(devHandle, 0xC0484E41u, ref cmd);
                    if (rc == -1)
                        throw new Win32Exception(Marshal.GetLastPInvokeError(), "NVMe Identify (ioctl) failed");

                    var (sct, sc, dnr, more) = DecodeNvmeStatus(rc);
                    if (sct != 0 || sc != 0)
                    {
                        throw new InvalidOperationException(
                            $"NVMe Identify command failed with status code: SCT={sct}, SC={sc}, DNR={dnr}, MORE={more}");
                    }
                }
            }

            // The data is copied into a fresh array because the pooled buffer goes back to the
            // pool in the finally block. Returning the pooled array itself would let later renters
            // overwrite it.
            var copy = new byte[4096];
            Buffer.BlockCopy(buf, 0, copy, 0, 4096);
            return copy;
        }
        finally
        {
            ArrayPool<byte>.Shared.Return(buf, clearArray: false);
        }
    }

    /// <summary>
    /// Reads one 4096-byte log page. The default nsid of 0xffffffff addresses all namespaces. Error
    /// handling and buffer handling are the same as in GetIdentifyController.
    /// </summary>
    public static ReadOnlyMemory<byte> GetLog(
        string devicePath,
        NVME_LOG_PAGE logPage,
        uint nsid = 0xffffffff)
    {
        using var handle = Handles.OpenHandle(devicePath, isReadOnly: false);
        var devHandle = handle.DangerousGetHandle().ToInt32();

        var buf = ArrayPool<byte>.Shared.Rent(4096);
        try
        {
            Array.Clear(buf, 0, 4096);

            unsafe
            {
                fixed (byte* p = buf)
                {
                    bool useRae = logPage is NVME_LOG_PAGE.ERROR_INFO or NVME_LOG_PAGE.TELEMETRY_HOST or NVME_LOG_PAGE.TELEMETRY_CTRL; // RAE is set for the Error and Telemetry logs

                    // NUMD is a zero-based dword count: 4096 / 4 - 1 = 1023 (0x3FF). The low 16
                    // bits go into cdw10 bits 31:16 and the high 16 bits go into cdw11. Here the
                    // high half is 0.
                    const uint numd  = (uint)((4096 / 4) - 1);
                    const uint raeBit = 1u << 15;
                    // For example, log page 0x02 without RAE gives cdw10 = 0x02 | (0x3FF << 16) =
                    // 0x03FF0002.
                    var cdw10 = ((uint)logPage & 0xFF)
                                | (useRae ? raeBit : 0u)
                                | ((numd & 0xFFFF) << 16);
                    var cdw11 = (numd >> 16) & 0xFFFF;

                    var cmd = new nvme_passthru_cmd
                    {
                        opcode = 0x02,                     // Get Log page
                        nsid   = nsid,
                        addr   = (ulong)p,
                        data_len = 4096,
                        cdw10  = cdw10,
                        cdw11  = cdw11
                    };

                    int rc = ioctl(devHandle, 0xC0484E41u, ref cmd);
                    if (rc == -1)
                        throw new Win32Exception(Marshal.GetLastPInvokeError(), "NVMe Get Log Page (ioctl) failed");

                    var (sct, sc, dnr, more) = DecodeNvmeStatus(rc);
                    if (sct != 0 || sc != 0)
                    {
                        throw new InvalidOperationException(
                            $"NVMe Get Log Page command failed with status code: SCT={sct}, SC={sc}, DNR={dnr}, MORE={more}");
                    }
                }
            }

            var copy = new byte[4096];
            Buffer.BlockCopy(buf, 0, copy, 0, 4096);
            return copy;
        }
        finally
        {
            ArrayPool<byte>.Shared.Return(buf, clearArray: false);
        }
    }
    
    /// <summary>
    /// Decodes the NVMe completion Status Code Type (SCT) and Status Code (SC) from
    /// the NVM Express CQE “status” bitfield.
    ///
    /// Expected input:
    /// - <paramref name="rc"/> should be the UNSIGNED status field extracted from the CQE
    ///   (typically CQE.Status >> 1, masked to 15 bits).
    ///
    /// If your IOCTL/driver returns the whole CQE in the return value, do:
    ///   uint cqeStatus = (uint)rc;        // full 32-bit CQE.Status
    ///   uint unsignedStatus = (cqeStatus >>> 1) & 0x7FFF;
    ///   var (sct, sc) = DecodeNvmeStatus(unsignedStatus);
    ///
    /// Layout (per NVMe 1.x Base spec):
    /// - SC  (Status Code)          = bits [0..7]   of the 15-bit field   → (unsigned >> 0) & 0xFF
    /// - SCT (Status Code Type)     = bits [8..10]  of the 15-bit field   → (unsigned >> 8) & 0x7
    /// - CRD (Command Retry Delay)  = bits [11..12] → (unsigned >> 11) & 0x3
    /// - M   (More)                 = bit  [13]     → (unsigned >> 13) & 0x1
    /// - DNR (Do Not Retry)         = bit  [14]     → (unsigned >> 14) & 0x1
    ///
    /// Notes:
    /// - Success is SCT=0, SC=0, and (M==0, DNR==0).
    /// - Some commands also return a DW0 in the CQE (e.g., number of entries actually transferred);
    ///   consult the specific command’s completion fields if you need those beyond status.
    /// </summary>
    private static (int sct, int sc, bool dnr, bool more) DecodeNvmeStatus(int rc)
    {
        // Zero means success. Negative values never reach here from the callers above, because -1
        // is handled first; any other negative value is also reported as success.
        if (rc <= 0)
        {
            return (0, 0, false, false);
        }

        var unsigned = (uint)rc;

        // The raw return value is decoded directly, with no shift applied first: SC is bits 0-7,
        // SCT is bits 8-10, More is bit 13 and DNR is bit 14.
        var dnr = ((unsigned >> 14) & 0x1) != 0;
        var more = ((unsigned >> 13) & 0x1) != 0;
        
        var sct = (int)((unsigned >> 8) & 0x7);      // 3 bits
        var sc  = (int)(unsigned & 0xFF);            // 8 bits

        return (sct, sc, dnr, more);
    }
}
