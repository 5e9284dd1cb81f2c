using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio;

/// <summary>
/// The ntdll process and system information calls (winternl.h, ntddk.h; Windows SDK/DDK values).
/// </summary>
[SupportedOSPlatform("windows")]
public static partial class Ntdll
{
    private const string NtdllLibrary = "ntdll.dll";

    /// <summary>
    /// Only the classes the helpers query; the values are the native PROCESSINFOCLASS numbers.
    /// </summary>
    public enum PROCESS_INFORMATION_CLASS : int
    {
        ProcessIoPriority = 33,
        ProcessPagePriority = 39,
    }

    public enum SYSTEM_INFORMATION_CLASS : int
    {
        SystemPageFileInformation = 18,
    }

    public enum IO_PRIORITY_HINT : int
    {
        IoPriorityVeryLow = 0,
        IoPriorityLow,
        IoPriorityNormal,
        IoPriorityHigh,
        IoPriorityCritical,
    }

    /// <summary>
    /// The page priorities of a process (MEMORY_PRIORITY_* of processthreadsapi.h).
    /// </summary>
    public enum MEMORY_PRIORITY : int
    {
        MEMORY_PRIORITY_LOWEST = 0,
        MEMORY_PRIORITY_VERY_LOW = 1,
        MEMORY_PRIORITY_LOW = 2,
        MEMORY_PRIORITY_MEDIUM = 3,
        MEMORY_PRIORITY_BELOW_NORMAL = 4,
        MEMORY_PRIORITY_NORMAL = 5,
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct UNICODE_STRING
    {
        public ushort Length;
        public ushort MaximumLength;
        public nint Buffer;
    }

    /// <summary>
    /// Sizes are in pages. Entries follow each other in the buffer, NextEntryOffset bytes apart; 0
    /// ends the list.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct SYSTEM_PAGEFILE_INFORMATION
    {
        public uint NextEntryOffset;
        public uint TotalSize;
        public uint TotalInUse;
        public uint PeakUsage;
        public UNICODE_STRING PageFileName;
    }

    public static class Ntstatus
    {
        public const uint STATUS_SUCCESS = 0x00000000;
        public const uint STATUS_INFO_LENGTH_MISMATCH = 0xC0000004;

        /// <summary>
        /// Success and informational codes are the non-negative ones.
        /// </summary>
        public static bool NT_SUCCESS(int status) => status >= 0;
    }

    [DllImport(NtdllLibrary)]
    public static extern unsafe int NtSetInformationProcess(void* ProcessHandle, PROCESS_INFORMATION_CLASS ProcessInformationClass, void* ProcessInformation, uint ProcessInformationLength);

    [DllImport(NtdllLibrary)]
    public static extern unsafe int NtQuerySystemInformation(SYSTEM_INFORMATION_CLASS SystemInformationClass, void* SystemInformation, uint SystemInformationLength, out uint ReturnLength);
}
