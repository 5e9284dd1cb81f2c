using Microsoft.Win32.SafeHandles;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using static CyriLio.Ntdll;

namespace CyriLio.Helpers;

/// <summary>
/// Wraps the system wide time, memory and pagefile queries.
/// </summary>
[SupportedOSPlatform("windows")]
public static class Performance
{
    public readonly struct SystemTimes
    {
        public TimeSpan UpTime { get; init; }
        /// <summary>
        /// Aggregate idle time of all processors on the computer (in 100 nanosecond time units).
        /// </summary>
        public Kernel32.FILETIME IdleTime { get; init; }
        /// <summary>
        /// Amount of time that the system has spent executing in Kernel mode (in 100 nanosecond time units).
        /// This time value also includes the amount of time the system has been idle.
        /// </summary>
        public Kernel32.FILETIME KernelTime { get; init; }
        /// <summary>
        /// Amount of time that the system has spent executing in User mode (in 100 nanosecond time units).
        /// </summary>
        public Kernel32.FILETIME UserTime { get; init; }
    }
    public static SystemTimes GetSystemTimes()
    {
        // Uptime is read just before the times, so the two are close but not taken at the same
        // instant.
        var upTime = Os.UpTime();
        if (!Kernel32.GetSystemTimes(out var idleTime, out var kernelTime, out var userTime))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return new SystemTimes
        {
            UpTime = upTime,
            IdleTime = idleTime,
            KernelTime = kernelTime,
            UserTime = userTime
        };
    }
    public static Kernel32.MEMORYSTATUSEX GetGlobalMemoryStatus()
    {
        var m = new Kernel32.MEMORYSTATUSEX();
        // GlobalMemoryStatusEx rejects the call unless dwLength holds the structure size.
        m.dwLength = (uint)Marshal.SizeOf(m);
        if (!Kernel32.GlobalMemoryStatusEx(ref m))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return m;
    }
    public static Psapi.PERFORMANCE_INFORMATION GetPerformanceInfo()
    {
        var p = new Psapi.PERFORMANCE_INFORMATION();
        p.cb = (uint)Marshal.SizeOf(p);
        if (!Psapi.GetPerformanceInfo(out p, p.cb))
        {
            throw new Win32Exception(Marshal.GetLastWin32Error());
        }
        return p;
    }
    /// <summary>
    /// Gets the used pagefile bytes from the SystemPageFileInformation.
    /// </summary>
    /// <returns></returns>
    public static ulong GetPageFileUsedBytes()
    {
        var pagefiles = GetSystemPageFilesInformation();
        ulong totalPageFileUsedBytes = 0;
        foreach (var pagefile in pagefiles)
        {
            // Pagefile counts are in pages and are turned into bytes with the native page size.
            // For example, 1000 pages at 4096 bytes gives 4096000 bytes. Widening to ulong before
            // multiplying keeps the result from overflowing.
            totalPageFileUsedBytes += (ulong)pagefile.TotalInUse * Os.PageSize.Value;
        }
        return totalPageFileUsedBytes;
    }

    /// <summary>
    /// Gets the total pagefile bytes from the SystemPageFileInformation.
    /// </summary>
    /// <returns></returns>
    public static ulong GetPageFileTotalBytes()
    {
        // Same sum as the used bytes, but from TotalSize. No pagefiles gives 0.
        var pagefiles = GetSystemPageFilesInformation();
        ulong totalPageFileBytes = 0;
        foreach (var pagefile in pagefiles)
        {
            totalPageFileBytes += (ulong)pagefile.TotalSize * Os.PageSize.Value;
        }
        return totalPageFileBytes;
    }

    public static unsafe SYSTEM_PAGEFILE_INFORMATION[] GetSystemPageFilesInformation()
    {
        // Starts at 1 KB and grows on a length mismatch, up to a 10 MB limit.
        var bufferSize = (uint)1024;
        var buffer = Marshal.AllocHGlobal((int)bufferSize);
        try
        {
            int ret;
            while (true)
            {
                ret = NtQuerySystemInformation(SYSTEM_INFORMATION_CLASS.SystemPageFileInformation, (void*)buffer, bufferSize, out var returnLength);
                if (ret == unchecked((int)Ntstatus.STATUS_INFO_LENGTH_MISMATCH))
                {
                    // The old buffer is freed before a new one is allocated, so that only the
                    // current buffer is freed in finally.
                    Marshal.FreeHGlobal(buffer);
                    buffer = IntPtr.Zero;
                    //https://docs.microsoft.com/en-us/windows/desktop/api/ntddk/ns-ntddk-_system_pagefile_information
                    if (bufferSize >= 10 * 1024 * 1024)
                    {
                        throw new Exception("NtQuerySystemInformation failed due to requiring an excessive buffer size.");
                    }
                    // If returnLength is non-zero, use it; otherwise increment size
                    if (returnLength > 0 && returnLength <= 10 * 1024 * 1024)
                    {
                        bufferSize = returnLength;
                    }
                    else
                    {
                        bufferSize *= 2;
                        if (bufferSize > 10 * 1024 * 1024)
                        {
                            bufferSize = 10 * 1024 * 1024;
                        }
                    }
                    // Allocate the specified size
                    buffer = Marshal.AllocHGlobal((int)bufferSize);
                }
                else
                {
                    if (Ntstatus.NT_SUCCESS(ret) && returnLength == 0)
                    {
                        return Array.Empty<SYSTEM_PAGEFILE_INFORMATION>();
                    }
                    break;
                }
            }

            // Check for failure
            if (!Ntstatus.NT_SUCCESS(ret))
            {
                throw new Exception($"NtQuerySystemInformation failed. (NTSTATUS=0x{ret:X8})");
            }

            // Iterate through pagefiles
            var pagefilePointer = buffer;
            var pagefiles = new List<SYSTEM_PAGEFILE_INFORMATION>();
            while (true)
            {
                // Entries form a chain linked by byte offsets from each entry's start, and an
                // offset of 0 ends the chain. The first entry is always read, as a call that
                // returned no pagefiles has already returned an empty array.
                var pagefile = Marshal.PtrToStructure<SYSTEM_PAGEFILE_INFORMATION>(pagefilePointer);
                pagefiles.Add(pagefile);
                if (pagefile.NextEntryOffset == 0)
                {
                    break;
                }
                pagefilePointer = IntPtr.Add(pagefilePointer, (int)pagefile.NextEntryOffset);
            }

            return pagefiles.ToArray();
        }
        finally
        {
            Marshal.FreeHGlobal(buffer);
        }
    }
}
