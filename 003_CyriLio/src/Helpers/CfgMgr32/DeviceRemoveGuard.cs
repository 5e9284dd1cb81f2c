using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.Win32.SafeHandles;
using static CyriLio.CfgMgr32;

namespace CyriLio.Helpers.CfgMgr32;

/// <summary>
/// Guard around a device handle. Registers a CM notification on that exact
/// device handle. When the OS asks permission to remove the device
/// (QUERY_REMOVE), calls the supplied close delegate:
///   - If the close delegate returns true, the callback reports success and
///     the removal proceeds.
///   - If it returns false or throws, the callback returns ERROR_CANCELLED
///     and the removal is vetoed.
///
/// The callback runs on a CM dispatch thread, so the close delegate's safety
/// comes from the caller's own locking discipline.
///
/// The body never touches the caller's managed objects: that's the caller's
/// business inside the delegate. This class just bridges CM's callback
/// contract to a managed bool.
/// </summary>
[SupportedOSPlatform("windows")]
public sealed class DeviceRemoveGuard : IDisposable
{
    private const uint ERROR_CANCELLED = 1223;

    private readonly SafeFileHandle _deviceHandle;
    private readonly Func<bool> _closeHandles;
    /// <summary>
    /// The delegate is kept in a field so it stays reachable while CM holds its native function
    /// pointer; a collected delegate would leave CM calling into freed code.
    /// </summary>
    private readonly CM_NOTIFY_CALLBACK _callback;
    private nint _hNotify;
    private bool _disposed;
    private readonly object _sync = new();

    // Thread identity of the CM callback. Set at the start of OnPnpEvent and
    // cleared on exit. Lets a Dispose() called from inside the callback
    // (e.g. the close delegate disposes us on the CM dispatch thread) detect
    // the situation and defer the unregister call to a thread-pool thread.
    // Required because CM_Unregister_Notification waits for in-flight
    // callbacks on the very thread we'd be holding (deadlock otherwise).
    private volatile int _callbackThreadId = 0;

    /// <param name="deviceHandle">
    /// Handle to the device. The caller retains ownership; this class only
    /// borrows the bare handle value for the notification registration.
    /// </param>
    /// <param name="closeHandles">
    /// Callback invoked on a CM thread in response to QUERY_REMOVE. Return true
    /// to allow removal; false to veto.
    /// </param>
    public DeviceRemoveGuard(SafeFileHandle deviceHandle, Func<bool> closeHandles)
    {
        _deviceHandle = deviceHandle ?? throw new ArgumentNullException(nameof(deviceHandle));
        _closeHandles = closeHandles ?? throw new ArgumentNullException(nameof(closeHandles));
        _callback = OnPnpEvent;

        // The filter targets this one device handle, so only events for that device reach
        // OnPnpEvent; cbSize must equal the marshaled size of the struct.
        CM_NOTIFY_FILTER filter = new()
        {
            cbSize = (uint)Marshal.SizeOf<CM_NOTIFY_FILTER>(),
            Flags = 0,
            FilterType = CM_NOTIFY_FILTER_TYPE.CM_NOTIFY_FILTER_TYPE_DEVICEHANDLE,
            union = new CM_NOTIFY_FILTER.IdUnion
            {
                hTarget = _deviceHandle.DangerousGetHandle(),
            },
        };

        // Context is zero because the callback reaches its state through the instance bound into
        // _callback.
        CR cr = CM_Register_Notification(
            filter, nint.Zero, _callback, out _hNotify);

        // On failure nothing was registered, so the constructor throws and no unregister is
        // needed.
        if (cr != CR.SUCCESS)
        {
            throw new ExternalException(
                $"CM_Register_Notification failed, CR={cr} (0x{(uint)cr:X}).");
        }
    }

    private uint OnPnpEvent(nint hNotify, nint context,
        CM_NOTIFY_ACTION action, nint eventData, uint eventDataSize)
    {
        // Recorded before any other work so that a Dispose reached from inside the close delegate
        // sees it.
        _callbackThreadId = Environment.CurrentManagedThreadId;
        try
        {
            if (action == CM_NOTIFY_ACTION.CM_NOTIFY_ACTION_DEVICEQUERYREMOVE)
            {
                bool allowRemoval;

                try
                {
                    // The delegate's result alone decides between allowing and vetoing the
                    // removal.
                    allowRemoval = _closeHandles();
                }
                catch
                {
                    // Veto on an exception inside the delegate; exceptions
                    // must not propagate into CM.
                    allowRemoval = false;
                }

                // Returning ERROR_CANCELLED vetoes the removal.
                return allowRemoval ? (uint)CR.SUCCESS : ERROR_CANCELLED;
            }

            // Every other action is acknowledged with success; only QUERY_REMOVE is ever vetoed.
            return (uint)CR.SUCCESS;
        }
        finally
        {
            // Cleared in finally so a thread that later runs Dispose outside the callback is not
            // mistaken for the callback thread.
            _callbackThreadId = 0;
        }
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    ~DeviceRemoveGuard()
    {
        Dispose(false);
    }

    private void Dispose(bool disposing)
    {
        lock (_sync)
        {
            // The flag is claimed under the lock so that Dispose and the finalizer together
            // unregister at most once.
            if (_disposed)
                return;
            _disposed = true;
        }

        // CurrentManagedThreadId is never zero, so when no callback is running this test is false
        // and unregistering runs inline.
        if (Environment.CurrentManagedThreadId == _callbackThreadId)
        {
            // Caller disposed us from inside the CM callback. Calling
            // CM_Unregister_Notification synchronously would block waiting for
            // the callback we're inside — deadlock. Defer to a thread-pool
            // thread; by the time the pool gets to it, the callback has
            // returned and the unregister will succeed.
            ThreadPool.UnsafeQueueUserWorkItem(_ => DoUnregisterAndFree(), null);
        }
        else
        {
            DoUnregisterAndFree();
        }
    }

    private void DoUnregisterAndFree()
    {
        nint hNotify;
        lock (_sync)
        {
            // Cleared before the unregister call, so the handle is never passed to CM
            // a second time.
            hNotify = _hNotify;
            _hNotify = nint.Zero;
        }

        if (hNotify != nint.Zero)
        {
            try
            {
                // CM_Unregister_Notification waits for any in-flight
                // callback to return before yielding; it runs outside the
                // lock so that callback can still take it.
                CM_Unregister_Notification(hNotify);
            }
            catch
            {
            }
        }
    }
}
