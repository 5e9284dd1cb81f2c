/*
 * Produces a readable operating system name and caches it in a static field after the first call.
 * Windows reads the WMI Caption, macOS looks up marketing names by version, and other systems use
 * RuntimeInformation.OSDescription. The os argument is never read, so the result depends only on
 * the running system.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace TeldeTo.Cloud.ClientLibrary.Extensions;

public static class OperatingSystemExtensions
{
    public static string GetHumanName(this OperatingSystem os)
    {
        // The cached value is returned on every call after the first, whatever os is passed.
        if (_humanName is not null)
        {
            return _humanName;
        }

        if (OperatingSystem.IsWindows())
        {
            return _humanName = GetHumanNameWindows();
        }

        if (OperatingSystem.IsMacOS())
        {
            return _humanName = GetHumanNameMacOS();
        }

        return _humanName = RuntimeInformation.OSDescription;
    }


    [SupportedOSPlatform("windows")]
    private static string GetHumanNameWindows()
    {
        try
        {
            var searcher = new ManagementObjectSearcher(
                "SELECT Caption FROM Win32_OperatingSystem");
            // Only the first WMI result is used. A missing Caption, no result at all, or any
            // exception falls back to Environment.OSVersion.VersionString.
            var match = searcher.Get().Cast<ManagementObject>().FirstOrDefault();
            if (match is not null)
            {
                return (match["Caption"]?.ToString() ?? Environment.OSVersion.VersionString);
            }

            return Environment.OSVersion.VersionString;
        }
        catch
        {
            return Environment.OSVersion.VersionString;
        }
    }

    [SupportedOSPlatform("macos")]
    [SupportedOSPlatform("macCatalyst")]
    private static string GetHumanNameMacOS()
    {
        var ver = Environment.OSVersion.Version;

        // For major version 11 and later only the major number is looked up; for example 14.x
        // gives "macOS Sonoma", and an unlisted major such as 16 falls through to "macOS".
        if (ver.Major >= 11) // Big Sur and later march forward.
        {
            if (_newMacOSMarketingNames.TryGetValue(ver.Major, out var name))
            {
                return $"macOS {name}";
            }
        }
        else if (ver.Major == 10)
        {
            if (_oldMacOSMarketingNames.TryGetValue((ver.Major, ver.Minor), out var name))
            {
                // Versions 10.11 and earlier use the "OS X" prefix, for example 10.9 gives "OS X
                // Mavericks"; 10.12 and later give forms such as "macOS Sierra".
                return ver.Minor switch
                {
                    <= 11 => $"OS X {name}",
                    _ => $"macOS {name}",
                };
            }
        }

        return "macOS";
    }

    /// <summary>
    /// Keyed by major and minor version, because before version 11 the name changed with the minor
    /// number.
    /// </summary>
    private static readonly Dictionary<(int Major, int Minor), string> _oldMacOSMarketingNames = new()
    {
        [(10, 15)] = "Catalina",
        [(10, 14)] = "Mojave",
        [(10, 13)] = "High Sierra",
        [(10, 12)] = "Sierra",
        [(10, 11)] = "El Capitan",
        [(10, 10)] = "Yosemite",
        [(10, 9)] = "Mavericks",
        [(10, 8)] = "Mountain Lion",
        [(10, 7)] = "Lion",
        [(10, 6)] = "Snow Leopard",
        [(10, 5)] = "Leopard",
        [(10, 4)] = "Tiger",
        [(10, 3)] = "Panther",
        [(10, 2)] = "Jaguar"
    };

    private static readonly Dictionary<int, string> _newMacOSMarketingNames = new()
    {
        [26] = "Tahoe",
        [15] = "Sequoia",
        [14] = "Sonoma",
        [13] = "Ventura",
        [12] = "Monterey",
        [11] = "Big Sur"
    };

    /// <summary>
    /// Stays null until the first call to GetHumanName stores a result.
    /// </summary>
    private static string? _humanName = null;
}
