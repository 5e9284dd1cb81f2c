using BelviRo.Disposable;
using Microsoft.Win32.SafeHandles;
using Serilog;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Helpers;

/// <summary>
/// Wraps the Win32 console calls for a process that may have been started without a console.
/// </summary>
[SupportedOSPlatform("windows")]
public static class Console
{
    /// <summary>
    /// A zero window handle means no console is attached to this process.
    /// </summary>
    public static bool HasConsoleWindow
    {
        get
        {
            var hwnd = Kernel32.GetConsoleWindow();
            return hwnd != 0;
        }
    }
    /// <summary>
    /// Does nothing when a console already exists; throws only if allocating a new one fails.
    /// </summary>
    public static void AllocateConsoleIfNone()
    {
        if (!HasConsoleWindow)
        {
            if (!Kernel32.AllocConsole())
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            // The standard handles are pointed at the new console's buffers so later writes and
            // reads reach it; a failure to open either one is ignored so the console stays
            // allocated.
            try
            {
                Kernel32.SetStdHandle(Kernel32.STD_HANDLE.STD_OUTPUT_HANDLE, GetConsoleStandardOutput());
            }
            catch { }
            try
            {
                Kernel32.SetStdHandle(Kernel32.STD_HANDLE.STD_INPUT_HANDLE, GetConsoleStandardInput());
            }
            catch { }
        }
    }
    /// <summary>
    /// Opens the console input buffer of the attached console; this only works after a console
    /// exists and throws on an invalid handle.
    /// </summary>
    private static unsafe nint GetConsoleStandardInput()
    {
        const uint FILE_GENERIC_READ = 0x120089;
        var hConsole = Kernel32.CreateFile("CONIN$", FILE_GENERIC_READ, (uint)(Winbase.EFileShare.FILE_SHARE_READ | Winbase.EFileShare.FILE_SHARE_WRITE),
                                    lpSecurityAttributes: null, (uint)Winbase.ECreationDisposition.OPEN_EXISTING, 0, null);
        if (hConsole == Kernel32.INVALID_HANDLE_VALUE)
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return hConsole;
    }
    /// <summary>
    /// Opens the console output buffer the same way, with write access and shared read and write.
    /// </summary>
    private static unsafe nint GetConsoleStandardOutput()
    {
        const uint FILE_GENERIC_WRITE = 0x120116;
        var hConsole = Kernel32.CreateFile("CONOUT$", FILE_GENERIC_WRITE, (uint)(Winbase.EFileShare.FILE_SHARE_READ | Winbase.EFileShare.FILE_SHARE_WRITE),
                                    lpSecurityAttributes: null, (uint)Winbase.ECreationDisposition.OPEN_EXISTING, 0, null);
        if (hConsole == Kernel32.INVALID_HANDLE_VALUE)
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return hConsole;
    }
    /// <summary>
    /// Gets a value indicating whether the current process was launched inside a new console window.
    /// </summary>
    /// <remarks>
    /// This method determines whether the process is running in a new console window by checking the number of
    /// processes attached to the current console. If the count is 1, it indicates that only the current
    /// process is attached, which typically means a new console window was created. If the count is greater than 1, it
    /// suggests that other processes are sharing the console, often indicating that the application was launched from
    /// an existing console session. If no console is attached, the method assumes the process is not running in a
    /// console window.
    /// </remarks>
    /// <returns><see langword="true"/> if the process is detected to be running in a new console window; otherwise, <see
    /// langword="false"/>.</returns>
    public static bool IsRunningInNewWindow()
    {
        // Get the list of process IDs attached to the current console
        var processList = new uint[1];
        // If GetConsoleProcessList returns 1, it means only our process is attached
        // If it returns more than 1, it means other processes are sharing the console
        var processCount = Kernel32.GetConsoleProcessList(processList, (uint)processList.Length);
        // Zero is the failure result, which is treated as no console. A one element buffer is
        // enough because only the count is compared and a larger count is still returned when the
        // buffer is too small.
        if (processCount == 0)
        {
            // No console attached - assume not in a new window
            _logger.Verbose(new Win32Exception(Marshal.GetLastPInvokeError()),
                "GetConsoleProcessList failed. Assuming no console is attached.");
            return false;
        }

        return processCount == 1;
    }
    static ILogger _logger = Log.ForContext(typeof(Console));
}
