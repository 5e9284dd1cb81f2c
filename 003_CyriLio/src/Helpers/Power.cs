using CyriLio.Platforms.windows.Helpers;
using Microsoft.Win32.SafeHandles;
using Serilog;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Helpers;

/// <summary>
/// Wraps device and system power state queries and the idle timer reset.
/// </summary>
[SupportedOSPlatform("windows")]
public static class Power
{
    /// <summary>
    /// Gets the power state of the specified device using IOCTL_STORAGE_GET_DEVICE_POWER_STATE.
    /// Queries the current power state of a storage device.
    /// </summary>
    /// <param name="devicePath"></param>
    /// <returns>True for ON and False for OFF</returns>
    /// <exception cref="Win32Exception"></exception>
    public static unsafe bool GetDevicePowerState(string devicePath)
    {
        // devicePath can be C:\ or \\.\USBSTOR#Disk&Ven_ScSiWay-&Prod_SCSIDisk&Rev_PMAP#...
        using var hDevice = Handles.OpenHandle(devicePath, Winbase.EFileAccess.NONE, 0);
        if (!Kernel32.GetDevicePowerState((void*)hDevice.DangerousGetHandle(), out var isOn))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return isOn;
    }
    /// <summary>
    /// Retrieves the power status of the system.
    /// </summary>
    /// <returns></returns>
    /// <exception cref="Win32Exception"></exception>
    public static Kernel32.SYSTEM_POWER_STATUS GetSystemPowerStatus()
    {
        if (!Kernel32.GetSystemPowerStatus(out var systemPowerStatus))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return systemPowerStatus;
    }
    /// <summary>
    /// Resets the system idle timer so that the computer does not go to sleep because of idleness.
    /// The display is not affected.
    /// <br/>
    /// For example, this can be called periodically during the playback of multimedia content, or
    /// while monitoring an input channel in the absense of user input.
    /// <br/>
    /// A failure is logged as a warning.
    /// </summary>
    public static void PreventSleep()
    {
        // This check guards callers that reach here on other platforms even though the class is
        // marked Windows only.
        if (!OperatingSystem.IsWindows()) return;

        // Prevent Idle-to-Sleep (monitor not affected) (Forces the system to be in the working state by resetting the system idle timer.)
        var res = Kernel32.SetThreadExecutionState(
            Kernel32.EXECUTION_STATE.ES_SYSTEM_REQUIRED
            );
        if (res == Kernel32.EXECUTION_STATE.FAILED)
        {
            _logger.Warning(new Win32Exception(Marshal.GetLastWin32Error()), "Unable to prevent sleep.");
        }
    }

    static ILogger _logger = Log.ForContext(typeof(Power));
}
