using BelviRo.Disposable;
using BelviRo.Messaging;
using BelviRo.Messaging.Args;
using Serilog;
using System;
using System.Runtime.Versioning;
using System.Threading;

namespace CyriLio.Platforms.linux.Helpers;

/// <summary>
/// Utility class to monitor udev events for devices and raise corresponding notifications.
/// </summary>
[SupportedOSPlatform("linux")]
public class UdevNotifications : IDisposableSafe
{
    private static readonly ILogger Logger = Log.ForContext<UdevNotifications>();
    public static readonly MessageSender<UdevNotifications, OnNotificationMessageArgs> OnAdded = new(nameof(OnAdded));
    public static readonly MessageSender<UdevNotifications, OnNotificationMessageArgs> OnRemoved = new(nameof(OnRemoved));
    public static readonly MessageSender<UdevNotifications, OnNotificationMessageArgs> OnChanged = new(nameof(OnChanged));

    private Udev.UdevSafeHandle         _udev;
    private Udev.UdevMonitorSafeHandle  _monitor;
    private Thread?                     _runLoopThread;
    private DisposableSafe              _disposableSafe;
    private string                      _subSystem;
    private string?                     _devType;

    /// <summary>
    /// Creates a new <see cref="UdevNotifications"/> instance that monitors udev events for the specified subsystem and optional device type.
    /// </summary>
    /// <param name="subSystem">The udev subsystem to monitor.</param>
    /// <param name="devType">The device type within the subsystem to monitor.</param>
    public UdevNotifications(string subSystem, string? devType = null)
    {
        if (!OperatingSystem.IsLinux())
        {   // Check that the OS is Linux before proceeding
            throw new PlatformNotSupportedException("Udev notifications are only supported on Linux.");
        }
        if (string.IsNullOrEmpty(subSystem))
        {
            throw new ArgumentNullException(nameof(subSystem));
        }
        
        // The disposal helper is created first so that the run loop can check IsDisposed from its
        // very first iteration.
        _disposableSafe = new(this);

        _subSystem = subSystem;
        _devType = devType;
        _udev = Udev.udev_new();
        if (_udev.IsInvalid)
        {
            throw new InvalidOperationException("Failed to create udev context.");
        }
        _monitor = Udev.udev_monitor_new_from_netlink(_udev, "udev");
        if (_monitor.IsInvalid)
        {
            // Each failure path releases whatever native handles were already created before
            // throwing, because Dispose will never run on an object whose constructor threw.
            _udev.Dispose();
            throw new InvalidOperationException("Failed to create udev monitor.");
        }
        // Set filters for the types of devices you're interested in
        if (Udev.udev_monitor_filter_add_match_subsystem_devtype(_monitor, subSystem, devType) < 0)
        {
            _monitor.Dispose();
            _udev.Dispose();
            throw new InvalidOperationException("Failed to add filter to udev monitor.");
        }
        // Start monitoring
        if (Udev.udev_monitor_enable_receiving(_monitor) < 0)
        {
            _monitor.Dispose();
            _udev.Dispose();
            throw new InvalidOperationException("Failed to enable receiving on udev monitor.");
        }
        
        // Create backround thread to monitor udev events
        _runLoopThread = new Thread(RunLoopThread);
        _runLoopThread.IsBackground = true; // Set the thread as a background thread
        _runLoopThread.Start();
    }

