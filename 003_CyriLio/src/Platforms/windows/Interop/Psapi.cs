using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio;

/// <summary>
/// The psapi performance counters (psapi.h).
/// </summary>
[SupportedOSPlatform("windows")]
public static partial class Psapi
{
    /// <summary>
    /// The commit, physical, cache and kernel figures are in pages of PageSize bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct PERFORMANCE_INFORMATION
    {
        public uint cb;
        public nuint CommitTotal;
        public nuint CommitLimit;
        public nuint CommitPeak;
        public nuint PhysicalTotal;
        public nuint PhysicalAvailable;
        public nuint SystemCache;
        public nuint KernelTotal;
        public nuint KernelPaged;
        public nuint KernelNonpaged;
        public nuint PageSize;
        public uint HandleCount;
        public uint ProcessCount;
        public uint ThreadCount;
    }

    [DllImport("psapi.dll", SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool GetPerformanceInfo(out PERFORMANCE_INFORMATION pPerformanceInformation, uint cb);
}

/// <summary>
/// The powrprof information call (powerbase.h).
/// </summary>
[SupportedOSPlatform("windows")]
public static partial class PowerProf
{
    public enum POWER_INFORMATION_LEVEL : int
    {
        SystemPowerCapabilities = 4,
    }

    /// <summary>
    /// Returns an NTSTATUS; 0 is success.
    /// </summary>
    [DllImport("powrprof.dll")]
    public static extern int CallNtPowerInformation(POWER_INFORMATION_LEVEL InformationLevel, nint InputBuffer, int InputBufferLength, nint OutputBuffer, int OutputBufferLength);
}
