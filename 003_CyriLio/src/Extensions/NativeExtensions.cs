using System.Runtime.CompilerServices;
using System.Runtime.Versioning;

namespace CyriLio.Extensions;

/// <summary>
/// A null destination combined with MOVEFILE_DELAY_UNTIL_REBOOT asks Windows to delete the path at
/// the next boot; the file stays in place until then.
/// </summary>
[SupportedOSPlatform("windows")]
public static class NativeExtensions
{
    /// <summary>
    /// Schedules the specified file or directory to be deleted the next time the operating system is restarted.
    /// </summary>
    /// <param name="fullName">The full path of the file or directory.</param>
    /// <returns>True if the file or directory will be deleted on the next system boot; otherwise, false.</returns>
    /// <seealso cref="Kernel32.MoveFileEx"/>
    public static bool DeleteOnReboot(this string fullName) =>
        Kernel32.MoveFileEx(fullName, null, Kernel32.MOVEFILE_DELAY_UNTIL_REBOOT);
}
