/*
 * Groups a few POSIX error numbers as a nested enum inside an otherwise empty class.
 */
namespace CyriLio.Platforms.macos
{
    public class Errors
    {
        public Errors() { }
        //  System errors
        public enum POSIX
        {
            EPERM = 1,
            ENOENT = 2,
            EIO = 5,
            EACCES = 13
        }
    }
}
