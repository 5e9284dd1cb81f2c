/*
 * Creates a new Windows Script Host shell COM object, returned as IWshShell.
 */
using IWshRuntimeLibrary;
namespace CyriLio.Com;

public static class WshShell
{
    public static IWshShell Create() => new IWshRuntimeLibrary.WshShell();
}
