/*
 * Watches the I/O Registry for services matching a name and broadcasts each arrival and removal as
 * a static message. The constructor registers two IOKit notifications, first-match and terminate,
 * on one notification port and drains both iterators at once. It then starts a background thread
 * whose CoreFoundation run loop delivers later notifications to the callbacks. Each callback wraps
 * every service its iterator yields and sends it through OnServiceAdded or OnServiceRemoved.
 * Disposal stops the run loop, waits for its thread, then releases the iterators and destroys the
 * port.
 */
using System.Runtime.Versioning;
using BelviRo.Disposable;
using BelviRo.Messaging;
using BelviRo.Messaging.Args;

namespace CyriLio.Platforms.macos.Helpers;

/// <summary>
/// Provides asynchronous notifications about I/O Registry events for specified services.
/// </summary>
/// <remarks>This class allows you to monitor when services of interest are added to or removed from the I/O
/// Registry, and receive notifications via the OnServiceAdded and OnServiceRemoved events. To receive event
/// notifications, ensure that services are being monitored during the construction of this class. Instances of this
/// class are not guaranteed to be thread-safe; dispose notifications after your application has received its last
/// notification to avoid receiving additional notifications.</remarks>
[SupportedOSPlatform("macos")]
public class IORegistryNotifications : IDisposableSafe
{
    private static readonly Serilog.ILogger Logger = Serilog.Log.ForContext<IORegistryNotifications>();
    /// <summary>
    /// The senders are static, so receivers hear from every instance. The args carry the sending
    /// instance so receivers can tell instances apart.
    /// </summary>
    public static readonly MessageSender<IORegistryNotifications, OnServiceMessageArgs> OnServiceAdded = new(nameof(OnServiceAdded));
    public static readonly MessageSender<IORegistryNotifications, OnServiceMessageArgs> OnServiceRemoved = new(nameof(OnServiceRemoved));

    #region class OnServiceMessageArgs

    /// <summary>
    /// Carries the Service that was added or removed. This class keeps no other reference to it.
    /// </summary>
    public class OnServiceMessageArgs : MessageArgs<IORegistryNotifications>
    {
        internal OnServiceMessageArgs(IORegistryNotifications sender, IORegistry.Service service)
            : base(sender)
        {
            Service = service;
        }

        public IORegistry.Service Service { get; }
    }

    #endregion

    private nint _notificationPort;
    /// <summary>
    /// Written by the run-loop thread, and read by DisposeNative only after _runLoopStarted is set.
    /// </summary>
    private nint _runLoop;
    private Thread? _runLoopThread;
    private DisposableSafe _disposableSafe;

    /// <summary>
    /// The delegates are held in fields so the garbage collector does not collect them while native
    /// code can still call them.
    /// </summary>
    private IOKit.IOServiceMatchingCallback? _serviceAddedNotificationCallback = null;
    private IOKit.IOServiceMatchingCallback? _serviceRemovedNotificationCallback = null;
    private readonly List<nint> _iteratorHandles = [];
    /// <summary>
    /// Manual reset, so once set it stays signalled for DisposeNative's wait, whenever Dispose is
    /// called.
    /// </summary>
    private EventWaitHandle _runLoopStarted = new(false, EventResetMode.ManualReset);

    /// <summary>
    /// Order matters here. The port must exist before the notifications are added, and both
    /// iterators are drained before the thread starts, so services already present reach
    /// OnServiceAdded on the constructing thread.
    /// </summary>
    public IORegistryNotifications(string servicesMatching)
    {
        if (!OperatingSystem.IsMacOS())
        {
            throw new PlatformNotSupportedException("IORegistryNotifications is only supported on macOS.");
        }
        if (string.IsNullOrEmpty(servicesMatching))
        {
            throw new ArgumentNullException(nameof(servicesMatching));
        }

        // Created before anything else, because the callbacks check IsDisposed during the initial
        // drain.
        _disposableSafe = new(this);
        _notificationPort = IOKit.IONotificationPortCreate(IntPtr.Zero);
        if (_notificationPort == IntPtr.Zero)
        {
            throw new Exception("Failed to create notification port.");
        }

        nint matchingDict = IOKit.IOServiceMatching(servicesMatching);
        if (matchingDict == IntPtr.Zero)
        {
            throw new Exception("Failed to create matching dictionary.");
        }
        _serviceAddedNotificationCallback = ServiceAddedNotificationCallback;
        // A nonzero return throws before the iterator is recorded in _iteratorHandles.
        if (IOKit.IOServiceAddMatchingNotification(_notificationPort, "IOServiceFirstMatch", matchingDict,
                _serviceAddedNotificationCallback, IntPtr.Zero, out nint iteratorAdded) != 0)
        {
            throw new Exception("Failed to add matching notification.");
        }
        _iteratorHandles.Add(iteratorAdded);

        matchingDict = IOKit.IOServiceMatching(servicesMatching);
        if (matchingDict == IntPtr.Zero)
        {
            throw new Exception("Failed to create matching dictionary.");
        }
        _serviceRemovedNotificationCallback = ServiceRemovedNotificationCallback;
        // Terminate notifications become OnServiceRemoved messages.
        if (IOKit.IOServiceAddMatchingNotification(_notificationPort, "IOServiceTerminate", matchingDict,
                _serviceRemovedNotificationCallback, IntPtr.Zero, out nint iteratorRemoved) != 0)
        {
            throw new Exception("Failed to add matching notification.");
        }
        _iteratorHandles.Add(iteratorRemoved);

        // Call notification callbacks to clear the existing iterators
        ServiceAddedNotificationCallback(IntPtr.Zero, iteratorAdded);
        ServiceRemovedNotificationCallback(IntPtr.Zero, iteratorRemoved);

        _runLoopThread = new Thread(RunLoopThread)
        {
            Name = "IORegistryNotificationsRunLoop",
            IsBackground = true
        };
        _runLoopThread.Start();
    }

