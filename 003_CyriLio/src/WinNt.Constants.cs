/*
 * Mirrors winnt.h constants as managed values for native calls. They cover security descriptor and
 * ACL revisions, file attribute bits, descriptor control flags, SECURITY_INFORMATION selectors,
 * thread priority limits, integer limits, process access rights, handle duplication options, SID
 * identifier authorities and one disk IOCTL code. Each constant keeps the native type width, such
 * as ushort for 16-bit control words and uint for DWORD masks.
 */
namespace CyriLio;

public static partial class WinNt
{
    /// <summary>
    /// Both names carry the same value, 1, so either can initialize a descriptor.
    /// </summary>
    public const uint SECURITY_DESCRIPTOR_REVISION = 0x00000001;
    public const uint SECURITY_DESCRIPTOR_REVISION1 = 0x00000001;
    /// <summary>
    /// Revision 2 is for ACLs with standard ACEs only, and revision 4 is required when the ACL
    /// holds object-specific ACEs.
    /// </summary>
    public const uint ACL_REVISION = 2;
    public const uint ACL_REVISION_DS = 4;

    /// <summary>
    /// Single-bit flags meant to be combined with OR and tested with AND; READONLY | HIDDEN, for
    /// example, is 0x3.
    /// </summary>
    public const uint FILE_ATTRIBUTE_READONLY = 0x00000001;
    public const uint FILE_ATTRIBUTE_HIDDEN = 0x00000002;
    public const uint FILE_ATTRIBUTE_SYSTEM = 0x00000004;
    public const uint FILE_ATTRIBUTE_DIRECTORY = 0x00000010;
    public const uint FILE_ATTRIBUTE_ARCHIVE = 0x00000020;
    public const uint FILE_ATTRIBUTE_DEVICE = 0x00000040;
    public const uint FILE_ATTRIBUTE_NORMAL = 0x00000080;
    public const uint FILE_ATTRIBUTE_TEMPORARY = 0x00000100;
    public const uint FILE_ATTRIBUTE_SPARSE_FILE = 0x00000200;
    public const uint FILE_ATTRIBUTE_REPARSE_POINT = 0x00000400;
    public const uint FILE_ATTRIBUTE_COMPRESSED = 0x00000800;
    public const uint FILE_ATTRIBUTE_OFFLINE = 0x00001000;
    public const uint FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = 0x00002000;
    public const uint FILE_ATTRIBUTE_ENCRYPTED = 0x00004000;
    public const uint FILE_ATTRIBUTE_VIRTUAL = 0x00010000;

    /// <summary>
    /// These bits go into the 16-bit Control word of a security descriptor, which is why they are
    /// ushort.
    /// </summary>
    public const ushort SE_OWNER_DEFAULTED = 0x0001;
    public const ushort SE_GROUP_DEFAULTED = 0x0002;
    public const ushort SE_DACL_PRESENT = 0x0004;
    public const ushort SE_DACL_DEFAULTED = 0x0008;
    public const ushort SE_SACL_PRESENT = 0x0010;
    public const ushort SE_SACL_DEFAULTED = 0x0020;
    public const ushort SE_DACL_AUTO_INHERIT_REQ = 0x0100;
    public const ushort SE_SACL_AUTO_INHERIT_REQ = 0x0200;
    public const ushort SE_DACL_AUTO_INHERITED = 0x0400;
    public const ushort SE_SACL_AUTO_INHERITED = 0x0800;
    public const ushort SE_DACL_PROTECTED = 0x1000;
    public const ushort SE_SACL_PROTECTED = 0x2000;
    public const ushort SE_RM_CONTROL_VALID = 0x4000;
    public const ushort SE_SELF_RELATIVE = 0x8000;

    /// <summary>
    /// Selectors passed to the security get and set APIs to choose which parts of a descriptor are
    /// read or written. They combine with OR, so OWNER | DACL is 0x5.
    /// </summary>
    public const uint OWNER_SECURITY_INFORMATION = 0x00000001;
    public const uint GROUP_SECURITY_INFORMATION = 0x00000002;
    public const uint DACL_SECURITY_INFORMATION = 0x00000004;
    public const uint SACL_SECURITY_INFORMATION = 0x00000008;
    public const uint LABEL_SECURITY_INFORMATION = 0x00000010;

    /// <summary>
    /// High-order bits added to DACL or SACL selectors when setting security, to turn inheritance
    /// from the parent on or off.
    /// </summary>
    public const uint PROTECTED_DACL_SECURITY_INFORMATION = 0x80000000;
    public const uint PROTECTED_SACL_SECURITY_INFORMATION = 0x40000000;
    public const uint UNPROTECTED_DACL_SECURITY_INFORMATION = 0x20000000;
    public const uint UNPROTECTED_SACL_SECURITY_INFORMATION = 0x10000000;

