using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.macos;

/// <summary>
/// Contains P/Invoke references to libc.
/// </summary>
[SupportedOSPlatform("macos")]
public static partial class Libc
{
    /// <summary>
    /// Every import in this class binds to this name, so all entry points resolve from the same
    /// library.
    /// </summary>
    private const string LIBC = "libc";

    /// <summary>
    /// Specifies interrupt signal.
    /// </summary>
    public const int SIGINT = 2;

    /// <summary>
    /// Length of the mount name arrays in <see cref="StatFs64"/>.
    /// Matches libc's MAXPATHLEN.
    /// </summary>
    public const int StatFs64MountedNameLength = 1024;

    /// <summary>
    /// Passing SIG_DFL to signal restores the default action for that signal.
    /// </summary>
    public static readonly nint SIG_DFL = 0;
    /// <summary>
    /// signal returns SIG_ERR on failure; compare its result against this value, not against zero.
    /// </summary>
    public static readonly nint SIG_ERR = -1;

    /// <summary>
    /// The load is deferred until the first access of the value and runs at most once, even under
    /// concurrent access.
    /// </summary>
    private static readonly Lazy<nint> _lib = new(() => NativeLibrary.Load(LIBC));

    [LibraryImport(LIBC, EntryPoint = "free")]
    internal static partial void free(nint pointer);

    [LibraryImport(LIBC, EntryPoint = "close")]
    internal static partial int close(int fileDescriptor);

    [LibraryImport(LIBC, EntryPoint = "realpath", SetLastError = true)]
    internal static partial nint realpath(nint path, nint resolvedPath);

    /// <summary>
    /// Returns the previous handler; a managed delegate passed as the handler must stay rooted
    /// while it is installed.
    /// </summary>
    [LibraryImport(LIBC, EntryPoint = "signal", SetLastError = true)]
    public static partial nint signal(int signal, nint handler);

    /// <summary>
    /// Returns -1 on failure, with the error read through Marshal.GetLastPInvokeError.
    /// </summary>
    [LibraryImport(LIBC, SetLastError = true)]
    public static partial int fcntl(int fd, FcntlCommand cmd, int arg);

    #region enum FcntlCommand

    /// <summary>
    /// Specifies the command for a file control operation.
    /// </summary>
    public enum FcntlCommand : int
    {
        /// <summary>
        /// An arg of 1 turns caching off for the descriptor and 0 turns it back on.
        /// </summary>
        F_NOCACHE = 48 /* turn data caching off/on for this fd */
    }

    #endregion
    #region enum OpenFlags

    /// <summary>
    /// Specifies the flags for the open function.
    /// </summary>
    [Flags]
    public enum OpenFlags : int
    {
        /// <summary>
        /// O_RDONLY is zero, so HasFlag(O_RDONLY) is always true; test the access mode with
        /// O_ACCMODE instead.
        /// </summary>
        O_RDONLY = 0, /* open for reading only */
        O_WRONLY = 1, /* open for writing only */
        O_RDWR = 2, /* open for reading and writing */
        /// <summary>
        /// Mask the flags with this to get one of the three access modes, e.g. (flags &amp;
        /// O_ACCMODE) == O_RDWR.
        /// </summary>
        O_ACCMODE = 3, /* mask for above modes */
        O_NONBLOCK = 4, /* no delay */
        O_APPEND = 8, /* set append mode */
        O_SHLOCK = 16, /* open with shared file lock */
        O_EXLOCK = 32, /* open with exclusive file lock */
        O_ASYNC = 64, /* signal pgrp when data ready */
        O_NOFOLLOW = 256, /* don't follow symlinks */
        O_CREAT = 512, /* create if nonexistent */
        O_TRUNC = 1024, /* truncate to zero length */
        O_EXCL = 2048, /* error if already exists */
        O_EVTONLY = 32768, /* descriptor requested for event notifications only */
        O_NOCTTY = 131072, /* don't assign controlling terminal */
        O_DIRECTORY = 1048576, /* restrict open to only directories */
        O_SYMLINK = 2097152, /* allow open of symlinks */
        O_DSYNC = 4194304, /* synchronous writes */
        O_CLOEXEC = 16777216, /* implicitly set FD_CLOEXEC */
        O_NOFOLLOW_ANY = 536870912, /* no symlinks allowed anywhere in the path */
        O_EXEC = 1073741824, /* if _POSIX_VERSION is defined in <unistd.h> */
        /// <summary>
        /// This value is O_EXEC combined with O_DIRECTORY (1073741824 + 1048576), so it overlaps
        /// both flags.
        /// </summary>
        O_SEARCH = 1074790400, /* to set flags used by pre-IEEE Std 1003.1-2008 systems; opened for searching */
    }

