/*
 * Declares Windows interop types that pair with the constants in the same partial class. They
 * include volume file system flags, reparse point tags, registry value types and system power
 * states. There are also memory layouts for the ACL header, battery reporting scales, absolute
 * security descriptors and power capabilities. The class is marked Windows-only.
 */
using System.Runtime.InteropServices;

namespace CyriLio;

[System.Runtime.Versioning.SupportedOSPlatform("windows")]
public static partial class WinNt
{
    /// <summary>
    /// Bit flags describing a volume's file system features. Test them with &amp; or HasFlag, since
    /// a volume reports several at once.
    /// </summary>
    [Flags]
    public enum FILE_FLAGS : uint
    {
        CASE_SENSITIVE_SEARCH = 0x00000001,
        CASE_PRESERVED_NAMES = 0x00000002,
        UNICODE_ON_DISK = 0x00000004,
        PERSISTENT_ACLS = 0x00000008,
        FILE_COMPRESSION = 0x00000010,
        VOLUME_QUOTAS = 0x00000020,
        SUPPORTS_SPARSE_FILES = 0x00000040,
        SUPPORTS_REPARSE_POINTS = 0x00000080,
        SUPPORTS_REMOTE_STORAGE = 0x00000100,
        VOLUME_IS_COMPRESSED = 0x00008000,
        SUPPORTS_OBJECT_IDS = 0x00010000,
        SUPPORTS_ENCRYPTION = 0x00020000,
        NAMED_STREAMS = 0x00040000,
        READ_ONLY_VOLUME = 0x00080000,
        SEQUENTIAL_WRITE_ONCE = 0x00100000,
        SUPPORTS_TRANSACTIONS = 0x00200000,
        SUPPORTS_HARD_LINKS = 0x00400000,
        SUPPORTS_EXTENDED_ATTRIBUTES = 0x00800000,
        SUPPORTS_OPEN_BY_FILE_ID = 0x01000000,
        SUPPORTS_USN_JOURNAL = 0x02000000,
    }

    /// <summary>
    /// msdn.microsoft.com/en-us/library/windows/desktop/aa365451(v=vs.85).aspx
    /// </summary>
    public enum IO_REPARSE_TAG : uint
    {
        /// <summary>
        /// The top bit 0x80000000 marks a Microsoft tag. MOUNT_POINT and SYMLINK also set
        /// 0x20000000, the name-surrogate bit, and HSM sets 0x40000000, the high-latency bit.
        /// </summary>
        MOUNT_POINT = 0xA0000003,
        HSM = 0xC0000004,
        HSM2 = 0x80000006,
        SIS = 0x80000007,
        WIM = 0x80000008,
        CSV = 0x80000009,
        DFS = 0x8000000A,
        SYMLINK = 0xA000000C,
        DFSR = 0x80000012
    }

    public enum REG : uint
    {
        NONE = 0,
        SZ,
        EXPAND_SZ,
        BINARY,
        DWORD,
        DWORD_LITTLE_ENDIAN = DWORD,
        /// <summary>
        /// An implicit value continues from the alias just before it, so this is 5, not 6.
        /// </summary>
        DWORD_BIG_ENDIAN,
        LINK,
        MULTI_SZ,
        RESOURCE_LIST,
        FULL_RESOURCE_DESCRIPTOR,
        RESOURCE_REQUIREMENTS_LIST,
        /// <summary>
        /// Counting on from LINK = 6, this resolves to 11.
        /// </summary>
        QWORD,
        QWORD_LITTLE_ENDIAN = QWORD
    }

    public enum SYSTEM_POWER_STATE
    {
        PowerSystemUnspecified = 0,
        PowerSystemWorking = 1,
        PowerSystemSleeping1 = 2,
        PowerSystemSleeping2 = 3,
        PowerSystemSleeping3 = 4,
        PowerSystemHibernate = 5,
        PowerSystemShutdown = 6,
        PowerSystemMaximum = 7
    }

