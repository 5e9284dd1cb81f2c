namespace CyriLio.Platforms.macos;

public static partial class Libc
{
    public enum Signal : int
    {
        SIGINT = 2,
    }
}
