/*
 * Declares the user32 calls and winuser.h values needed to create a hidden message window, run its
 * message loop, walk and signal other windows, and request a shutdown. A window is made by filling
 * a Winuser.WndClass with a WndProc delegate and passing it to RegisterClass. The returned atom
 * then goes to CreateWindowEx. GetMessage, TranslateMessage and DispatchMessage then pump messages
 * into that delegate, which hands messages it does not handle to DefWindowProc. Winuser holds the
 * message ids, power event codes, shutdown flags and the structs these calls take.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.User32_;

/// <summary>
/// The user32 window, message and shutdown calls (winuser.h; Windows SDK values). The messages,
/// structs and shutdown codes are in <see cref="Winuser"/>.
/// </summary>
[SupportedOSPlatform("windows")]
public static partial class User32
{
    /// <summary>
    /// Shared by the imports in this class; ExitWindowsEx in Winuser names the library itself.
    /// </summary>
    private const string User32Library = "user32.dll";

    /// <summary>
    /// Passed as hWnd to SendMessageTimeout, this sends the message to every top-level window.
    /// </summary>
    public const nint HWND_BROADCAST = 0xFFFF;

    /// <summary>
    /// The flags combine by OR; NORMAL is zero, so it adds nothing when combined with another flag.
    /// </summary>
    [Flags]
    public enum SMTO : uint
    {
        NORMAL = 0x0000,
        BLOCK = 0x0001,
        ABORTIFHUNG = 0x0002,
        NOTIMEOUTIFNOTHUNG = 0x0008,
        ERRORONEXIT = 0x0020,
    }

    /// <summary>
    /// lParam is marshalled as a pointer to a NUL-terminated UTF-16 copy that lives only for the
    /// call. A zero return means failure or timeout, and Marshal.GetLastWin32Error gives the reason
    /// because SetLastError is set.
    /// </summary>
    [DllImport(User32Library, SetLastError = true, CharSet = CharSet.Unicode, EntryPoint = "SendMessageTimeoutW")]
    public static extern nint SendMessageTimeout(nint hWnd, uint Msg, nint wParam, string lParam, SMTO fuFlags, uint uTimeout, out nint lpdwResult);

    /// <summary>
    /// The Bool marshalling maps the native 4-byte BOOL. Without SetLastError, the last Win32 error
    /// is not meaningful after this call.
    /// </summary>
    [DllImport(User32Library)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetForegroundWindow(nint hWnd);

    /// <summary>
    /// The desktop window is the root of the window tree. GetWindow with GW_CHILD from it, then
    /// GW_HWNDNEXT, steps through the top-level windows.
    /// </summary>
    [DllImport(User32Library)]
    public static extern nint GetDesktopWindow();

    /// <summary>
    /// uCmd 2 is GW_HWNDNEXT and 5 is GW_CHILD.
    /// </summary>
    [DllImport(User32Library, SetLastError = true)]
    public static extern nint GetWindow(nint hWnd, uint uCmd);

    /// <summary>
    /// Returns the creating thread's id and writes the process id; it returns 0 for an invalid
    /// handle.
    /// </summary>
    [DllImport(User32Library, SetLastError = true)]
    public static extern uint GetWindowThreadProcessId(nint hWnd, out uint lpdwProcessId);

    [DllImport(User32Library)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool IsWindowEnabled(nint hWnd);

    [DllImport(User32Library)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool IsWindowVisible(nint hWnd);

    /// <summary>
    /// Returns the class atom, 0 on failure.
    /// </summary>
    [DllImport(User32Library, SetLastError = true, CharSet = CharSet.Unicode, EntryPoint = "RegisterClassW")]
    public static extern ushort RegisterClass(ref Winuser.WndClass lpWndClass);

    /// <summary>
    /// lpClassName takes the atom RegisterClass returned.
    /// </summary>
    [DllImport(User32Library, SetLastError = true, CharSet = CharSet.Unicode, EntryPoint = "CreateWindowExW")]
    public static extern nint CreateWindowEx(uint dwExStyle, nint lpClassName, string? lpWindowName, uint dwStyle,
        int X, int Y, int nWidth, int nHeight, nint hWndParent, nint hMenu, nint hInstance, nint lpParam);

    /// <summary>
    /// The result of this call is what a WndProc should return for messages it leaves to default
    /// handling.
    /// </summary>
    [DllImport(User32Library, CharSet = CharSet.Unicode, EntryPoint = "DefWindowProcW")]
    public static extern nint DefWindowProc(nint hWnd, uint Msg, nint wParam, nint lParam);

    /// <summary>
    /// Returns 0 on WM_QUIT and -1 on error.
    /// </summary>
    [DllImport(User32Library, SetLastError = true, CharSet = CharSet.Unicode, EntryPoint = "GetMessageW")]
    public static extern int GetMessage(out Winuser.MSG lpMsg, nint hWnd, uint wMsgFilterMin, uint wMsgFilterMax);

    /// <summary>
    /// Turns key messages into character messages, so call it before DispatchMessage.
    /// </summary>
    [DllImport(User32Library)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool TranslateMessage(ref Winuser.MSG lpMsg);

    /// <summary>
    /// Calls the window procedure registered for the class of lpMsg.hwnd and returns its result.
    /// </summary>
    [DllImport(User32Library, CharSet = CharSet.Unicode, EntryPoint = "DispatchMessageW")]
    public static extern nint DispatchMessage(ref Winuser.MSG lpMsg);
}

/// <summary>
/// The window messages, message structs and shutdown codes of winuser.h and reason.h.
/// </summary>
[SupportedOSPlatform("windows")]
public static partial class Winuser
{
    public enum WM : uint
    {
        TIMECHANGE = 0x001E,
        /// <summary>
        /// wParam of this message carries one of the PBT codes below.
        /// </summary>
        POWERBROADCAST = 0x0218,
        DEVICECHANGE = 0x0219,
        DWMCOLORIZATIONCOLORCHANGED = 0x0320,
    }

    /// <summary>
    /// The event codes a WM_POWERBROADCAST carries in wParam.
    /// </summary>
    public enum PBT : int
    {
        APMQUERYSUSPEND = 0x0000,
        APMQUERYSUSPENDFAILED = 0x0002,
        APMSUSPEND = 0x0004,
        APMRESUMECRITICAL = 0x0006,
        APMRESUMESUSPEND = 0x0007,
        APMBATTERYLOW = 0x0009,
        APMPOWERSTATUSCHANGE = 0x000A,
        APMOEMEVENT = 0x000B,
        APMRESUMEAUTOMATIC = 0x0012,
        /// <summary>
        /// For this code, lParam points to a POWERBROADCAST_SETTING block.
        /// </summary>
        POWERSETTINGCHANGE = 0x8013,
    }

    /// <summary>
    /// LOGOFF is zero, so it is the action when no other action bit is set. FORCE and FORCEIFHUNG
    /// are added to an action.
    /// </summary>
    [Flags]
    public enum EWX : uint
    {
        EWX_LOGOFF = 0x00000000,
        EWX_SHUTDOWN = 0x00000001,
        EWX_REBOOT = 0x00000002,
        EWX_FORCE = 0x00000004,
        EWX_POWEROFF = 0x00000008,
        EWX_FORCEIFHUNG = 0x00000010,
        EWX_RESTARTAPPS = 0x00000040,
        EWX_HYBRID_SHUTDOWN = 0x00400000,
    }

    /// <summary>
    /// A reason is one major plus one minor value, optionally with PLANNED. For example,
    /// MAJOR_SOFTWARE | MINOR_UPGRADE | FLAG_PLANNED = 0x80030003.
    /// </summary>
    [Flags]
    public enum SHTDN_REASON : uint
    {
        SHTDN_REASON_NONE = 0x00000000,
        SHTDN_REASON_MAJOR_OPERATINGSYSTEM = 0x00020000,
        SHTDN_REASON_MAJOR_SOFTWARE = 0x00030000,
        SHTDN_REASON_MAJOR_APPLICATION = 0x00040000,
        SHTDN_REASON_MINOR_MAINTENANCE = 0x00000001,
        SHTDN_REASON_MINOR_INSTALLATION = 0x00000002,
        SHTDN_REASON_MINOR_UPGRADE = 0x00000003,
        SHTDN_REASON_FLAG_PLANNED = 0x80000000,
    }

    /// <summary>
    /// The marshaller turns this delegate into a native function pointer, so the delegate must stay
    /// referenced as long as the window can receive messages.
    /// </summary>
    public delegate nint WndProc(nint hWnd, uint msg, nint wParam, nint lParam);

    /// <summary>
    /// The field order must match WNDCLASSW, which is why the layout is sequential. The two strings
    /// are passed as UTF-16 pointers.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct WndClass
    {
        public uint style;
        public WndProc lpfnWndProc;
        public int cbClsExtra;
        public int cbWndExtra;
        public nint hInstance;
        public nint hIcon;
        public nint hCursor;
        public nint hbrBackground;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string? lpszMenuName;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string lpszClassName;
    }

    /// <summary>
    /// Mirrors the native MSG, with its POINT flattened into ptX and ptY.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct MSG
    {
        public nint hwnd;
        public uint message;
        public nint wParam;
        public nint lParam;
        public uint time;
        public int ptX;
        public int ptY;
    }

    /// <summary>
    /// Returns false with the last error set on failure. Shutdown and reboot need the shutdown
    /// privilege, and the call returns before the shutdown completes.
    /// </summary>
    [DllImport("user32.dll", SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool ExitWindowsEx(EWX uFlags, SHTDN_REASON dwReason);
}
