/*
 * Returns the current process's executable path by asking the Windows, Linux or macOS helper and
 * passing its possibly null result straight through. Any other platform throws
 * PlatformNotSupportedException.
 */
using System.Runtime.Versioning;

namespace CyriLio.Platforms.universal.Helpers;

[SupportedOSPlatform("windows")]
[SupportedOSPlatform("linux")]
[SupportedOSPlatform("macos")]
public static class ProcessHelper
{
	/// <summary>
	/// Returns the absolute path of the current process.
	/// </summary>
	public static string? GetCurrentPath()
	{
		if (OperatingSystem.IsWindows())
		{
			return windows.Helpers.ProcessHelper.GetCurrentPath();
		}

		if (OperatingSystem.IsLinux())
		{
			return linux.Helpers.ProcessHelper.GetCurrentPath();
		}

		if (OperatingSystem.IsMacOS())
		{
			return macos.Helpers.ProcessHelper.GetCurrentPath();
		}

		throw new PlatformNotSupportedException("Process path retrieval is only supported on Windows, Linux, and macOS.");
	}
}
