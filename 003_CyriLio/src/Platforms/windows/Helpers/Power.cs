/*
 * Schedules, cancels and reports wake from sleep on Windows around one shared WaitableResumeTimer.
 * The timer is created lazily by the first schedule call, and a single lock guards its creation
 * and disposal. Cancelling always disposes and clears the timer, so the next schedule builds a new
 * one. The class also reads SYSTEM_POWER_CAPABILITIES through CallNtPowerInformation to report
 * Modern Standby support.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using CyriLio.Helpers;
using Serilog;

namespace CyriLio.Platforms.windows.Helpers;

[SupportedOSPlatform("windows")]
public static class Power
{
	private static readonly ILogger _logger = Log.ForContext(typeof(Power));
	private static readonly object _lock = new();
	private static WaitableResumeTimer? _suspendResumeTimer;

	/// <summary>
	/// Schedules a system resume after <paramref name="timeSpan"/>. If system hibernates, then <paramref name="timeSpan"/> will be reduced by the length of the hibernation.
	/// </summary>
	public static bool TrySetResumeIn(TimeSpan timeSpan)
	{
		lock (_lock)
		{
			_suspendResumeTimer ??= new WaitableResumeTimer();
			// A false result from Set is logged as missing wake support, but the timer is kept for
			// later calls.
			if (!_suspendResumeTimer.Set(timeSpan))
			{
				_logger.Information("System resume in {TimeSpan} not scheduled. Platform does not support wake from sleep.", timeSpan);
				return false;
			}

			_logger.Verbose("System resume scheduled in {TimeSpan}", timeSpan);
			return true;
		}
	}

	/// <summary>
	/// Schedules a system resume at <paramref name="dateTimeUtc"/> (UTC time).
	/// </summary>
	public static bool TrySetResumeAt(DateTime dateTimeUtc)
	{
		lock (_lock)
		{
			_suspendResumeTimer ??= new WaitableResumeTimer();
			if (!_suspendResumeTimer.Set(dateTimeUtc))
			{
				_logger.Information("System resume at {DateTimeUtc} (UTC) not scheduled. Platform does not support wake from sleep.", dateTimeUtc);
				return false;
			}

			_logger.Verbose("System resume scheduled at {DateTimeUtc} (UTC)", dateTimeUtc);
			return true;
		}
	}

	/// <summary>
	/// Cancels the pending system resume (if any).
	/// </summary>
	public static bool TryCancelResume()
	{
		lock (_lock)
		{
			if (_suspendResumeTimer == null)
			{
				return false;
			}

			try
			{
				if (!_suspendResumeTimer.CancelWaitableTimer())
				{
					_logger.Debug("System resume cancel not performed.");
					return false;
				}

				_logger.Verbose("System resume canceled");
				return true;
			}
			finally
			{
				// Disposal runs even when the cancel fails, so a failed cancel still drops the
				// timer.
				_suspendResumeTimer.Dispose();
				_suspendResumeTimer = null;
			}
		}
	}

	public static bool? IsModernStandbySupported()
	{
		// null means the capabilities could not be read, as distinct from false, which means
		// Modern Standby is absent.
		if (!TryGetSystemPowerCapabilities(out var powerCapabilities))
		{
			_logger.Debug("Failed to retrieve system power capabilities.");
			return null;
		}

		// AoAc property in SYSTEM_POWER_CAPABILITIES
		// It is 1 if hardware supports connected standby
		return powerCapabilities.AoAc;
	}

	public static bool TryGetSystemPowerCapabilities(out WinNt.SYSTEM_POWER_CAPABILITIES caps)
	{
		int size = Marshal.SizeOf<WinNt.SYSTEM_POWER_CAPABILITIES>();
		IntPtr buffer = Marshal.AllocHGlobal(size);

		try
		{
			// No input buffer is passed. A nonzero status leaves caps at its default, so callers
			// must check the return value.
			int status = PowerProf.CallNtPowerInformation(PowerProf.POWER_INFORMATION_LEVEL.SystemPowerCapabilities, IntPtr.Zero, 0, buffer, size);
			if (status != 0)
			{
				_logger.Debug("CallNtPowerInformation for SystemPowerCapabilities failed with status {Status:X8}", status);
				caps = default;
				return false;
			}

			caps = Marshal.PtrToStructure<WinNt.SYSTEM_POWER_CAPABILITIES>(buffer);
			return true;
		}
		finally
		{
			// The unmanaged buffer is freed on every path; PtrToStructure has already copied the
			// struct into managed memory.
			Marshal.FreeHGlobal(buffer);
		}
	}
}
