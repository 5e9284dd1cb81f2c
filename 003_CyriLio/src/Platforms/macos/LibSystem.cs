using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.macos;

[SupportedOSPlatform("macos")]
public static partial class LibSystem
{
    /// <summary>
    /// All imports in this class bind to this name, so they resolve from the same library.
    /// </summary>
    private const string LIB = "libSystem.dylib";

    private static readonly Lazy<nint> _lib = new(() => NativeLibrary.Load(LIB));

    #region enum IOPOL

    /// <summary>
    /// I/O policy values passed to setiopolicy_np; higher values here do not mean higher priority.
    /// </summary>
    public enum IOPOL : int
    {
        IOPOL_DEFAULT = 0,
        IOPOL_IMPORTANT = 1,
        IOPOL_PASSIVE = 2,
        IOPOL_THROTTLE = 3,
        IOPOL_UTILITY = 4,
        IOPOL_STANDARD = 5,
    }

    #endregion
    #region enum IOPOL_TYPE

    public enum IOPOL_TYPE : int
    {
        IOPOL_TYPE_DISK = 0,
    }

    #endregion
    #region enum IOPOL_SCOPE

    public enum IOPOL_SCOPE : int
    {
        /// <summary>
        /// Process scope affects every thread, while thread scope affects only the calling thread.
        /// </summary>
        IOPOL_SCOPE_PROCESS = 0,
        IOPOL_SCOPE_THREAD = 1,
        IOPOL_SCOPE_DARWIN_BG = 2,
    }
    #endregion

    /// <summary>
    /// Defines the Quality of Service (QoS) classes for threads.
    /// </summary>
    /// <remarks>
    /// This mirrors the qos_class_t values.
    /// </remarks>
    public enum QOS_CLASS : int
    {
        /// <summary>
        /// Order the values numerically, not by their position in this list: a higher number means
        /// a higher class.
        /// </summary>
        QOS_CLASS_USER_INTERACTIVE = 0x21, // UI. Reserved for main thread.
        QOS_CLASS_USER_INITIATED = 0x19, // Triggered by UI.
        QOS_CLASS_DEFAULT = 0x15, // Default class: replaces concurrent queues with target queue=NULL.
        QOS_CLASS_UTILITY = 0x11, // E.g., network connection.
        QOS_CLASS_BACKGROUND = 0x09, // Maintenance, cleanup.
        QOS_CLASS_UNSPECIFIED = 0x00, // No QOS association.
    }

    /// <summary>
    /// Applies only to the calling thread; relative_priority must be zero or negative, and the call
    /// returns an error code rather than -1.
    /// </summary>
    [LibraryImport(LIB, SetLastError = true)]
    public static partial int pthread_set_qos_class_self_np(QOS_CLASS qos_class, int relative_priority);

    [LibraryImport(LIB, SetLastError = true)]
    internal static partial int setiopolicy_np(IOPOL_TYPE iotype, IOPOL_SCOPE scope, IOPOL policy);

    /// <summary>
    /// bufferSize is in-out: if the buffer is too small, it receives the required size and the call
    /// returns -1.
    /// </summary>
    [LibraryImport(LIB)]
    internal static unsafe partial int _NSGetExecutablePath(byte* buffer, ref uint bufferSize);
}
