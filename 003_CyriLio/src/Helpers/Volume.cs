using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Text;

namespace CyriLio.Helpers;

[SupportedOSPlatform("windows")]
public static class Volume
{
    [DllImport("kernel32.dll", EntryPoint = "GetVolumeNameForVolumeMountPointW", CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    private static extern bool GetVolumeNameForVolumeMountPoint(string lpszVolumeMountPoint, StringBuilder lpszVolumeName, uint cchBufferLength);

    /// <summary>
    /// The \\?\Volume{GUID}\ path of the volume mounted at mountPoint (e.g. "C:\"), or null when
    /// Windows cannot tell it. A missing trailing backslash is added, as the call requires one.
    /// </summary>
    public static string? GetVolumeGuidPathForVolumeMountPoint(string mountPoint)
    {
        if (!mountPoint.EndsWith('\\'))
            mountPoint += '\\';
        var name = new StringBuilder(64);
        return GetVolumeNameForVolumeMountPoint(mountPoint, name, (uint)name.Capacity) ? name.ToString() : null;
    }
}
