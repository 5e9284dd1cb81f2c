/*
 * Returns a disposable that keeps the system awake until it is disposed, picking the Windows,
 * macOS or Linux scope at run time. On other platforms it throws if asked to. By default it logs a
 * warning and returns an empty disposable, so callers can wrap the result in a using block without
 * a null check.
 */
using System.Runtime.Versioning;
using Serilog;

namespace CyriLio.Platforms.universal.Helpers;

public static class PreventSleepScopeFactory
{
	private static readonly ILogger _logger = Log.ForContext(typeof(PreventSleepScopeFactory));

	/// <summary>
	/// Prevents the system from going to sleep and idling the display.
	/// </summary>
	public static IDisposable UsingPreventSleepScope(bool throwOnNotSupported = false)
	{
		if (OperatingSystem.IsWindows())
		{
			// false leaves away mode off on Windows.
			return new windows.Helpers.PreventSleepScope(false);
		}
		
		if (OperatingSystem.IsMacOS())
		{
			return new macos.Helpers.PreventSleepScope();
		}
		
		if (OperatingSystem.IsLinux())
		{
			return new linux.Helpers.PreventSleepScope(linux.Helpers.PreventSleepScope.InhibitorTypes.Sleep | linux.Helpers.PreventSleepScope.InhibitorTypes.Idle, null, null);
		}

		if (throwOnNotSupported)
		{
			throw new PlatformNotSupportedException("PreventSleepScope is not supported on this platform.");
		}
		else
		{
			_logger.Warning("PreventSleepScope is not supported on this platform.");
			return BelviRo.Disposable.DisposableContext.Empty;
		}
	}

}
