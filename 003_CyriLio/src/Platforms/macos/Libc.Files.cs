using System.Runtime.InteropServices;

namespace CyriLio.Platforms.macos;

/// <summary>
/// The libc file calls of the macOS helpers.
/// </summary>
public static partial class Libc
{
    /// <summary>
    /// Returns the descriptor, or -1 with the error in Marshal.GetLastPInvokeError. open is
    /// variadic and mode is read only with O_CREAT, which the helpers never pass.
    /// </summary>
    [LibraryImport(LIBC, EntryPoint = "open", StringMarshalling = StringMarshalling.Utf8, SetLastError = true)]
    public static partial int open(string path, OpenFlags flags, int mode);

    [LibraryImport(LIBC, EntryPoint = "statfs64", StringMarshalling = StringMarshalling.Utf8, SetLastError = true)]
    private static partial int statfs64_x64(string path, out StatFs64 buf);

    [LibraryImport(LIBC, EntryPoint = "statfs", StringMarshalling = StringMarshalling.Utf8, SetLastError = true)]
    private static partial int statfs_arm64(string path, out StatFs64 buf);

    /// <summary>
    /// Fills buf for the file system holding path; returns 0, or -1 with the error in
    /// Marshal.GetLastPInvokeError. On arm64 only the 64-bit layout exists and statfs uses it; on
    /// x86_64 statfs64 is the call that fills it.
    /// </summary>
    public static int statfs64(string path, out StatFs64 buf)
        => RuntimeInformation.ProcessArchitecture == Architecture.Arm64 ? statfs_arm64(path, out buf) : statfs64_x64(path, out buf);
}
