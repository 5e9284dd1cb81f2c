using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.linux.Helpers;

[SupportedOSPlatform("linux")]
public static class Threads
{
    /// <summary>
    /// Set the I/O scheduling class + priority for a task (tid).
    /// </summary>
    /// <param name="priorityClass">One of <see cref="Libc.IOPRIO_CLASS"/>.</param>
    /// <param name="priority">If <paramref name="priorityClass"/> is <see cref="Libc.IOPRIO_CLASS.IOPRIO_CLASS_RT"/> or <see cref="Libc.IOPRIO_CLASS.IOPRIO_CLASS_BE"/>, priority level 0 … 7 (0 = highest, 7 = lowest). The priority for <see cref="Libc.IOPRIO_CLASS.IOPRIO_CLASS_IDLE"/> is ignored.</param>
    public static void SetIoPriority(Libc.IOPRIO_CLASS priorityClass, int priority = 0, int pidOrTid = 0)
    {
        // Packs the scheduling class and level into the single int that ioprio_set expects.
        int ioprioValue = Libc.IOPRIO_PRIO_VALUE(priorityClass, priority);

        // A pidOrTid of 0 targets the calling thread. Any other value targets that thread or
        // process id.
        var result = Libc.syscall_p3((int)Libc.GetSYS_VALUE(Libc.SYS.ioprio_set), Libc.IOPRIO_WHO_PROCESS, pidOrTid, ioprioValue);
        if (result < 0)
        {
            var errorCode = Marshal.GetLastPInvokeError();
            var error     = Marshal.GetLastPInvokeErrorMessage();
            throw new InvalidOperationException($"Failed to set I/O priority for the thread. ({errorCode}) ({error})");
        }
        
        Logger.Debug("Set I/O priority: Class={Class} Priority={Priority} Pid={Pid}", priorityClass, priority, pidOrTid);
    }

    /// <summary>
    /// A best-effort wrapper: any failure, including permission errors, is logged at Debug level
    /// and otherwise ignored.
    /// </summary>
    public static void TrySetIoPriority(Libc.IOPRIO_CLASS cls, int prio, int pid)
    {
        try 
        {
            SetIoPriority(cls, prio, pid);
        } 
        catch (Exception ex)
        {
            Logger.Debug(ex, "Unable to set I/O priority (Class={Class} Priority={Priority} Pid={Pid}).", cls, prio, pid);
        }
    }

    private static readonly Serilog.ILogger Logger = Serilog.Log.ForContext(typeof(Threads));
} 