    /// <summary>
    /// Runs on the run-loop thread for later notifications and on the constructing thread for the
    /// initial drain. The refcon argument is not used.
    /// </summary>
    private void ServiceRemovedNotificationCallback(nint refcon, nint iterator)
    {
        try
        {
            // Pulls services until the iterator returns zero or disposal has begun. An exception
            // stops the drain and is logged, so it never propagates back into native code.
            while (!_disposableSafe.IsDisposed)
            {
                nint serviceRef = IOKit.IOIteratorNext(iterator);
                if (serviceRef == IntPtr.Zero)
                {
                    return;
                }
                // Each service becomes a new Service wrapper that travels in the message args.
                IORegistry.Service service = new(serviceRef);
                OnServiceMessageArgs args = new(this, service);
                OnServiceRemoved.SendMessage(args);
            }
        }
        catch (Exception ex)
        {
            Logger.Warning(ex, "Error in service removed notification callback.");
        }
    }

    /// <summary>
    /// Mirrors the removed callback but sends OnServiceAdded.
    /// </summary>
    private void ServiceAddedNotificationCallback(nint refcon, nint iterator)
    {
        try
        {
            while (!_disposableSafe.IsDisposed)
            {
                nint serviceRef = IOKit.IOIteratorNext(iterator);
                if (serviceRef == IntPtr.Zero)
                {
                    return;
                }
                IORegistry.Service service = new(serviceRef);
                OnServiceMessageArgs args = new(this, service);
                OnServiceAdded.SendMessage(args);
            }
        }
        catch (Exception ex)
        {
            Logger.Warning(ex, "Error in service added notification callback.");
        }
    }

    /// <summary>
    /// Body of the background thread. It attaches the port's run-loop source to this thread's run
    /// loop, signals readiness, and blocks in CFRunLoopRun until DisposeNative stops it.
    /// </summary>
    private void RunLoopThread()
    {
        try
        {
            try
            {
                nint runLoopSource = IOKit.IONotificationPortGetRunLoopSource(_notificationPort);
                _runLoop = CoreFoundation.CFRunLoopGetCurrent();
                CoreFoundation.CFRunLoopAddSource(_runLoop, runLoopSource, CoreFoundation.kCFRunLoopDefaultMode.Value.Handle.DangerousGetHandle());
                // Set only after _runLoop is assigned and the source added, so DisposeNative never
                // stops an unassigned run loop.
                _runLoopStarted.Set();
                CoreFoundation.CFRunLoopRun();
            }
            catch (Exception ex)
            {
                // If setup fails before the event is set, DisposeNative waits its full 10 s, then
                // skips both the stop and the join.
                Logger.Warning(ex, "Error in run loop. Not processing additional notifications.");
            }
        }
        finally
        {
            Logger.Debug("Run loop exited.");
        }
    }

    public void Dispose()
    {
        // Delegates to the DisposableSafe created in the constructor.
        _disposableSafe.Dispose();
    }

    void IDisposableSafe.DisposeManaged()
    {
        // No managed resources to dispose.
    }

    /// <summary>
    /// Order matters: the run loop is stopped and its thread joined before the iterators and port
    /// are released, so unless the join times out, no callback is running while they are freed.
    /// </summary>
    void IDisposableSafe.DisposeNative()
    {
        // Clean up resources on the thread that uses the run loop
        if (_runLoopStarted.WaitOne(millisecondsTimeout: 10000, exitContext: false))
        {
            // Called from the disposing thread on the run loop owned by the background thread,
            // which makes CFRunLoopRun return there.
            CoreFoundation.CFRunLoopStop(_runLoop);
        }
        else
        {
            Logger.Warning("Timeout waiting for the run loop to start on dispose.");
            // Without a started run loop there is nothing to stop, so the thread is dropped and
            // the join below is skipped.
            _runLoopThread = null;
        }

        if (_runLoopThread != null)
        {
            // Waits up to 10 s. On timeout the thread is abandoned with a warning and cleanup
            // continues.
            if (!_runLoopThread.Join(10000))
            {
                Logger.Warning("Run loop thread did not exit within 10 seconds.");
            }
            _runLoopThread = null;
        }

        // A failed release is logged and the loop moves on to the next handle.
        foreach (nint iteratorHandle in _iteratorHandles)
        {
            int result = IOKit.IOObjectRelease(iteratorHandle);
            if (result != 0)
            {
                Logger.Warning("Failed to release iterator object. (Error={Error})", result);
            }
        }
        _iteratorHandles.Clear();

        // Destroyed last, after the iterators registered on it are released.
        if (_notificationPort != IntPtr.Zero)
        {
            IOKit.IONotificationPortDestroy(_notificationPort);
            _notificationPort = IntPtr.Zero;
        }
    }
}