    /// <summary>
    /// An 8-byte ACL header: 1 + 1 + 2 + 2 + 2 bytes with no padding. The ACEs follow it in memory,
    /// and AclSize covers header and ACEs together.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct ACL
    {
        private byte AclRevision;
        private byte Sbz1;
        private ushort AclSize;
        private ushort AceCount;
        private ushort Sbz2;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct BATTERY_REPORTING_SCALE
    {
        public uint Granularity;
        public uint Capacity;
    }

    /// <summary>
    /// The four pointer fields follow the header at their natural alignment, so the struct's size
    /// depends on the process's pointer width.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct SECURITY_DESCRIPTOR
    {
        public byte Revision;
        public byte Sbz1;
        private ushort Control;
        /// <summary>
        /// These pointers fit only the absolute form of a descriptor. A self-relative descriptor,
        /// flagged by SE_SELF_RELATIVE, stores offsets instead. The 4-byte header plus four
        /// pointers makes 20 bytes in a 32-bit process and 40 bytes in a 64-bit one, after 4 bytes
        /// of padding.
        /// </summary>
        private unsafe void* Owner;
        private unsafe void* Group;
        private unsafe void* Sacl;
        private unsafe void* Dacl;
    }

    /// <summary>
    /// Pack = 1 and the I1 bools lay the fields out byte for byte with no padding, totalling 76
    /// bytes. Because of the bools and the inline arrays, the struct is not blittable and needs
    /// marshaling through Marshal.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct SYSTEM_POWER_CAPABILITIES
    {
        [MarshalAs(UnmanagedType.I1)]
        public bool PowerButtonPresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool SleepButtonPresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool LidPresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool SystemS1;

        [MarshalAs(UnmanagedType.I1)]
        public bool SystemS2;

        [MarshalAs(UnmanagedType.I1)]
        public bool SystemS3;

        [MarshalAs(UnmanagedType.I1)]
        public bool SystemS4;

        [MarshalAs(UnmanagedType.I1)]
        public bool SystemS5;

        [MarshalAs(UnmanagedType.I1)]
        public bool HiberFilePresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool FullWake;

        [MarshalAs(UnmanagedType.I1)]
        public bool VideoDimPresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool ApmPresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool UpsPresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool ThermalControl;

        [MarshalAs(UnmanagedType.I1)]
        public bool ProcessorThrottle;
        /// <summary>
        /// The throttle levels are plain bytes, at offsets 15 and 16, so they need no marshal
        /// attribute.
        /// </summary>
        public byte ProcessorMinThrottle;
        public byte ProcessorMaxThrottle;

        [MarshalAs(UnmanagedType.I1)]
        public bool FastSystemS4;

        [MarshalAs(UnmanagedType.I1)]
        public bool Hiberboot;

        [MarshalAs(UnmanagedType.I1)]
        public bool WakeAlarmPresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool AoAc;

        [MarshalAs(UnmanagedType.I1)]
        public bool DiskSpinDown;
        public byte HiberFileType;

        [MarshalAs(UnmanagedType.I1)]
        public bool AoAcConnectivitySupported;

        /// <summary>
        /// Six inline spare bytes at offsets 24 to 29, which keep the battery flags at 30 and 31.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public byte[] spare3;

        [MarshalAs(UnmanagedType.I1)]
        public bool SystemBatteriesPresent;

        [MarshalAs(UnmanagedType.I1)]
        public bool BatteriesAreShortTerm;

        /// <summary>
        /// Three 8-byte entries inline, filling offsets 32 to 55.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public BATTERY_REPORTING_SCALE[] BatteryScale;
        /// <summary>
        /// The five power states are 4-byte ints at offsets 56 to 75.
        /// </summary>
        public SYSTEM_POWER_STATE AcOnLineWake;
        public SYSTEM_POWER_STATE SoftLidWake;
        public SYSTEM_POWER_STATE RtcWake;
        public SYSTEM_POWER_STATE MinDeviceWakeState;
        public SYSTEM_POWER_STATE DefaultLowLatencyWake;
    }
}
