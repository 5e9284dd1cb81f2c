using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using CyriLio.Util.Scopes;
using Microsoft.Win32;
using Serilog;

namespace CyriLio.Platforms.windows.Helpers;

/// <summary>
/// Use this scope to prevent Windows from going to sleep.
/// </summary>
/// <remarks>
/// See <a href="https://learn.microsoft.com/en-us/windows/win32/api/winbase/nf-winbase-setthreadexecutionstate"/>
/// </remarks>
[SupportedOSPlatform("windows")]
public sealed class PreventSleepScope : BinaryScope<PreventSleepScope>
{
	private static ILogger _logger = Log.ForContext<PreventSleepScope>();

	/// <summary>
	/// Forces the use of ES_AWAYMODE_REQUIRED. Ignored by non-media PCs which do not support this method.
	/// </summary>
	public bool AwayModeRequired { get; init; }

	/// <summary>
	/// Enters the scope at once.
	/// </summary>
	public PreventSleepScope(bool awayModeRequired = false)
		: base(out var enterScope)
	{
		AwayModeRequired = awayModeRequired;
		enterScope();
	}

	/// <summary>
	/// ES_CONTINUOUS keeps the state in force until it is changed again instead of just resetting
	/// the idle timer once.
	/// </summary>
	protected override void EnableScope()
	{
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("PreventSleepScope is only supported on Windows.");
		}

		var executionState =
			Kernel32.EXECUTION_STATE.ES_SYSTEM_REQUIRED
			| Kernel32.EXECUTION_STATE.ES_CONTINUOUS;

		if (AwayModeRequired)
		{
			executionState |= Kernel32.EXECUTION_STATE.ES_AWAYMODE_REQUIRED;
		}

		var result = Kernel32.SetThreadExecutionState(executionState);
		// A failure is only logged; the scope still counts as enabled.
		if (result == Kernel32.EXECUTION_STATE.FAILED)
		{
			_logger.Warning(new Win32Exception(Marshal.GetLastWin32Error()), "Unable to prevent sleep.");
		}

		_logger.Information("System sleep prevented (Away Mode: {AwayMode})", AwayModeRequired);
	}

	protected override void DisableScope()
	{
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("PreventSleepScope is only supported on Windows.");
		}

		// ES_CONTINUOUS by itself clears the flags set in EnableScope.
		var result = Kernel32.SetThreadExecutionState(Kernel32.EXECUTION_STATE.ES_CONTINUOUS);
		if (result == Kernel32.EXECUTION_STATE.FAILED)
		{
			_logger.Warning(new Win32Exception(Marshal.GetLastWin32Error()), "Unable to allow sleep.");
		}

		_logger.Information("System sleep allowed.");
	}
}
