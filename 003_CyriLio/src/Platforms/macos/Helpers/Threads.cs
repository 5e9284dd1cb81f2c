using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.macos.Helpers;

[SupportedOSPlatform("macos")]
public static class Threads
{
    /// <summary>
    /// Sets the QoS class for the current thread
    /// </summary>
    /// <remarks>
    /// I/O QoS requires elevated privileges
    /// </remarks>
    /// <param name="qosClass"></param>
    /// <param name="relativePriority">-20 (lowest priority) to 20 (highest priority). Default is 0.</param>
    /// <exception cref="InvalidOperationException"></exception>
    public static void SetQosClass(LibSystem.QOS_CLASS qosClass, int relativePriority = 0)
    {
        // The range is checked here so that bad values fail as an argument error instead of a
        // native error code.
        if (relativePriority < -20 || relativePriority > 20)
        {
            throw new ArgumentOutOfRangeException(nameof(relativePriority), "Relative priority must be between -20 and 20.");
        }

        var result = LibSystem.pthread_set_qos_class_self_np(qosClass, relativePriority);

        if (result != 0)
        {
            // The error details come from the last P/Invoke error recorded after the native call.
            throw new InvalidOperationException($@"Failed to set QoS class for the current thread. ({Marshal.GetLastPInvokeError()}) ({Marshal.GetLastPInvokeErrorMessage()})");
        }
    }

    /// <summary>
    /// Sets a global or per-thread disk I/O policy for the current process or thread
    /// </summary>
    /// <remarks>
    /// Disk I/O policy does not require elevated privileges
    /// </remarks>
    /// <param name="policy"></param>
    /// <param name="scope"><see cref="LibSystem.IOPOL_SCOPE.IOPOL_SCOPE_PROCESS"/> or <see cref="LibSystem.IOPOL_SCOPE.IOPOL_SCOPE_THREAD"/></param>
    /// <exception cref="InvalidOperationException"></exception>
    public static void SetDiskIoPolicy(LibSystem.IOPOL policy, LibSystem.IOPOL_SCOPE scope = LibSystem.IOPOL_SCOPE.IOPOL_SCOPE_THREAD)
    {
        // Only the disk I/O type is set; scope chooses whether the whole process or just the
        // calling thread is affected.
        var result = LibSystem.setiopolicy_np(
            LibSystem.IOPOL_TYPE.IOPOL_TYPE_DISK,
            scope: scope,
            policy: policy);

        if (result != 0)
        {
            throw new InvalidOperationException($@"Failed to set disk I/O policy. ({Marshal.GetLastPInvokeError()}) ({Marshal.GetLastPInvokeErrorMessage()})");
        }
    }
}
