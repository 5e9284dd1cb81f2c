/*
 * Declares the libc functions, flag values and structures used by the Linux helpers. Calls marked
 * SetLastError keep errno, so the caller can read it after a failure. Values that differ by
 * architecture come in separate forms: an ARM enum for open flags and GetSYS_VALUE for syscall
 * numbers.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.linux;

/// <summary>
/// The libc calls and constants of the Linux helpers, with the values Linux has (x86-64 and arm64).
/// </summary>
[SupportedOSPlatform("linux")]
public static partial class Libc
{
    /// <summary>
    /// Resolved through the runtime's native library probing.
    /// </summary>
    private const string LIBC = "libc";

    /// <summary>
    /// Passing SIG_DFL to signal restores the default action; SIG_ERR is what signal returns on
    /// failure.
    /// </summary>
    public static readonly nint SIG_DFL = 0;
    public static readonly nint SIG_ERR = -1;

    /// <summary>
    /// Returns a file descriptor, or -1 with errno set.
    /// </summary>
    [LibraryImport(LIBC, StringMarshalling = StringMarshalling.Utf8, SetLastError = true)]
    public static partial int open(string path, OpenFlags flags, int mode);

    /// <summary>
    /// nint stands in for size_t and ssize_t, so the count is the full native width.
    /// </summary>
    [LibraryImport(LIBC, SetLastError = true)]
    public static partial int read(int fd, nint buffer, nint count);

    [LibraryImport(LIBC, SetLastError = true)]
    public static partial long lseek(int fd, long offset, SEEK whence);

    [LibraryImport(LIBC, SetLastError = true)]
    public static partial int fcntl(int fd, F command);

    [LibraryImport(LIBC, SetLastError = true)]
    public static partial int fcntl(int fd, F command, int argument);

    /// <summary>
    /// timeout is in milliseconds; -1 waits with no limit and 0 returns at once.
    /// </summary>
    [LibraryImport(LIBC, SetLastError = true)]
    public static partial int poll([In, Out] Pollfd[] fds, ulong nfds, int timeout);

    [LibraryImport(LIBC, SetLastError = true)]
    public static partial nint signal(int signal, nint handler);

    /// <summary>
    /// With resolvedPath 0, libc allocates the result, which must be released with free below.
    /// </summary>
    [LibraryImport(LIBC, StringMarshalling = StringMarshalling.Utf8, SetLastError = true)]
    public static partial nint realpath(string path, nint resolvedPath);

    [LibraryImport(LIBC)]
    public static partial void free(nint pointer);

    /// <summary>syscall(2) with three int arguments.</summary>
    [LibraryImport(LIBC, EntryPoint = "syscall", SetLastError = true)]
    public static partial long syscall_p3(long number, int arg1, int arg2, int arg3);

    [Flags]
    public enum OpenFlags : int
    {
        O_RDONLY = 0,
        O_WRONLY = 1,
        O_RDWR = 2,
        O_NONBLOCK = 0x800,
        /// <summary>
        /// This value holds only on x86-64; arm64 uses OpenFlags_ARM.
        /// </summary>
        O_DIRECT = 0x4000, // x86-64
    }

    /// <summary>The open flags of arm64, where O_DIRECT has another value.</summary>
    [Flags]
    public enum OpenFlags_ARM : int
    {
        O_RDONLY = 0,
        O_WRONLY = 1,
        O_RDWR = 2,
        O_NONBLOCK = 0x800,
        O_DIRECT = 0x10000,
    }

    public enum SEEK : int
    {
        SET = 0,
        CUR = 1,
        END = 2,
    }

    public enum F : int
    {
        GETFD = 1,
        SETFD = 2,
        GETFL = 3,
        SETFL = 4,
    }

    public static class FD
    {
        /// <summary>
        /// Set with fcntl F.SETFD so the descriptor is closed on exec.
        /// </summary>
        public const int CLOEXEC = 1;
    }

    [Flags]
    public enum PollEvents : short
    {
        IN = 0x001,
        PRI = 0x002,
        OUT = 0x004,
    }

    /// <summary>
    /// Adds ERR, HUP and NVAL, which poll reports in revents even when they were not requested.
    /// </summary>
    [Flags]
    public enum PollREvents : short
    {
        IN = 0x001,
        PRI = 0x002,
        OUT = 0x004,
        ERR = 0x008,
        HUP = 0x010,
        NVAL = 0x020,
    }

    /// <summary>
    /// Follows struct pollfd: an int and two shorts, 8 bytes in all.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct Pollfd
    {
        public int fd;
        public PollEvents events;
        public PollREvents revents;
    }

    public enum Signal : int
    {
        SIGHUP = 1,
        SIGINT = 2,
        SIGQUIT = 3,
        SIGKILL = 9,
        SIGTERM = 15,
    }

    public enum SYS
    {
        ioprio_set,
    }

    /// <summary>The syscall number of this process's architecture (x86-64, or the generic table of arm64).</summary>
    public static long GetSYS_VALUE(SYS sys)
    {
        // Only Arm64 and X64 have numbers; any other architecture throws.
        bool arm = RuntimeInformation.ProcessArchitecture is Architecture.Arm64;
        if (!arm && RuntimeInformation.ProcessArchitecture is not Architecture.X64)
            throw new PlatformNotSupportedException($"No syscall numbers for {RuntimeInformation.ProcessArchitecture}.");
        return sys switch
        {
            SYS.ioprio_set => arm ? 30 : 251,
            _ => throw new ArgumentOutOfRangeException(nameof(sys)),
        };
    }

    public enum IOPRIO_CLASS : int
    {
        IOPRIO_CLASS_NONE = 0,
        IOPRIO_CLASS_RT = 1,
        IOPRIO_CLASS_BE = 2,
        IOPRIO_CLASS_IDLE = 3,
    }

    public const int IOPRIO_WHO_PROCESS = 1;
    private const int IOPRIO_CLASS_SHIFT = 13;

    /// <summary>
    /// The class goes in the bits from IOPRIO_CLASS_SHIFT upward and data in the low bits: best
    /// effort with level 4 gives (2 &lt;&lt; 13) | 4 = 16388.
    /// </summary>
    public static int IOPRIO_PRIO_VALUE(IOPRIO_CLASS priorityClass, int data) => ((int)priorityClass << IOPRIO_CLASS_SHIFT) | data;
}
