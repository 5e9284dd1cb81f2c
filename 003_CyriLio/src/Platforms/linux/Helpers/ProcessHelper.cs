/*
 * Returns the absolute, symlink-resolved path of the running executable by calling realpath on
 * /proc/self/exe, or null if that fails.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.linux.Helpers;

[SupportedOSPlatform("linux")]
internal static class ProcessHelper
{
    private const string ExecutableSymlink = "/proc/self/exe";

    internal static string? GetCurrentPath()
    {
        // A zero buffer makes realpath allocate the result, which must be freed even if the string
        // conversion throws.
        var exe = Libc.realpath(ExecutableSymlink, nint.Zero);
        if (exe == nint.Zero)
        {
            return null;
        }
        try
        {   // realpath() returns a malloc'ed buffer
            return Marshal.PtrToStringUTF8(exe);
        }
        finally
        {   // Release the allocated buffer
            Libc.free(exe);
        }
    }
}
