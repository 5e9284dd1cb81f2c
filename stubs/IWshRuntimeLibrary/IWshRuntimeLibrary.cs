// Stands in for the Windows Script Host Object Model (IWshRuntimeLibrary, the type library of
// wshom.ocx, which a project normally gets as a COM reference that builds only on Windows): the
// shell object and the shortcut interface Com/WshShell.cs and Helpers/StartMenu.cs call. Both are
// reached by late binding through IDispatch, with the dispatch ids of the type library.
using System.Runtime.InteropServices;

namespace IWshRuntimeLibrary;

[ComImport]
[Guid("F935DC21-1CF0-11D0-ADB9-00C04FD58A0B")]
[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
public interface IWshShell
{
    /// <summary>
    /// Opens the shortcut (.lnk) at PathLink, or a new one if none is there; Save writes it.
    /// </summary>
    [DispId(1002)]
    [return: MarshalAs(UnmanagedType.IDispatch)]
    IWshShortcut CreateShortcut([MarshalAs(UnmanagedType.BStr)] string PathLink);
}

[ComImport]
[Guid("F935DC23-1CF0-11D0-ADB9-00C04FD58A0B")]
[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
public interface IWshShortcut
{
    [DispId(1001)]
    string Description { get; set; }

    [DispId(1003)]
    string IconLocation { get; set; }

    [DispId(1005)]
    string TargetPath { get; set; }

    [DispId(1007)]
    string WorkingDirectory { get; set; }

    [DispId(2001)]
    void Save();
}

/// <summary>
/// The shell object; `new WshShell()` creates the WshShellClass coclass.
/// </summary>
[ComImport]
[Guid("F935DC21-1CF0-11D0-ADB9-00C04FD58A0B")]
[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
[CoClass(typeof(WshShellClass))]
public interface WshShell : IWshShell
{
}

[ComImport]
[Guid("72C24DD5-D70A-438B-8A42-98424B88AFB8")]
[ClassInterface(ClassInterfaceType.None)]
public class WshShellClass
{
}
