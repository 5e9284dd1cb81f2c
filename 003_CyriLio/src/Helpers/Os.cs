using CyriLio.SafeHandles;
using BelviRo.Disposable;
using Serilog;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using static CyriLio.Kernel32;
using static CyriLio.Ntdll;
using CyriLio.User32_;

namespace CyriLio.Helpers;

/// <summary>
/// Static helpers around Kernel32 and Ntdll for process, thread and system queries on Windows.
/// </summary>
[SupportedOSPlatform("windows")]
public static class Os
{
    /// <summary>
    /// Turns off WOW64 file system redirection for the calling thread until the returned context is
    /// disposed, which restores the saved state. The result of the disable call is discarded, so
    /// the context is returned even if it failed.
    /// </summary>
    public static DisposableContext UsingNoFileRedirection()
    {
        _ = Kernel32.Wow64DisableWow64FsRedirection(out nint oldValue);
        return new DisposableContext(() =>
        {
            _ = Kernel32.Wow64RevertWow64FsRedirection(oldValue);
        }, throwOnFirstException: true);
    }
    /// <summary>
    /// Begins background mode for the current thread and returns a context that ends it. The
    /// priority read before the begin call is set again right after, so the regular thread priority
    /// stays as it was while background mode stays on. Failures are only logged at debug level.
    /// </summary>
    public static unsafe DisposableContext UsingBackgroundIoOnThread()
    {
        const int THREAD_MODE_BACKGROUND_BEGIN = 0x00010000;
        const int THREAD_MODE_BACKGROUND_END = 0x00020000;
        // set thread I/O priority to background
        var currentPriority = Kernel32.GetThreadPriority(Kernel32.GetCurrentThread());
        // Background begin and end must be issued on the same thread that owns the mode, so the
        // context has to be disposed on this thread.
        if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), THREAD_MODE_BACKGROUND_BEGIN))
        {
            _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()),
                            "Failed to set thread priority to THREAD_MODE_BACKGROUND_BEGIN.");
        }
        // restore the original thread priority if it was set
        if (currentPriority != Kernel32.THREAD_PRIORITY_ERROR_RETURN)
        {
            if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), currentPriority))
            {
                _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()),
                                "Failed to restore thread priority after setting to THREAD_MODE_BACKGROUND_BEGIN.");
            }
        }

        // On dispose the current priority is read again, since it may have changed while the scope
        // was open, and restored after background mode ends.
        return new DisposableContext(() =>
        {
            currentPriority = Kernel32.GetThreadPriority(Kernel32.GetCurrentThread());
            if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), THREAD_MODE_BACKGROUND_END))
            {
                _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()),
                                "Failed to set thread priority to THREAD_MODE_BACKGROUND_END.");
            }
            // restore the original thread priority if it was set
            if (currentPriority != Kernel32.THREAD_PRIORITY_ERROR_RETURN)
            {
                if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), currentPriority))
                {
                    _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()),
                                    "Failed to restore thread priority after setting to THREAD_MODE_BACKGROUND_END.");
                }
            }
        }, throwOnFirstException: true);
    }
    /// <summary>
    /// Same begin step as the scoped form but without a context; the caller has to call
    /// EndBackgroundIoOnThread on the same thread.
    /// </summary>
    public static unsafe void StartBackgroundIoOnThread()
    {
        const int THREAD_MODE_BACKGROUND_BEGIN = 0x00010000;
        var currentPriority = Kernel32.GetThreadPriority(Kernel32.GetCurrentThread());
        // set thread I/O priority to background
        if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), THREAD_MODE_BACKGROUND_BEGIN))
        {
            _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()),
                            "Failed to set thread priority to THREAD_MODE_BACKGROUND_BEGIN.");
        }
        // restore the original thread priority if it was set
        if (currentPriority != Kernel32.THREAD_PRIORITY_ERROR_RETURN)
        {
            if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), currentPriority))
            {
                _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()),
                                "Failed to restore thread priority after setting to THREAD_MODE_BACKGROUND_BEGIN.");
            }
        }
    }
    /// <summary>
    /// Ends background mode for the current thread and puts back the priority that was read just
    /// before.
    /// </summary>
    public static unsafe void EndBackgroundIoOnThread()
    {
        const int THREAD_MODE_BACKGROUND_END = 0x00020000;
        var currentPriority = Kernel32.GetThreadPriority(Kernel32.GetCurrentThread());
        if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), THREAD_MODE_BACKGROUND_END))
        {
            _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()),
                            "Failed to set thread priority to THREAD_MODE_BACKGROUND_END.");
        }
        // restore the original thread priority if it was set
        if (currentPriority != Kernel32.THREAD_PRIORITY_ERROR_RETURN)
        {
            if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), currentPriority))
            {
                _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()),
                                "Failed to restore thread priority after setting to THREAD_MODE_BACKGROUND_END.");
            }
        }
    }
    /// <summary>
    /// Tells all top level windows that the environment block changed. Each hung window is skipped
    /// and each recipient gets up to 5000 milliseconds, and the result is ignored.
    /// </summary>
    public static void BroadcastEnvironmentChange()
    {
        const uint WM_SETTINGCHANGE = 0x1a;
        _ = User32.SendMessageTimeout(User32.HWND_BROADCAST
                    , WM_SETTINGCHANGE
                    , IntPtr.Zero
                    , "Environment"
                    , User32.SMTO.ABORTIFHUNG
                    , 5000
                    , out _
            );
    }
    /// <summary>
    /// Gets the current thread's priority. <br/>
    /// The base priority of a thread is calculated by combining the process priority class with the thread priority.
    /// </summary>
    /// <returns>
    /// The priority value of the current thread, which can be one of the following values: <br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_ABOVE_NORMAL"/>: Priority is 1 step above the priority class.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_BELOW_NORMAL"/>: Priority is 1 step below the priority class.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_HIGHEST"/>: Priority is 2 steps above the priority class.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_IDLE"/>: The lower bound for thread priority.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_LOWEST"/>: Priority is 2 steps below the priority class.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_NORMAL"/>: The default priority class.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_TIME_CRITICAL"/>: The upper bound for thread priority.
    /// </returns>
    /// <exception cref="Win32Exception"></exception>
    public static unsafe int GetThreadPriority()
    {
        // The error return value is distinct from every valid priority, so it alone signals
        // failure.
        var p = Kernel32.GetThreadPriority(Kernel32.GetCurrentThread());
        if (p == Kernel32.THREAD_PRIORITY_ERROR_RETURN)
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return p;
    }
    /// <summary>
    /// Sets the priority of the current thread.
    /// </summary>
    /// <param name="priority">
    /// <para>
    /// The new priority for the thread. This value can be one of the following:<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_IDLE"/>: The lower bound for thread priority.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_LOWEST"/>: Priority is 2 steps below the thread's base priority.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_BELOW_NORMAL"/>: Priority is 1 step below the thread's base priority.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_NORMAL"/>: The default priority for the thread's base priority.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_ABOVE_NORMAL"/>: Priority is 1 step above the thread's base priority.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_HIGHEST"/>: Priority is 2 steps above the thread's base priority.<br/>
    /// - <see cref="Kernel32.THREAD_PRIORITY_TIME_CRITICAL"/>: The upper bound for thread priority.
    /// </para>
    /// </param>
    /// <returns>True if the thread priority was successfully set; otherwise, false.</returns>
    public static unsafe bool SetThreadPriority(int priority)
    {
        // Failure is reported through the return value and a debug log, never an exception.
        if (!Kernel32.SetThreadPriority(Kernel32.GetCurrentThread(), priority))
        {
            // Log the failure to set the thread priority and return false.
            _logger.Debug(new Win32Exception(Marshal.GetLastWin32Error()), "Failed to set thread priority.");
            return false;
        }
        return true;
    }

    /// <summary>
    /// Suspends the specified process by suspending all of its threads.
    /// </summary>
    /// <param name="pid">The process ID of the process to suspend.</param>
    /// <returns><c>true</c> if the process was successfully suspended (or was already suspended), <c>false</c> if the process does
    /// not exist or there was an error during the process.</returns>
    public static unsafe bool TrySuspendProcess(int pid)
    {
        Process proc;
        try
        {
            proc = Process.GetProcessById(pid);
        }
        catch (Exception)
        {
            // process does not exist
            return false;
        }
        using (proc)
        {
            // An empty process name is treated as an exited process.
            if (proc.ProcessName == "") return false; // process exited
            IEnumerable<ProcessThread> processThreads;
            try
            {
                // The thread list is copied right away because reading it can throw once the
                // process exits.
                processThreads = proc.Threads.Cast<ProcessThread>().ToArray();
            }
            catch { return false; } // process exited

            // enumerates all of the process threads and suspends them
            foreach (ProcessThread pt in processThreads)
            {
                // Threads that cannot be opened, for example ones that exited or are denied, are
                // skipped without failing the call.
                var hThread = Kernel32.OpenThread(Kernel32.ThreadAccess.SUSPEND_RESUME, false, (uint)pt.Id);
                if (hThread == IntPtr.Zero)
                {
                    continue;
                }
                // each process contains a collection of objects called threads. A thread is the unit of execution in a process.
                // SuspendThread suspends the thread.
                // When a thread is suspended, the thread's execution is deferred until the thread is resumed.
                _ = Kernel32.SuspendThread(hThread);
                Kernel32.CloseHandle((void*)hThread);
            }

            // the OS may resume some threads, so we need to check if they all suspended, if not, try again
            while (!EnsureSuspended(proc))
            {
            }

            return true;
        }
    }
    /// <summary>
    /// Probes each thread by suspending it once more. A previous count above zero means it was
    /// already suspended, so the extra suspend is undone. A previous count of zero means it was
    /// running and stays suspended from this probe, and the pass returns false so the caller checks
    /// again. If reading the threads fails, true is returned, which ends the caller's loop.
    /// </summary>
    private static unsafe bool EnsureSuspended(Process proc)
    {
        var result = true;
        IEnumerable<ProcessThread> processThreads;
        try
        {
            processThreads = proc.Threads.Cast<ProcessThread>().ToArray();
        }
        catch { return result; }
        foreach (ProcessThread pt in processThreads)
        {
            var hThread = Kernel32.OpenThread(Kernel32.ThreadAccess.SUSPEND_RESUME, false, (uint)pt.Id);
            if (hThread == IntPtr.Zero)
            {
                continue;
            }
            var count = Kernel32.SuspendThread(hThread);
            if (count > 0)
            {
                _ = Kernel32.ResumeThread(hThread);
            }
            else
            {
                result = false;
            }
            Kernel32.CloseHandle((void*)hThread);
        }
        return result;
    }
    /// <summary>
    /// Resumes a process by resuming all of its threads.
    /// </summary>
    /// <param name="pid">The process ID of the process to resume.</param>
    /// <returns><c>true</c> if the process was successfully resumed (or was already resumed), <c>false</c> if the process does
    /// not exist or there was an error during the process.</returns>
    public static unsafe bool TryResumeProcess(int pid)
    {
        Process proc;
        try
        {
            proc = Process.GetProcessById(pid);
        }
        catch (Exception)
        {
            return false;
        }
        using (proc)
        {
            if (proc.ProcessName == string.Empty) return false;
            IEnumerable<ProcessThread> processThreads;
            try
            {
                processThreads = proc.Threads.Cast<ProcessThread>().ToArray();
            }
            catch { return false; }

            foreach (ProcessThread pt in processThreads)
            {
                var hThread = Kernel32.OpenThread(Kernel32.ThreadAccess.SUSPEND_RESUME, false, (uint)pt.Id);
                if (hThread == IntPtr.Zero)
                {
                    continue;
                }
                _ = Kernel32.ResumeThread(hThread);
                Kernel32.CloseHandle((void*)hThread);
            }
        }
        return true;
    }
    /// <summary>
    /// Sets the I/O priority of a specified process.
    /// </summary>
    /// <param name="pid"></param>
    /// <param name="ioPriority">The I/O priority of the process.</param>
    /// <returns><c>true</c> if the I/O priority was successfully set, <c>false</c> if the process does
    /// not exist or there was an error during the process.</returns>
    public static unsafe bool SetProcessIoPriority(int pid, Ntdll.IO_PRIORITY_HINT ioPriority)
    {
        Process proc;
        try
        {
            proc = Process.GetProcessById(pid);
        }
        catch (Exception)
        {
            // process does not exist
            return false;
        }
        using (proc)
        {
            var priority = (int)ioPriority;
            void* hProcess;
            try
            {
                hProcess = proc.Handle.ToPointer();
            }
            catch (Exception)
            {
                return false;
            }
            var res = NtSetInformationProcess(hProcess,
                                               Ntdll.PROCESS_INFORMATION_CLASS.ProcessIoPriority,
                                               (void*)&priority,
                                               (uint)sizeof(int));
            if (res != 0)
            {
                return false;
            }
        }
        return true;
    }
    /// <summary>
    /// Sets the memory priority (paging priority) of a specified process.
    /// </summary>
    /// <param name="pid"></param>
    /// <param name="memoryPriority">The memory priority of the process.</param>
    /// <returns><c>true</c> if the memory priority was successfully set, <c>false</c> if the process does
    /// not exist or there was an error during the process.</returns>
    public static unsafe bool SetProcessPagingPriority(int pid, Ntdll.MEMORY_PRIORITY memoryPriority)
    {
        Process proc;
        try
        {
            proc = Process.GetProcessById(pid);
        }
        catch (Exception)
        {
            // process does not exist
            return false;
        }
        using (proc)
        {
            var priority = (int)memoryPriority;
            void* hProcess;
            try
            {
                hProcess = proc.Handle.ToPointer();
            }
            catch (Exception)
            {
                return false;
            }
            var res = NtSetInformationProcess(hProcess,
                                               Ntdll.PROCESS_INFORMATION_CLASS.ProcessPagePriority,
                                               (void*)&priority,
                                               (uint)sizeof(int));
            if (res != 0)
            {
                return false;
            }
        }
        return true;
    }
    /// <summary>
    /// Retrieves information about the current operating system.
    /// </summary>
    /// <returns>The version information of the current operating system.</returns>
    /// <exception cref="Win32Exception"></exception>
    public static OSVERSIONINFOEX GetOsVersion()
    {
        // GetVersionEx requires the size field to be set to the structure size before the call.
        var lpVersionInfo = new OSVERSIONINFOEX
        {
            dwOSVersionInfoSize = (uint)Marshal.SizeOf<OSVERSIONINFOEX>()
        };
        if (!GetVersionEx(ref lpVersionInfo))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return lpVersionInfo;
    }
    /// <summary>
    /// Retrieves the product information for the current operating system.
    /// </summary>
    /// <returns>The product type of the current operating system.</returns>
    /// <exception cref="Win32Exception"></exception>
    public static PRODUCT GetOsProduct()
    {
        // Asks for the product type with version 10.0 and service pack 0.0 passed as the OS and SP
        // versions.
        if (!GetProductInfo(10, 0, 0, 0, out var pdwReturnedProductType))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return pdwReturnedProductType;
    }
    /// <summary>
    /// Performs the specified shutdown action (Logoff/Shutdown/Restart) on the local computer.
    /// </summary>
    /// <param name="flags">The shutdown action to be performed. See <see cref="Winuser.EWX"/>.</param>
    /// <param name="reason">The information that identifies the reason for this shutdowm. See <see cref="Winuser.SHTDN_REASON"/>.
    /// Use <see cref="Winuser.SHTDN_REASON.SHTDN_REASON_NONE"/> if you are using a managed shell.</param>
    /// <exception cref="Win32Exception"></exception>
    public static void ExitWindows(Winuser.EWX flags, Winuser.SHTDN_REASON reason)
    {
        if (!Winuser.ExitWindowsEx(flags, reason))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
    }
    /// <summary>
    /// Retrieves a pseudo-handle for the calling process.
    /// A pseudo-handle is a special constant that is interpreted as the current process handle.
    /// The calling process can use a pseudo-handle to specify its own process whenever a process handle is required.
    /// A pseudo-handle is not inherited by child processes.
    /// A pseudo-handle need not be closed when it is no longer needed.
    /// </summary>
    /// <returns>A <see cref="SafePseudoHandle"/> that represents a pseudo-handle for the current process.</returns>
    public static unsafe SafeHandle GetCurrentProcess()
    {
        // The pseudo-handle is wrapped so callers can treat it like any other SafeHandle.
        return new SafePseudoHandle((IntPtr)Kernel32.GetCurrentProcess());
    }
    /// <summary>
    /// Retrieves timing information for the specified process.
    /// The GetProcessTimes function returns timing information for the specified process.
    /// </summary>
    /// <param name="processHandle">A <see cref="SafeHandle"/> that represents the process handle.</param>
    /// <param name="creationTime">Creation time.</param>
    /// <param name="exitTime">Exit time of 0, if the process has not exited.</param>
    /// <param name="kernelTime">Amount of time the process has spent in kernel mode (in 100 nanosecond time units).</param>
    /// <param name="userTime">Amount of time the process has spent in user mode (in 100 nanosecond time units).</param>
    /// <exception cref="Win32Exception"></exception>
    public static void GetProcessTimes(SafeHandle processHandle, out Kernel32.FILETIME creationTime, out Kernel32.FILETIME exitTime, out Kernel32.FILETIME kernelTime, out Kernel32.FILETIME userTime)
    {
        // The raw handle is used without adding a reference, so the SafeHandle must stay open
        // during the call.
        if (!Kernel32.GetProcessTimes(processHandle.DangerousGetHandle(), out creationTime, out exitTime, out kernelTime, out userTime))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
    }

    /// <summary>
    /// Retrieves the creation time of the specified process.
    /// </summary>
    /// <param name="processHandle">A <see cref="SafeHandle"/> that represents the process handle.</param>
    /// <returns>
    /// Creation time of a process.
    /// </returns>
    /// <exception cref="Win32Exception"></exception>
    public static Kernel32.FILETIME GetProcessCreationTime(SafeHandle processHandle)
    {
        GetProcessTimes(processHandle, out var creationTime, out _, out _, out _);
        return creationTime;
    }
    /// <summary>
    /// Retrieves the creation time of the current process.
    /// </summary>
    /// <returns>
    /// Creation time of the current process.
    /// </returns>
    /// <exception cref="Win32Exception"></exception>
    public static Kernel32.FILETIME GetCurrentProcessCreationTime()
    {
        GetProcessTimes(GetCurrentProcess(), out var creationTime, out _, out _, out _);
        return creationTime;
    }
    /// <summary>
    /// Opens an existing local process object.
    /// To open a handle to another local process and obtain full access rights, you must enable the SeDebugPrivilege privilege.
    /// The handle returned by the OpenProcess function can be used in any function that requires a handle to a process object.
    /// </summary>
    /// <param name="pid">The identifier of the local process to be opened.</param>
    /// <param name="winNtProcessAccessRights">The access to the process object. This access right is checked against the security descriptor for the process.</param>
    /// <returns>A <see cref="SafeHandle"/> that represents an open handle to the specified process.</returns>
    /// <exception cref="Exception"></exception>
    public static unsafe SafeHandle OpenProcess(int pid, uint winNtProcessAccessRights)
    {
        // An invalid handle covers both a missing process and denied access, and both throw the
        // same message.
        var hProcess = new Microsoft.Win32.SafeHandles.SafeProcessHandle((IntPtr)Kernel32.OpenProcess(winNtProcessAccessRights, false, (uint)pid), ownsHandle: true);
        if (hProcess.IsInvalid)
        {
            throw new Exception("Process not found.");
        }
        return hProcess;
    }
    /// <summary>
    /// A wrapper for <see cref="OpenProcess(int, uint)"/> that allows you to use the handle in a using statement. <br/>
    /// Automatically opens the process with the specified access rights and returns an <see cref="IDisposable"/> which, when disposed, <br/>
    /// closes the process handle. <br/>
    /// Example: <br/>
    /// <code language="cs">
    /// using (Os.UsingOpenProcess(pid, Kernel32.PROCESS_QUERY_LIMITED_INFORMATION, out var hProcess))
    /// {
    ///     // use the handle
    /// }
    /// // the handle is closed when the using block ends
    /// </code>
    /// </summary>
    /// <param name="pid"></param>
    /// <param name="winNtProcessAccessRights">The access rights to open the process with. <br/></param>
    /// <param name="processHandle"></param>
    /// <returns>An <see cref="IDisposable"/> that will close the process handle when disposed. </returns>
    public static IDisposable UsingOpenProcess(int pid, uint winNtProcessAccessRights, out SafeHandle processHandle)
    {
        // The context both closes and disposes the handle; the out parameter must not be used
        // after disposal.
        var h = OpenProcess(pid, winNtProcessAccessRights);
        processHandle = h;
        return new DisposableContext(() =>
        {
            h.Close();
            h.Dispose();
        }, throwOnFirstException: true);
    }

    /// <summary>
    /// Queries the image name of the process with the specified handle.
    /// </summary>
    /// <param name="processHandle">The handle of the process to query.</param>
    /// <returns>The image name of the process.</returns>
    /// <exception cref="Win32Exception"></exception>
    public static string QueryFullProcessImageName(SafeHandle processHandle, Kernel32.PROCESS_NAME processNameFlags = Kernel32.PROCESS_NAME.WIN32)
    {
        // 32767 characters is the longest path the buffer allows for.
        var buffer = new System.Text.StringBuilder(32767);
        var capacity = buffer.Capacity;
        if (!Kernel32.QueryFullProcessImageName(processHandle.DangerousGetHandle(), processNameFlags, buffer, ref capacity))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        // On return, capacity holds the number of characters written, without the terminator, and
        // the length is trimmed to it.
        buffer.Length = capacity;
        return buffer.ToString();
    }
    /// <summary>
    /// A wrapper for <see cref="QueryFullProcessImageName(SafeHandle, Kernel32.PROCESS_NAME)" /> that allows you to query the image name of a process by its process ID and returns the result. <br/>
    /// Automatically opens the process with the <see cref="Kernel32.PROCESS_QUERY_LIMITED_INFORMATION" /> and closes it after the query is done.
    /// </summary>
    /// <param name="pid"></param>
    /// <returns></returns>
    public static string QueryFullProcessImageName(int pid, Kernel32.PROCESS_NAME processNameFlags = Kernel32.PROCESS_NAME.WIN32)
    {
        // Pid 4 is answered with a fixed name instead of opening the process.
        if (pid == 4) // no access to System process
        {
            return "System";
        }
        using var _ = UsingOpenProcess(pid, Kernel32.PROCESS_QUERY_LIMITED_INFORMATION, out var hProcess);
        return QueryFullProcessImageName(hProcess, processNameFlags);
    }
    /// <summary>
    /// A wrapper for <see cref="QueryFullProcessImageName(SafeHandle, Kernel32.PROCESS_NAME)" /> that allows you to query the image name of a process by its process ID and create time and returns the result. <br/>
    /// Automatically opens the process with the <see cref="Kernel32.PROCESS_QUERY_LIMITED_INFORMATION" /> and closes it after the query is done.
    /// </summary>
    /// <param name="pid"></param>
    /// <param name="processCreationTime"></param>
    /// <returns></returns>
    /// <exception cref="Exception"></exception>
    public static string QueryFullProcessImageName(int pid, long processCreationTime, Kernel32.PROCESS_NAME processNameFlags = Kernel32.PROCESS_NAME.WIN32)
    {
        if (pid == 4) // no access to System process
        {
            return "System";
        }
        using var _ = UsingOpenProcess(pid, Kernel32.PROCESS_QUERY_LIMITED_INFORMATION, out var hProcess);
        // Comparing creation times detects a reused pid, where a different process now has the
        // same id, and throws when they differ.
        var creationTime = GetProcessCreationTime(hProcess).ToLong();
        if (creationTime != processCreationTime)
        {
            throw new Exception("Process not found. (creation time doesn't match)");
        }
        return QueryFullProcessImageName(hProcess, processNameFlags);
    }
    /// <summary>
    /// Retrieves the up time of the current operating system.
    /// </summary>
    /// <returns>The up time of the current operating system.</returns>
    public static TimeSpan UpTime()
    {
        // Milliseconds since boot, as a 64 bit count that does not wrap the way the 32 bit tick
        // count does.
        var ms = Kernel32.GetTickCount64();
        return TimeSpan.FromMilliseconds(ms);
    }
    /// <summary>
    /// Gets information about the current system.<br/>
    /// Your application should call <see cref="GetNativeSystemInfo()"/> rather than <see cref="GetSystemInfo()"/> 
    /// in order to determine whether the 32-bit or 64-bit enhancements are installed.<br/>
    /// If your application is intended to run on a 32-bit version of Windows that does not support Windows on Windows (WOW), 
    /// you must remove any calls to the <see cref="GetSystemInfo()"/> function, and use <see cref="GetNativeSystemInfo()"/> instead. <br/>
    /// If you fail to do this, your application will likely encounter a runtime error (such as printing random memory as a string) due to the structure 
    /// of the memory returned by the call to the <see cref="GetSystemInfo()"/> function.
    /// </summary>
    /// <returns></returns>
    public static SYSTEM_INFO GetSystemInfo()
    {
        Kernel32.GetSystemInfo(out var lpSystemInfo);
        return lpSystemInfo;
    }
    /// <summary>
    /// Gets information about the current system.<br/>
    /// GetNativeSystemInfo retrieves information about the current system to an application running under WOW64. <br/>
    /// If the function is called from an application running under WOW64, 
    /// the <see cref="GetSystemInfo()"/> function returns with the system information of a 32-bit processor. 
    /// If the application calls this function, it gets the system information of the host computer.<br/>
    /// </summary>
    /// <returns></returns>
    public static SYSTEM_INFO GetNativeSystemInfo()
    {
        Kernel32.GetNativeSystemInfo(out var lpSystemInfo);
        return lpSystemInfo;
    }


    private static readonly ILogger _logger = Log.ForContext(typeof(Os));
    /// <summary>
    /// Created once on first use from the native system info and shared by the pagefile byte
    /// totals.
    /// </summary>
    public static Lazy<uint> PageSize { get; } = new Lazy<uint>(() =>
    {
        var sysInfo = GetNativeSystemInfo();
        return sysInfo.PageSize;
    });
}