    /// <summary>
    /// Runs a loop that polls the udev monitor for events and raises corresponding notifications when events occur.
    /// </summary>
    private void RunLoopThread()
    {
        try
        {
            // The monitor fd is fetched once; the handle stays open until DisposeNative has joined
            // this thread.
            int monitorFd = Udev.udev_monitor_get_fd(_monitor);
            
            while (!_disposableSafe.IsDisposed)
            {
                // Prepare a pollfd structure
                var pfd = new Libc.Pollfd[1];
                pfd[0] = new Libc.Pollfd
                {
                    fd = monitorFd,
                    events = Libc.PollEvents.IN | Libc.PollEvents.PRI,
                    revents = 0
                };

                // Poll the file descriptor for events with a timeout of 1000ms
                var result = Libc.poll(pfd, 1, 1000);
                // A poll error ends the loop for good: no further events are delivered for this
                // instance.
                if (result < 0)
                {
                    Logger.Warning("Error polling udev monitor. Not processing additional notifications.");
                    return;
                }

                if (result == 0)
                {   // Timeout occurred
                    continue;
                }

                // ERR, HUP or NVAL log a warning and end the loop for good, like a poll error.
                if ((pfd[0].revents & (Libc.PollREvents.ERR | Libc.PollREvents.HUP | Libc.PollREvents.NVAL)) != 0)
                {
                    Logger.Warning("Error polling udev monitor. (revents: {revents}) Not processing additional notifications.", pfd[0].revents);
                    return;
                }

                if ((pfd[0].revents & (Libc.PollREvents.IN | Libc.PollREvents.PRI)) != 0)
                {
                    // The device handle is disposed at the end of each iteration, including the
                    // continue paths.
                    using var device = Udev.udev_monitor_receive_device(_monitor);
                    if (device.IsInvalid)
                    {
                        continue;
                    }
                    
                    var syspath = Udev.udev_device_get_syspath(device);
                    var sysName = Udev.udev_device_get_sysname(device);
                    var devPath = Udev.udev_device_get_devpath(device);
                    var devNode = Udev.udev_device_get_devnode(device);
                    // If the event carries no devtype or subsystem, the values given to the
                    // constructor are used instead.
                    var devType = Udev.udev_device_get_devtype(device) ?? _devType;
                    var subSystem = Udev.udev_device_get_subsystem(device) ?? _subSystem;
                    var driver = Udev.udev_device_get_driver(device);
                    var action = Udev.udev_device_get_action(device);
                    var devNum = Udev.udev_device_get_devnum(device);

                    var fs_usage = Udev.udev_device_get_property_value(device, "ID_FS_USAGE");
                    var fs_type = Udev.udev_device_get_property_value(device, "ID_FS_TYPE");

                    Logger.Debug("");
                    Logger.Debug("* Udev device event: {Action} ({rEvents})", action, pfd[0].revents);
                    Logger.Debug("  - Syspath: {Syspath}", syspath);
                    Logger.Debug("  - Sysname: {Sysname}", sysName);
                    Logger.Debug("  - Devpath: {Devpath}", devPath);
                    Logger.Debug("  - Devnode: {Devnode}", devNode);
                    Logger.Debug("  - Devtype: {Devtype}", devType);
                    Logger.Debug("  - Subsystem: {Subsystem}", subSystem);
                    Logger.Debug("  - Driver: {Driver}", driver);
                    Logger.Debug("  - Devnum: 0x{Devnum:X16}", devNum);
                    Logger.Debug("");

                    // Ignore typical udev key-value property messages that have no action
                    if (syspath is null || sysName is null || devPath is null || subSystem is null || action is null)
                    {
                        Logger.Warning("Received incomplete udev device event ({action}). Skipping.", action ?? "?");
                        continue;
                    }

                    if (action == "add")
                    {
                        OnAdded.SendMessage(new OnNotificationMessageArgs(this)
                        {
                            Action = action,
                            SysPath = syspath,
                            SysName = sysName,
                            DevPath = devPath,
                            DevNode = devNode,
                            DevType = devType,
                            SubSystem = subSystem,
                            DevNum = devNum,
                            FsUsage = fs_usage,
                            FsType = fs_type,
                        });
                    }
                    else if (action == "remove")
                    {
                        OnRemoved.SendMessage(new OnNotificationMessageArgs(this)
                        {
                            Action = action,
                            SysPath = syspath,
                            SysName = sysName,
                            DevPath = devPath,
                            DevNode = devNode,
                            DevType = devType,
                            SubSystem = subSystem,
                            DevNum = devNum,
                            FsUsage = fs_usage,
                            FsType = fs_type,
                        });
                    }
                    else if (action == "change")
                    {
                        OnChanged.SendMessage(new OnNotificationMessageArgs(this)
                        {
                            Action = action,
                            SysPath = syspath,
                            SysName = sysName,
                            DevPath = devPath,
                            DevNode = devNode,
                            DevType = devType,
                            SubSystem = subSystem,
                            DevNum = devNum,
                            FsUsage = fs_usage,
                            FsType = fs_type,
                        });
                    }
                    else 
                    {
                        // Actions other than add, remove and change, such as bind, are only
                        // logged.
                        Logger.Debug("Unhandled udev device action: {Action}", action);
                    }
                }
            }
        }
        catch (Exception ex)
        {
            Logger.Warning(ex, "Error in run loop. Not processing additional notifications.");
        }
        finally
        {
            Logger.Debug("Run loop exited.");
        }
    }

    /// <summary>
    /// Disposes the <see cref="UdevNotifications"/> instance and releases all resources.
    /// </summary>
    public void Dispose()
    {
        _disposableSafe.Dispose();
    }

    public void DisposeManaged()
    {
    }

    public void DisposeNative()
    {
        // Wait up to 10 seconds for the run loop thread to exit
        if (!_runLoopThread!.Join(10000))
        {
            Logger.Warning("Run loop thread did not exit within 10 seconds.");
        }
        else
        {
            _monitor.Dispose();
            _udev.Dispose();
        }
    }

    /// <summary>
    /// Represents the event args for an udev event
    /// </summary>
    public class OnNotificationMessageArgs : MessageArgs<UdevNotifications>
    {
        internal OnNotificationMessageArgs(UdevNotifications sender) : base(sender)
        {
        }

        /// <summary>
        /// The type of event that occurred ("add", "remove", or "change").
        /// </summary>
        public required string Action { get; init; }

        /// <summary>
        /// The full path within the sysfs filesystem where the device is located.
        /// </summary>
        public required string SysPath { get; init; }

        /// <summary>
        /// The name of the kernel object representing the device.
        /// </summary>
        public required string SysName { get; init; }

        /// <summary>
        /// The path of the device node in the udev device tree.
        /// </summary>
        public required string DevPath { get; init; }

        /// <summary>
        /// The path of the device node in the /dev directory.
        /// </summary>
        public required string DevNode { get; init; }

        /// <summary>
        /// The type of device (e.g., block, character).
        /// </summary>
        public required string DevType { get; init; }

        /// <summary>
        /// The subsystem the device belongs to (e.g., usb, block).
        /// </summary>
        public required string SubSystem { get; init; }

        /// <summary>
        /// The device's unique number (major/minor numbers).
        /// </summary>
        public required ulong DevNum { get; init; }

        /// <summary>
        /// The filesystem usage of the device (only for filesystems).
        /// </summary>
        public required string? FsUsage { get; init; }

        /// <summary>
        /// The filesystem type of the device (only for filesystems).
        /// </summary>
        public required string? FsType { get; init; }
    }
} 
