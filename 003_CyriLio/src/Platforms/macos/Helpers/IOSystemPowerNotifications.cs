using System.Runtime.Versioning;
using Serilog;

namespace CyriLio.Platforms.macos.Helpers;

/// <summary>
/// Answers the system's sleep queries: while <see cref="CanSleep"/> is false an idle sleep request
/// (kIOMessageCanSystemSleep) is refused; a forced sleep (kIOMessageSystemWillSleep) is always
/// acknowledged, since it cannot be refused.
/// </summary>
[SupportedOSPlatform("macos")]
public static class IOSystemPowerNotifications
{
    private static readonly ILogger _logger = Log.ForContext(typeof(IOSystemPowerNotifications));
    private static volatile bool _canSleep = true;
    private static readonly Lazy<bool> _registered = new(Register);
    /// <summary>
    /// Kept referenced for the life of the process, as native code holds a pointer to it.
    /// </summary>
    private static IOKit.IOServiceInterestCallback? _callback;
    private static uint _rootPowerDomain;

    /// <summary>
    /// The first set registers for the system power messages.
    /// </summary>
    public static bool CanSleep
    {
        get => _canSleep;
        set
        {
            _canSleep = value;
            _ = _registered.Value;
        }
    }

    private static bool Register()
    {
        _callback = OnPowerMessage;
        _rootPowerDomain = IOKit.IORegisterForSystemPower(nint.Zero, out nint notificationPort, _callback, out _);
        if (_rootPowerDomain == 0)
        {
            _logger.Warning("Failed to register for system power notifications.");
            return false;
        }

        // The messages arrive on the run loop the port's source is added to, so a background thread
        // runs one for them.
        new Thread(() =>
        {
            CoreFoundation.CFRunLoopAddSource(CoreFoundation.CFRunLoopGetCurrent(), IOKit.IONotificationPortGetRunLoopSource(notificationPort),
                CoreFoundation.kCFRunLoopDefaultMode.Value.Handle.DangerousGetHandle());
            CoreFoundation.CFRunLoopRun();
        })
        {
            Name = "IOSystemPowerNotificationsRunLoop",
            IsBackground = true
        }.Start();
        return true;
    }

    private static void OnPowerMessage(nint refCon, uint service, uint messageType, nint messageArgument)
    {
        switch (messageType)
        {
            case IOKit.kIOMessageCanSystemSleep:
                if (_canSleep)
                {
                    IOKit.IOAllowPowerChange(_rootPowerDomain, messageArgument);
                }
                else
                {
                    _logger.Debug("Refusing idle system sleep.");
                    IOKit.IOCancelPowerChange(_rootPowerDomain, messageArgument);
                }
                break;
            case IOKit.kIOMessageSystemWillSleep:
                IOKit.IOAllowPowerChange(_rootPowerDomain, messageArgument);
                break;
        }
    }
}
