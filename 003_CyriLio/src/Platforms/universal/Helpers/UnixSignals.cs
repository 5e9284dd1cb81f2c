/*
 * Resets SIGINT to its default action through libc signal on Linux or macOS, so an interrupt ends
 * the process again. signal returns SIG_ERR on failure; in that case the last P/Invoke error is
 * reported as errorCode, otherwise errorCode is 0.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.universal.Helpers;

[SupportedOSPlatform("linux")]
[SupportedOSPlatform("macos")]
public static class UnixSignals
{
	public static bool TryRestoreInterruptSignal(out int errorCode)
	{
		nint previous;
		nint SIG_ERR;
		if (OperatingSystem.IsLinux())
		{
			previous = linux.Libc.signal((int)linux.Libc.Signal.SIGINT, linux.Libc.SIG_DFL);
			SIG_ERR = linux.Libc.SIG_ERR;
		}
		else if (OperatingSystem.IsMacOS())
		{
			previous = macos.Libc.signal((int)macos.Libc.Signal.SIGINT, macos.Libc.SIG_DFL);
			SIG_ERR = macos.Libc.SIG_ERR;
		}
		else
		{
			throw new PlatformNotSupportedException("Unix signals are only supported on Linux and macOS.");
		}
		

		if (previous != SIG_ERR)
		{
			errorCode = 0;
			return true;
		}

		errorCode = Marshal.GetLastPInvokeError();
		return false;
	}
}