    #endregion
    #region enum FileModes

    /// <summary>
    /// Permission bits for the mode argument of open; the values are octal in C and hex here.
    /// </summary>
    [Flags]
    public enum FileModes : int
    {
        S_ISUID = 0x0800, // set user id on execution
        S_ISGID = 0x0400, // set group id on execution
        S_ISVTX = 0x0200, // save swapped text even after use

        S_IRUSR = 0x0100, // read permission, owner
        S_IWUSR = 0x0080, // write permission, owner
        S_IXUSR = 0x0040, // execute/search permission, owner
        S_IRGRP = 0x0020, // read permission, group
        S_IWGRP = 0x0010, // write permission, group
        S_IXGRP = 0x0008, // execute/search permission, group
        S_IROTH = 0x0004, // read permission, other
        S_IWOTH = 0x0002, // write permission, other
        S_IXOTH = 0x0001, // execute/search permission, other
        /// <summary>
        /// Combined owner bits: 0x0100 | 0x0080 | 0x0040 = 0x01C0, which is 0700 in octal.
        /// </summary>
        S_IRWXU = (S_IRUSR | S_IWUSR | S_IXUSR),
        S_IRWXG = (S_IRGRP | S_IWGRP | S_IXGRP),
        S_IRWXO = (S_IROTH | S_IWOTH | S_IXOTH)
    }

    #endregion
    #region struct StatFs64

    /// <summary>
    /// Matches libc's statfs64 structure.
    /// </summary>
    /// <remarks>
    /// This lays it out explicitly using <see cref="StructLayoutAttribute.Size"/>. This could be done
    /// with <see cref="MarshalAsAttribute"/> and <see cref="UnmanagedType.ByValArray"/>, but for some
    /// reason the array is not correctly marshaled.
    /// </remarks>
    [StructLayout(LayoutKind.Sequential, Pack = 8, Size = 2168)]
    public unsafe struct StatFs64
    {
        /// <summary>
        /// Fundamental file system block size.
        /// </summary>
        public uint BlockSize;

        /// <summary>
        /// Optimal transfer block size.
        /// </summary>
        public int OptimalTransferBlockSize;

        /// <summary>
        /// Total data blocks in file system
        /// </summary>
        public ulong TotalDataBlocks;

        /// <summary>
        /// Free blocks in file system.
        /// </summary>
        public ulong FreeBlocks;

        /// <summary>
        /// Free blocks available to non-superuser.
        /// </summary>
        public ulong FreeBlocksAvailableToNonSuperuser;

        /// <summary>
        /// Total file nodes in file system
        /// </summary>
        public ulong TotalFileNodes;

        /// <summary>
        /// Free file nodes in file system.
        /// </summary>
        public ulong FreeFileNodes;

        /// <summary>
        /// File system ID.
        /// </summary>
        public fixed int FileSystemId[2];

        /// <summary>
        /// User that mounted the file system.
        /// </summary>
        public uint OwnerUserId;

        /// <summary>
        /// Type of filesystem.
        /// </summary>
        public uint FileSystemType;

        /// <summary>
        /// Copy of mount exported flags.
        /// </summary>
        public uint Flags;

        /// <summary>
        /// File system subtype.
        /// </summary>
        public uint FileSystemSubtype;

        /// <summary>
        /// File system type name.
        /// </summary>
        public fixed byte FileSystemTypeName[16];

        /// <summary>
        /// Mount point.
        /// </summary>
        public fixed byte MountedOnName[StatFs64MountedNameLength];

        /// <summary>
        /// Mounted filesystem.
        /// </summary>
        public fixed byte MountedFromName[StatFs64MountedNameLength];

        /// <summary>
        /// For future use.
        /// </summary>
        public fixed uint Reserved[8];
    }

    #endregion
}
