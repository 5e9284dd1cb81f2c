/*
 * Declares P/Invoke signatures for the kernel32 console calls, along with the standard handle ids
 * and the invalid handle sentinel.
 */
using System.Runtime.InteropServices;

namespace CyriLio;

/// <summary>
/// The kernel32 console functions that Helpers.Console calls; other kernel32 members live in
/// their own files of this partial class.
/// </summary>
public static partial class Kernel32
{
    /// <summary>
    /// The handle value that CreateFile returns on failure.
    /// </summary>
    public static readonly nint INVALID_HANDLE_VALUE = -1;

    public enum STD_HANDLE : int
    {
        STD_INPUT_HANDLE = -10,
        STD_OUTPUT_HANDLE = -11,
        STD_ERROR_HANDLE = -12,
    }

    [DllImport("kernel32.dll")]
    public static extern nint GetConsoleWindow();

    /// <summary>
    /// Returns the number of attached processes; a count larger than dwProcessCount means the array
    /// was too small.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true)]
    public static extern uint GetConsoleProcessList([Out] uint[] lpdwProcessList, uint dwProcessCount);

    [DllImport("kernel32.dll", SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool AllocConsole();

    [DllImport("kernel32.dll", SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetStdHandle(STD_HANDLE nStdHandle, nint hHandle);

    /// <summary>
    /// The raw pointers let callers pass null for the security attributes and the template handle.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true, CharSet = CharSet.Unicode, EntryPoint = "CreateFileW")]
    public static extern unsafe nint CreateFile(string lpFileName, uint dwDesiredAccess, uint dwShareMode,
        void* lpSecurityAttributes, uint dwCreationDisposition, uint dwFlagsAndAttributes, void* hTemplateFile);
}
