/*
 * Brings a window to the foreground, either directly by handle or by searching for a window owned
 * by a given process. The process search walks the window chain twice: first for an enabled and
 * visible window, then for any window of that process. It throws when neither pass finds one.
 */
using System;
using System.Runtime.Versioning;
using User32 = CyriLio.User32_.User32;

namespace CyriLio.Helpers;

[SupportedOSPlatform("windows")]
public static class WindowHelper
{
	public static bool AppActivate(IntPtr mainWindowHandle)
	{
		return User32.SetForegroundWindow(mainWindowHandle);
	}

		/// <summary>
		/// The first pass starts at the window GetWindow returns for the desktop with argument 5
		/// and steps to the next window with argument 2. It activates the first window of the
		/// process that is enabled and visible.
		/// </summary>
		public static void AppActivate(int processId)
	{
		IntPtr hWnd = User32.GetWindow(User32.GetDesktopWindow(), 5u);
		while (!(hWnd == IntPtr.Zero))
		{
			User32.GetWindowThreadProcessId(hWnd, out var lpdwProcessId);
			if (lpdwProcessId == processId)
			{
				if (User32.IsWindowEnabled(hWnd) && User32.IsWindowVisible(hWnd))
				{
					User32.SetForegroundWindow(hWnd);
					return;
				}
			}

			hWnd = User32.GetWindow(hWnd, 2u);
		}

		// The fallback pass walks the same chain again and accepts any window of the process,
		// whether or not it is enabled or visible.
		hWnd = User32.GetWindow(User32.GetDesktopWindow(), 5u);
		while (!(hWnd == IntPtr.Zero))
		{
			User32.GetWindowThreadProcessId(hWnd, out var lpdwProcessId);
			if (lpdwProcessId == processId)
			{
				User32.SetForegroundWindow(hWnd);
				return;
			}

			hWnd = User32.GetWindow(hWnd, 2u);
		}

		throw new ArgumentException($"Process with ID {processId} not found or has no visible window.");
	}
}
