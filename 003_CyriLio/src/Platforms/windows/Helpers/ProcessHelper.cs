/*
 * Gets the current process's image path in Win32 format by querying a handle to the process, which
 * is disposed after the query.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using CyriLio.Helpers;

namespace CyriLio.Platforms.windows.Helpers;

[SupportedOSPlatform("windows")]
internal static class ProcessHelper
{
	internal static string? GetCurrentPath()
	{
		using SafeHandle currentProcess = Os.GetCurrentProcess();
		return Os.QueryFullProcessImageName(currentProcess, Kernel32.PROCESS_NAME.WIN32);
	}
}
