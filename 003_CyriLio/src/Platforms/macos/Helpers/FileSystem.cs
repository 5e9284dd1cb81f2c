/*
 * Asks statfs64 about the file system that holds a path and returns the name it was mounted from,
 * decoded as UTF-8 from a fixed-size buffer in the returned structure.
 */
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Text;

namespace CyriLio.Platforms.macos.Helpers;

[SupportedOSPlatform("macos")]
public static class FileSystem
{
    /// <summary>
    /// Gets the device name of the mounted file system hosting the specified filesystem object.
    /// </summary>
    public static unsafe string GetMountedFileSystemSource(string path)
    {
        ArgumentException.ThrowIfNullOrEmpty(path);

        // A nonzero return means failure, and the error number recorded by the call becomes the
        // exception code.
        if (Libc.statfs64(path, out Libc.StatFs64 stats) != 0)
        {
            throw new Win32Exception(Marshal.GetLastPInvokeError());
        }

        byte* mountedFromNamePtr = stats.MountedFromName;
        // The span covers the whole 1024-byte field. The name ends at the first zero byte, so a
        // seven-character name followed by zeros yields seven bytes.
        ReadOnlySpan<byte> bytes = new(mountedFromNamePtr, Libc.StatFs64MountedNameLength);
        int nulIndex = bytes.IndexOf((byte)0);
        if (nulIndex < 0)
        {
            throw new InvalidOperationException(
                "The mounted-filesystem source returned by statfs64 is not null-terminated.");
        }

        return Encoding.UTF8.GetString(bytes[..nulIndex]);
    }
}
