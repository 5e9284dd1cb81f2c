/*
 * Finds the running executable's canonical path. The loader's path is copied into a stack buffer,
 * and realpath resolves it into memory it allocates. The managed string is copied out before that
 * memory is freed, and either native failure returns null.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.macos.Helpers;

[SupportedOSPlatform("macos")]
internal static class ProcessHelper
{
    private const int PathMax = 1024;

    /// <summary>
    /// Retrieves the resolved path of the current executable.
    /// </summary>
    internal static unsafe string? GetCurrentPath()
    {
        uint bufsize = (uint)PathMax;
        var pExecutablePath = stackalloc byte[PathMax];

        if (LibSystem._NSGetExecutablePath(pExecutablePath, ref bufsize) != 0)
        {
            return null;
        }

        IntPtr pRealpath = Libc.realpath((nint)pExecutablePath, IntPtr.Zero);

        if (pRealpath == 0)
        {
            return null;
        }

        try
        {
            return Marshal.PtrToStringUTF8(pRealpath);
        } finally
        {
            // Given no buffer, realpath allocated the result itself, so it is freed here even if
            // the string conversion throws.
            Libc.free(pRealpath);
        }
    }
}
