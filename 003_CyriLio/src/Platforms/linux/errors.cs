/*
 * Gives names to a few POSIX errno values for comparing native error codes.
 */
namespace CyriLio.Platforms.linux;

public class Errors
{
    public enum POSIX
    {
        EPERM = 1,
        ENOENT = 2,
        EIO = 5,
        EACCES = 13
    }
}
