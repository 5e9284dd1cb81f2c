/*
 * Wraps a kernel waitable timer whose due time is set with the resume flag of SetWaitableTimer.
 * Each Set overload reduces its argument to an absolute UTC file time. The timer handle is created
 * in the constructor and released through the DisposableSafe helper. Set and CancelWaitableTimer
 * take the helper's lock and check disposal first, so neither can touch the handle once disposal
 * has happened.
 */
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using BelviRo;
using BelviRo.Disposable;
using Microsoft.Win32;
using Microsoft.Win32.SafeHandles;
using Serilog;

namespace CyriLio.Helpers;

[SupportedOSPlatform("windows")]
public sealed class WaitableResumeTimer : IDisposableSafe
{
	private static readonly ILogger _logger = Log.ForContext<WaitableResumeTimer>();

	private SafeWaitHandle _hTimer;
	private DisposableSafe _disposableSafe;

	public WaitableResumeTimer()
	{
		// The timer is auto-reset (false) and unnamed (null). An invalid handle throws before the
		// object is registered for disposal.
		_hTimer = Kernel32.CreateWaitableTimer(0 /*IntPtr.Zero*/, false, null);

		if (_hTimer.IsInvalid)
		{
			throw new Win32Exception(Marshal.GetLastWin32Error());
		}

		_disposableSafe = new DisposableSafe(this);

		Disposables.Register(this);
	}

	public bool Set(TimeSpan dueTime)
	{
		// A zero delay is allowed and gives a due time of now.
		if (dueTime < TimeSpan.Zero)
		{
			throw new ArgumentOutOfRangeException(nameof(dueTime));
		}

		DateTime dueDate = DateTime.UtcNow + dueTime;
		return Set(dueDate);
	}

	public bool Set(DateTime whenUtc)
	{
		// Only the Unspecified kind is relabelled as UTC. A Local value is converted by
		// ToFileTimeUtc.
		if (whenUtc.Kind == DateTimeKind.Unspecified) // assume utc
		{
			whenUtc = DateTime.SpecifyKind(whenUtc, DateTimeKind.Utc);
		}

		long dueTime100ns = whenUtc.ToFileTimeUtc();

		return Set(dueTime100ns);
	}

	private bool Set(long dueTime100ns)
	{
		lock (_disposableSafe.Lock)
		{
			if (_disposableSafe.IsDisposed)
			{
				throw new ObjectDisposedException(nameof(WaitableResumeTimer));
			}

			// The positive value is an absolute due time. A period of 0 makes the timer fire once,
			// and the final true is the resume flag.
			bool success = Kernel32.SetWaitableTimer(_hTimer, ref dueTime100ns, 0, null, 0, true);

			if (!success)
			{
				int error = Marshal.GetLastWin32Error();
				throw new Win32Exception(error);
			}
			else
			{
				int lastError = Marshal.GetLastWin32Error();
				// A successful call still returns false when the last Win32 error is 50.
				return lastError != 50;
			}
		}

	}

	public bool CancelWaitableTimer()
	{
		lock (_disposableSafe.Lock)
		{
			if (_disposableSafe.IsDisposed)
			{
				throw new ObjectDisposedException(nameof(WaitableResumeTimer));
			}

			// A failed cancel is logged at debug level and reported as false instead of being
			// thrown.
			if (!Kernel32.CancelWaitableTimer(_hTimer))
			{
				Win32Exception win32Exception = new(Marshal.GetLastWin32Error());
				_logger.Debug(win32Exception, "Failed to cancel waitable timer");
				return false;
			}

			return true;
		}
	}

	public void Dispose() => _disposableSafe.Dispose();

	public void DisposeManaged() => _hTimer.Dispose();

	public void DisposeNative()
	{
	}
}