    // Windows Server 2003: This value is not supported.
    public const int THREAD_BASE_PRIORITY_LOWRT = 15;

    /// <summary>
    /// MAX and MIN are the largest and smallest relative adjustments for normal priority levels, +2
    /// and -2 from the process base.
    /// </summary>
    public const int THREAD_BASE_PRIORITY_MAX = 2;

    public const int THREAD_BASE_PRIORITY_MIN = -2;

    // Windows Server 2003: This value is not supported.
    public const int THREAD_BASE_PRIORITY_IDLE = -15;

    /// <summary>
    /// The signed limits are stored as their unsigned bit patterns. MINCHAR 0x80 is -128 as a
    /// signed byte, and MINLONG 0x80000000 holds the bits of int.MinValue.
    /// </summary>
    public const byte MINCHAR = 0x80;
    public const byte MAXCHAR = 0x7f;
    public const ushort MINSHORT = 0x8000;
    public const ushort MAXSHORT = 0x7fff;
    public const uint MINLONG = 0x80000000;
    public const uint MAXLONG = 0x7fffffff;
    public const byte MAXBYTE = 0xff;
    public const ushort MAXWORD = 0xffff;
    public const uint MAXDWORD = 0xffffffff;

    /// <summary>
    /// Process-specific access bits occupy the low 16 bits. PROCESS_ALL_ACCESS 0x001FFFFF is
    /// SYNCHRONIZE 0x00100000, the standard rights 0x000F0000 and all 16 specific bits ORed
    /// together.
    /// </summary>
    public const uint PROCESS_TERMINATE = 0x0001;
    public const uint PROCESS_CREATE_THREAD = 0x0002;
    public const uint PROCESS_SET_SESSIONID = 0x0004;
    public const uint PROCESS_VM_OPERATION = 0x0008;
    public const uint PROCESS_VM_READ = 0x0010;
    public const uint PROCESS_VM_WRITE = 0x0020;
    public const uint PROCESS_DUP_HANDLE = 0x0040;
    public const uint PROCESS_CREATE_PROCESS = 0x0080;
    public const uint PROCESS_SET_QUOTA = 0x0100;
    public const uint PROCESS_SET_INFORMATION = 0x0200;
    public const uint PROCESS_QUERY_INFORMATION = 0x0400;
    public const uint PROCESS_SUSPEND_RESUME = 0x0800;
    public const uint PROCESS_QUERY_LIMITED_INFORMATION = 0x1000;
    public const uint PROCESS_ALL_ACCESS = 0x001FFFFF;

    /// <summary>
    /// Options for duplicating a handle; they can be combined to close the source and keep its
    /// access rights in one call.
    /// </summary>
    public const uint DUPLICATE_CLOSE_SOURCE = 0x00000001;
    public const uint DUPLICATE_SAME_ACCESS = 0x00000002;

    /// <summary>
    /// Each array is the six-byte big-endian identifier authority of a SID, and the value sits in
    /// the last byte. SECURITY_NT_AUTHORITY ends in 5, which gives SIDs of the form S-1-5-….
    /// </summary>
    public static readonly byte[] SECURITY_NULL_SID_AUTHORITY = { 0, 0, 0, 0, 0, 0 };
    public static readonly byte[] SECURITY_WORLD_SID_AUTHORITY = { 0, 0, 0, 0, 0, 1 };
    public static readonly byte[] SECURITY_LOCAL_SID_AUTHORITY = { 0, 0, 0, 0, 0, 2 };
    public static readonly byte[] SECURITY_CREATOR_SID_AUTHORITY = { 0, 0, 0, 0, 0, 3 };
    public static readonly byte[] SECURITY_NON_UNIQUE_AUTHORITY = { 0, 0, 0, 0, 0, 4 };
    public static readonly byte[] SECURITY_RESOURCE_MANAGER_AUTHORITY = { 0, 0, 0, 0, 0, 9 };
    public static readonly byte[] SECURITY_NT_AUTHORITY = { 0, 0, 0, 0, 0, 5 };

    /// <summary>
    /// Declared static readonly rather than const because its value comes from a method call during
    /// type initialization.
    /// </summary>
    public static readonly int IOCTL_DISK_ARE_VOLUMES_READY = Winioctl.CTL_CODE(
        Winioctl.IOCTL_DISK_BASE, 0x87, 0, 1
    );
}
