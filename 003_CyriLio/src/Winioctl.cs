/*
 * Defines Windows device-control codes, device-interface GUIDs and marshalling structures for disk
 * geometry, drive layout, storage-property and ATA SMART requests, and converts these managed
 * structs to and from native buffers. CTL_CODE packs each control code into one integer while the
 * class initialises. Structs implementing IFromNative read themselves from a native pointer, and
 * FromSizeOf reports the fixed header they expect. Structs implementing IToNative report through
 * ToSizeOf how large a buffer ToNative needs, so a caller allocates at least that many bytes
 * before calling ToNative, which often clears exactly that span. Variable-length data such as
 * drive layouts, geometry tails and device descriptors is split into a private fixed *_Marshal
 * header that the marshaller handles, plus hand-computed offsets for the entries, unions or
 * strings that follow it.
 */
using CyriLio.Interfaces;
using CyriLio.Util.Memory;
using BelviRo.Extensions;
using System.Runtime.InteropServices;
using System.Text;

namespace CyriLio;

/// <summary>
/// Win IOCTL marshalling structures
/// </summary>
public static class Winioctl
{
    /// <summary>
    /// Both sizes are 4096 bytes. As const values they are copied into any calling assembly at
    /// compile time.
    /// </summary>
    public const Int32 NVME_MAX_LOG_SIZE = 0x1000;
    public const Int32 NVME_IDENTIFY_SIZE = 0x1000;

    /// <summary>
    /// Packs the four parts into one control code: the device type goes in bits 16 and up, access
    /// in bits 14-15, the function in bits 2-13 and the method in bits 0-1. Inputs are not masked,
    /// so Func must stay within 0 to 0xFFF and Access and Method within 0 to 3 for the fields to
    /// remain separate. Example: SMART_GET_VERSION passes (7, 0x20, 0, 1), giving 0x70000 | 0x4000
    /// | 0x80 | 0 = 0x74080.
    /// </summary>
    public static Int32 CTL_CODE(Int32 DeviceType, Int32 Func, Int32 Method, Int32 Access)
    {
        return (DeviceType << 16) | (Access << 14) | (Func << 2) | Method;
    }

    /// <summary>
    /// Uses the same packing as the integer overload but takes the enums, so the FSCTL codes below
    /// read by name; each enum is cast to its Int32 value before shifting. Example:
    /// FSCTL_LOCK_VOLUME is (FILE_SYSTEM = 9, 6, BUFFERED = 0, ANY_ACCESS = 0), which gives 0x90000
    /// | 0x18 = 0x90018.
    /// </summary>
    public static Int32 CTL_CODE(FILE_DEVICE DeviceType, Int32 Func, METHOD Method, FILE Access)
    {
        return ((Int32)DeviceType << 16) | ((Int32)Access << 14) | (Func << 2) | (Int32)Method;
    }

    /// <summary>
    /// Declared static readonly rather than const because the codes below are computed by calling
    /// CTL_CODE, which a const initializer cannot do. Static field initializers run in textual
    /// order, so this base must stay above every code that uses it, or those codes would see 0.
    /// </summary>
    public static readonly Int32 IOCTL_DISK_BASE = 7;

    /// <summary>
    /// This code uses access 1, while the two data commands below use access 3. The difference
    /// lands in bits 14-15, so SMART_SEND_DRIVE_COMMAND becomes 0x7C084 and SMART_RCV_DRIVE_DATA
    /// becomes 0x7C088.
    /// </summary>
    public static readonly Int32 SMART_GET_VERSION = CTL_CODE(IOCTL_DISK_BASE, 0x020, 0, 1);
    public static readonly Int32 SMART_SEND_DRIVE_COMMAND = CTL_CODE(IOCTL_DISK_BASE, 0x021, 0, 3);
    public static readonly Int32 SMART_RCV_DRIVE_DATA = CTL_CODE(IOCTL_DISK_BASE, 0x022, 0, 3);

    /// <summary>
    /// Declared as Byte constants so they can be assigned directly to the one-byte Command fields
    /// of IDEREGS_28 and IDEREGS_48 without a cast.
    /// </summary>
    public const Byte ATAPI_ID_CMD = 0xA1;
    public const Byte ID_CMD = 0xEC;
    public const Byte SMART_CMD = 0xB0;
    public const Byte SMART_CYL_LOW = 0x4F;
    public const Byte SMART_CYL_HI = 0xC2;
    public const Byte SMART_CYL_LOW_THRESHOLD_EXCEEDED = 0xF4;
    public const Byte SMART_CYL_HI_THRESHOLD_EXCEEDED = 0x2C;

    /// <summary>
    /// These four 512-byte sizes are static readonly Int32 rather than const. They are therefore
    /// read at run time and cannot appear in const contexts such as attribute arguments or switch
    /// case labels.
    /// </summary>
    public static readonly Int32 READ_ATTRIBUTE_BUFFER_SIZE = 512;
    public static readonly Int32 IDENTIFY_BUFFER_SIZE = 512;
    public static readonly Int32 READ_THRESHOLD_BUFFER_SIZE = 512;
    public static readonly Int32 SMART_LOG_SECTOR_SIZE = 512;

    /// <summary>
    /// Subcommand bytes run consecutively from 0xD0 to 0xD6 and resume at 0xD8; no member is
    /// defined for 0xD7.
    /// </summary>
    public const Byte READ_ATTRIBUTES = 0xD0;
    public const Byte READ_THRESHOLDS = 0xD1;
    public const Byte ENABLE_DISABLE_AUTOSAVE = 0xD2;
    public const Byte SAVE_ATTRIBUTE_VALUES = 0xD3;
    public const Byte EXECUTE_OFFLINE_DIAGS = 0xD4;
    public const Byte SMART_READ_LOG = 0xD5;
    public const Byte SMART_WRITE_LOG = 0xD6;
    public const Byte ENABLE_SMART = 0xD8;
    public const Byte DISABLE_SMART = 0xD9;
    public const Byte RETURN_SMART_STATUS = 0xDA;
    public const Byte ENABLE_DISABLE_AUTO_OFFLINE = 0xDB;

    /// <summary>
    /// The byte codes run from 0 to 9 and then jump to 0x10, which is sixteen, not ten.
    /// </summary>
    public const Byte SMART_NO_ERROR = 0;
    public const Byte SMART_IDE_ERROR = 1;
    public const Byte SMART_INVALID_FLAG = 2;
    public const Byte SMART_INVALID_COMMAND = 3;
    public const Byte SMART_INVALID_BUFFER = 4;
    public const Byte SMART_INVALID_DRIVE = 5;
    public const Byte SMART_INVALID_IOCTL = 6;
    public const Byte SMART_ERROR_NO_MEM = 7;
    public const Byte SMART_INVALID_REGISTER = 8;
    public const Byte SMART_NOT_SUPPORTED = 9;
    public const Byte SMART_NO_IDE_DEVICE = 0x10;

    /// <summary>
    /// Kept as Int32. The values reach 130, which exceeds a signed byte but fits an unsigned one,
    /// so an explicit cast to Byte is needed before one is stored in a one-byte register field.
    /// </summary>
    public static readonly Int32 SMART_OFFLINE_ROUTINE_OFFLINE = 0;
    public static readonly Int32 SMART_SHORT_SELFTEST_OFFLINE = 1;
    public static readonly Int32 SMART_EXTENDED_SELFTEST_OFFLINE = 2;
    public static readonly Int32 SMART_ABORT_OFFLINE_SELFTEST = 127;
    public static readonly Int32 SMART_SHORT_SELFTEST_CAPTIVE = 129;
    public static readonly Int32 SMART_EXTENDED_SELFTEST_CAPTIVE = 130;

    /// <summary>
    /// Like IOCTL_DISK_BASE, this base must stay above the codes that use it because static
    /// initializers run from top to bottom. Example: IOCTL_STORAGE_QUERY_PROPERTY is (0x2D &lt;&lt;
    /// 16) | (0x500 &lt;&lt; 2) = 0x2D0000 | 0x1400 = 0x2D1400.
    /// </summary>
    public static readonly Int32 IOCTL_STORAGE_BASE = 0x002d;

    /// <summary>
    /// CHECK_VERIFY and CHECK_VERIFY2 share function 0x200 and differ only in access (1 versus 0),
    /// giving 0x2D4800 and 0x2D0800. The LOAD_MEDIA pair below differs in the same way.
    /// </summary>
    public static readonly Int32 IOCTL_STORAGE_CHECK_VERIFY = CTL_CODE(IOCTL_STORAGE_BASE, 0x0200, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_CHECK_VERIFY2 = CTL_CODE(IOCTL_STORAGE_BASE, 0x0200, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_MEDIA_REMOVAL = CTL_CODE(IOCTL_STORAGE_BASE, 0x0201, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_EJECT_MEDIA = CTL_CODE(IOCTL_STORAGE_BASE, 0x0202, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_LOAD_MEDIA = CTL_CODE(IOCTL_STORAGE_BASE, 0x0203, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_LOAD_MEDIA2 = CTL_CODE(IOCTL_STORAGE_BASE, 0x0203, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_RESERVE = CTL_CODE(IOCTL_STORAGE_BASE, 0x0204, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_RELEASE = CTL_CODE(IOCTL_STORAGE_BASE, 0x0205, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_FIND_NEW_DEVICES = CTL_CODE(IOCTL_STORAGE_BASE, 0x0206, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_EJECTION_CONTROL = CTL_CODE(IOCTL_STORAGE_BASE, 0x0250, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_MCN_CONTROL = CTL_CODE(IOCTL_STORAGE_BASE, 0x0251, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_GET_MEDIA_TYPES = CTL_CODE(IOCTL_STORAGE_BASE, 0x0300, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_GET_MEDIA_TYPES_EX = CTL_CODE(IOCTL_STORAGE_BASE, 0x0301, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_GET_MEDIA_SERIAL_NUMBER = CTL_CODE(IOCTL_STORAGE_BASE, 0x0304, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_GET_HOTPLUG_INFO = CTL_CODE(IOCTL_STORAGE_BASE, 0x0305, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_SET_HOTPLUG_INFO = CTL_CODE(IOCTL_STORAGE_BASE, 0x0306, 0, 3);
    public static readonly Int32 IOCTL_STORAGE_RESET_BUS = CTL_CODE(IOCTL_STORAGE_BASE, 0x0400, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_RESET_DEVICE = CTL_CODE(IOCTL_STORAGE_BASE, 0x0401, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_BREAK_RESERVATION = CTL_CODE(IOCTL_STORAGE_BASE, 0x0405, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_PERSISTENT_RESERVE_IN = CTL_CODE(IOCTL_STORAGE_BASE, 0x0406, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_PERSISTENT_RESERVE_OUT = CTL_CODE(IOCTL_STORAGE_BASE, 0x0407, 0, 3);
    public static readonly Int32 IOCTL_STORAGE_GET_DEVICE_NUMBER = CTL_CODE(IOCTL_STORAGE_BASE, 0x0420, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_PREDICT_FAILURE = CTL_CODE(IOCTL_STORAGE_BASE, 0x0440, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_READ_CAPACITY = CTL_CODE(IOCTL_STORAGE_BASE, 0x0450, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_QUERY_PROPERTY = CTL_CODE(IOCTL_STORAGE_BASE, 0x0500, 0, 0);
    public static readonly Int32 IOCTL_STORAGE_MANAGE_DATA_SET_ATTRIBUTES = CTL_CODE(IOCTL_STORAGE_BASE, 0x0501, 0, 2);
    public static readonly Int32 IOCTL_STORAGE_GET_BC_PROPERTIES = CTL_CODE(IOCTL_STORAGE_BASE, 0x0600, 0, 1);
    public static readonly Int32 IOCTL_STORAGE_ALLOCATE_BC_STREAM = CTL_CODE(IOCTL_STORAGE_BASE, 0x0601, 0, 3);
    public static readonly Int32 IOCTL_STORAGE_FREE_BC_STREAM = CTL_CODE(IOCTL_STORAGE_BASE, 0x0602, 0, 3);
    public static readonly Int32 IOCTL_STORAGE_CHECK_PRIORITY_HINT_SUPPORT = CTL_CODE(IOCTL_STORAGE_BASE, 0x0620, 0, 0);

    /// <summary>
    /// These disk codes reuse IOCTL_DISK_BASE from the SMART block, so they share device type 7 and
    /// differ only by function and access. For example, IOCTL_DISK_GET_DRIVE_GEOMETRY_EX is 0x70000
    /// | (0x28 &lt;&lt; 2) = 0x700A0.
    /// </summary>
    public static readonly Int32 IOCTL_DISK_GET_PARTITION_INFO_EX = CTL_CODE(IOCTL_DISK_BASE, 0x0012, 0, 0);
    public static readonly Int32 IOCTL_DISK_SET_PARTITION_INFO_EX = CTL_CODE(IOCTL_DISK_BASE, 0x0013, 0, 3);
    public static readonly Int32 IOCTL_DISK_GET_DRIVE_LAYOUT_EX = CTL_CODE(IOCTL_DISK_BASE, 0x0014, 0, 0);
    public static readonly Int32 IOCTL_DISK_SET_DRIVE_LAYOUT_EX = CTL_CODE(IOCTL_DISK_BASE, 0x0015, 0, 3);
    public static readonly Int32 IOCTL_DISK_CREATE_DISK = CTL_CODE(IOCTL_DISK_BASE, 0x0016, 0, 3);
    public static readonly Int32 IOCTL_DISK_GET_LENGTH_INFO = CTL_CODE(IOCTL_DISK_BASE, 0x0017, 0, 1);
    public static readonly Int32 IOCTL_DISK_GET_DRIVE_GEOMETRY_EX = CTL_CODE(IOCTL_DISK_BASE, 0x0028, 0, 0);

    /// <summary>
    /// Each identifier is parsed from its string form once, during type initialisation. A literal
    /// that Guid's constructor rejects would throw there and fail initialisation of the whole
    /// Winioctl class, making every member unusable.
    /// </summary>
    public static readonly Guid GUID_DEVINTERFACE_DISK = new Guid("53f56307-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_CDROM = new Guid("53f56308-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_PARTITION = new Guid("53f5630a-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_TAPE = new Guid("53f5630b-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_WRITEONCEDISK = new Guid("53f5630c-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_VOLUME = new Guid("53f5630d-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_MEDIUMCHANGER = new Guid("53f56310-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_FLOPPY = new Guid("53f56311-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_CDCHANGER = new Guid("53f56312-b6bf-11d0-94f2-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_STORAGEPORT = new Guid("2accfe60-c130-11d2-b082-00a0c91efb8b");
    public static readonly Guid GUID_DEVINTERFACE_HIDDEN_VOLUME = new Guid("7f108a28-9833-4b3b-b780-2c6b5fa5c062");
    public static readonly Guid GUID_DEVINTERFACE_KEYBOARD = new Guid("884b96c3-56ef-11d1-bc8c-00a0c91405dd");
    public static readonly Guid GUID_DEVINTERFACE_MODEM = new Guid("2c7089aa-2e0e-11d1-b114-00c04fc2aae4");
    public static readonly Guid GUID_DEVINTERFACE_MOUSE = new Guid("378de44c-56ef-11d1-bc8c-00a0c91405dd");
    public static readonly Guid GUID_DEVINTERFACE_PARALLEL = new Guid("97F76EF0-F883-11D0-AF1F-0000F800845C");
    public static readonly Guid GUID_DEVINTERFACE_PARCLASS = new Guid("811FC6A5-F728-11D0-A537-0000F8753ED1");
    public static readonly Guid GUID_DEVINTERFACE_COMPORT = new Guid("86E0D1E0-8089-11D0-9CE4-08003E301F73");
    public static readonly Guid GUID_DEVINTERFACE_SERENUM_BUS_ENUMERATOR = new Guid("4D36E978-E325-11CE-BFC1-08002BE10318");
    public static readonly Guid GUID_DEVINTERFACE_DISPLAY_ADAPTER = new Guid("5B45201D-F2F2-4F3B-85BB-30FF1F953599");
    public static readonly Guid GUID_DEVINTERFACE_SENSOR = new Guid("BA1BB692-9B7A-4833-9A1E-525ED134E7E2");

    public static readonly Guid SENSOR_EVENT_STATE_CHANGED = new Guid("BFD96016-6BD7-4560-AD34-F2F6607E8F81");
    public static readonly Guid SENSOR_EVENT_DATA_UPDATED = new Guid("2ED0F2A4-0087-41D3-87DB-6773370B3C88");
    public static readonly Guid SENSOR_EVENT_PROPERTY_CHANGED = new Guid("2358F099-84C9-4D3D-90DF-C2421E2B2045");

    public static readonly Guid GUID_DEVINTERFACE_USB_HUB = new Guid("f18a0e88-c30c-11d0-8815-00a0c906bed8");
    public static readonly Guid GUID_DEVINTERFACE_USB_DEVICE = new Guid("A5DCBF10-6530-11D2-901F-00C04FB951ED");
    public static readonly Guid GUID_DEVINTERFACE_USB_HOST_CONTROLLER = new Guid("3ABF6F2D-71C4-462A-8A92-1E6861E6AF27");

    public static readonly Guid GUID_USB_WMI_STD_DATA = new Guid("4E623B20-CB14-11D1-B331-00A0C959BBD2");
    public static readonly Guid GUID_USB_WMI_STD_NOTIFICATION = new Guid("4E623B20-CB14-11D1-B331-00A0C959BBD2");
    public static readonly Guid GUID_USB_WMI_DEVICE_PERF_INFO = new Guid("66C1AA3C-499F-49A0-A9A5-61E2359F6407");
    public static readonly Guid GUID_USB_WMI_NODE_INFO = new Guid("9C179357-DC7A-4F41-B66B-323B9DDCB5B1");
    public static readonly Guid GUID_USB_WMI_HUB_DIAGNOSTICS = new Guid("AD0379E4-72DB-42ED-BA6E-67570479070D");
    public static readonly Guid GUID_USB_WMI_TRACING = new Guid("3A61881B-B4E6-4BF9-AE0F-3CD8F394E52F");
    public static readonly Guid GUID_USB_TRANSFER_TRACING = new Guid("681EB8AA-403D-452C-9F8A-F0616FAC9540");
    public static readonly Guid GUID_USB_PERFORMANCE_TRACING = new Guid("D5DE77A6-6AE9-425C-B1E2-F5615FD348A9");
    public static readonly Guid GUID_DEVINTERFACE_BIOMETRIC_READER = new Guid("E2B5183A-99EA-4CC3-AD6B-80CA8D715B80");

    /// <summary>
    /// These codes use the enum overload of CTL_CODE, and the bare integer literals are function
    /// numbers. FSCTL_ALLOW_EXTENDED_DASD_IO uses METHOD.NEITHER, so it packs to 0x90000 | (32
    /// &lt;&lt; 2) | 3 = 0x90083.
    /// </summary>
    public static readonly Int32 FSCTL_REQUEST_OPLOCK_LEVEL_1 = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 0, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_REQUEST_OPLOCK_LEVEL_2 = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 1, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_REQUEST_BATCH_OPLOCK = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 2, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_OPLOCK_BREAK_ACKNOWLEDGE = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 3, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_OPBATCH_ACK_CLOSE_PENDING = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 4, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_OPLOCK_BREAK_NOTIFY = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 5, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_LOCK_VOLUME = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 6, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_UNLOCK_VOLUME = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 7, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_DISMOUNT_VOLUME = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 8, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_ALLOW_EXTENDED_DASD_IO = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 32, METHOD.NEITHER, FILE.ANY_ACCESS);

    /// <summary>
    /// With function, method and access all 0, this volume code reduces to the shifted base: 0x56
    /// &lt;&lt; 16 = 0x560000.
    /// </summary>
    public static readonly Int32 IOCTL_VOLUME_BASE = 0x00000056;
    public static readonly Int32 IOCTL_VOLUME_GET_VOLUME_DISK_EXTENTS = CTL_CODE(IOCTL_VOLUME_BASE, 0, 0, 0);
    public static readonly Int32 IOCTL_DISK_UPDATE_PROPERTIES = CTL_CODE(IOCTL_DISK_BASE, 0x0050, 0, 0);
    public static readonly Int32 FSCTL_SET_SPARSE = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 49, METHOD.BUFFERED, FILE.ANY_ACCESS);
    /// <summary>
    /// WRITE_ACCESS is 2, so this code packs to 0x90000 | 0x8000 | (50 &lt;&lt; 2) = 0x980C8; the
    /// READ_ACCESS code on the next line carries 0x4000 instead.
    /// </summary>
    public static readonly Int32 FSCTL_SET_ZERO_DATA = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 50, METHOD.BUFFERED, FILE.WRITE_ACCESS);
    public static readonly Int32 FSCTL_QUERY_ALLOCATED_RANGES = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 51, METHOD.NEITHER, FILE.READ_ACCESS);
    public static readonly Int32 FSCTL_GET_NTFS_VOLUME_DATA = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 25, METHOD.BUFFERED, FILE.ANY_ACCESS);
    public static readonly Int32 FSCTL_GET_RETRIEVAL_POINTERS = CTL_CODE(FILE_DEVICE.FILE_SYSTEM, 28, METHOD.NEITHER, FILE.ANY_ACCESS);

    /// <summary>
    /// Holds access values for bits 14-15 of a code. ANY_ACCESS is implicitly 0, SPECIAL_ACCESS is
    /// an alias of it, and WRITE_ACCESS follows READ_ACCESS as 2. No member has the value 3 (read
    /// plus write), so the codes above that need 3 pass it through the integer overload.
    /// </summary>
    public enum FILE
    {
        ANY_ACCESS,
        SPECIAL_ACCESS = ANY_ACCESS,
        READ_ACCESS = 1,
        WRITE_ACCESS
    };

    /// <summary>
    /// Device-type numbers for bits 16 and up. DISK (7) and MASS_STORAGE (0x2D) equal the integer
    /// bases IOCTL_DISK_BASE and IOCTL_STORAGE_BASE used above, and the values 0x3C and 0x3D are
    /// skipped.
    /// </summary>
    public enum FILE_DEVICE
    {
        BEEP = 0x0001,
        CD_ROM = 0x0002,
        CD_ROM_FILE_SYSTEM = 0x0003,
        CONTROLLER = 0x0004,
        DATALINK = 0x0005,
        DFS = 0x0006,
        DISK = 0x0007,
        DISK_FILE_SYSTEM = 0x0008,
        FILE_SYSTEM = 0x0009,
        INPORT_PORT = 0x000a,
        KEYBOARD = 0x000b,
        MAILSLOT = 0x000c,
        MIDI_IN = 0x000d,
        MIDI_OUT = 0x000e,
        MOUSE = 0x000f,
        MULTI_UNC_PROVIDER = 0x0010,
        NAMED_PIPE = 0x0011,
        NETWORK = 0x0012,
        NETWORK_BROWSER = 0x0013,
        NETWORK_FILE_SYSTEM = 0x0014,
        NULL = 0x0015,
        PARALLEL_PORT = 0x0016,
        PHYSICAL_NETCARD = 0x0017,
        PRINTER = 0x0018,
        SCANNER = 0x0019,
        SERIAL_MOUSE_PORT = 0x001a,
        SERIAL_PORT = 0x001b,
        SCREEN = 0x001c,
        SOUND = 0x001d,
        STREAMS = 0x001e,
        TAPE = 0x001f,
        TAPE_FILE_SYSTEM = 0x0020,
        TRANSPORT = 0x0021,
        UNKNOWN = 0x0022,
        VIDEO = 0x0023,
        VIRTUAL_DISK = 0x0024,
        WAVE_IN = 0x0025,
        WAVE_OUT = 0x0026,
        /// <summary>
        /// The name starts with an underscore because a C# identifier cannot begin with a digit;
        /// STORAGE_BUS_TYPE._1394 follows the same rule.
        /// </summary>
        _8042_PORT = 0x0027,
        NETWORK_REDIRECTOR = 0x0028,
        BATTERY = 0x0029,
        BUS_EXTENDER = 0x002a,
        MODEM = 0x002b,
        VDM = 0x002c,
        MASS_STORAGE = 0x002d,
        SMB = 0x002e,
        KS = 0x002f,
        CHANGER = 0x0030,
        SMARTCARD = 0x0031,
        ACPI = 0x0032,
        DVD = 0x0033,
        FULLSCREEN_VIDEO = 0x0034,
        DFS_FILE_SYSTEM = 0x0035,
        DFS_VOLUME = 0x0036,
        SERENUM = 0x0037,
        TERMSRV = 0x0038,
        KSEC = 0x0039,
        FIPS = 0x003A,
        INFINIBAND = 0x003B,
        VMBUS = 0x003e,
        CRYPT_PROVIDER = 0x003f,
        WPD = 0x0040,
        BLUETOOTH = 0x0041,
        MT_COMPOSITE = 0x0042,
        MT_TRANSPORT = 0x0043,
        BIOMETRIC = 0x0044,
        PMI = 0x0045,
    }

    /// <summary>
    /// BUFFERED through NEITHER are implicitly 0 to 3 and fill the two low bits of a code. The last
    /// two members are aliases of 1 and 2, so ToString on those values may print either name.
    /// </summary>
    public enum METHOD
    {
        BUFFERED,
        IN_DIRECT,
        OUT_DIRECT,
        NEITHER,
        DIRECT_TO_HARDWARE = IN_DIRECT,
        DIRECT_FROM_HARDWARE = OUT_DIRECT,
    }

    /// <summary>
    /// Bit flags, so one capability word can combine several members. With Flags formatting, a
    /// value of 5 prints as "ATA_ID_CMD, SMART_CMD".
    /// </summary>
    [Flags]
    public enum CAP : UInt32
    {
        ATA_ID_CMD = 1,
        ATAPI_ID_CMD = 2,
        SMART_CMD = 4,
    }

    /// <summary>
    /// Implicitly numbered 0 to 2 and marshalled as a four-byte integer inside DISK_DETECTION_INFO.
    /// </summary>
    public enum DETECTION_TYPE
    {
        DetectNone,
        DetectInt13,
        DetectExInt13,
    };

    /// <summary>
    /// Assigns one bit to each of the eight IDE/ATAPI positions, filling the byte. Used for
    /// bIDEDeviceMap, so a map of 0x11 prints as "IDE_MASTER_PRIMARY, ATAPI_MASTER_PRIMARY".
    /// </summary>
    [Flags]
    public enum DEV_MAP : Byte
    {
        IDE_MASTER_PRIMARY = 1,
        IDE_SUBORDINATE_PRIMARY = 2,
        IDE_MASTER_SECONDARY = 4,
        IDE_SUBORDINATE_SECONDARY = 8,
        ATAPI_MASTER_PRIMARY = 16,
        ATAPI_SUBORDINATE_PRIMARY = 32,
        ATAPI_MASTER_SECONDARY = 64,
        ATAPI_SUBORDINATE_SECONDARY = 128,
    }

    /// <summary>
    /// DISK_GEOMETRY_EX reads this struct from just after the partition-information block and
    /// writes it back to the same place. Int13 and ExInt13 are laid out one after the other, not
    /// overlapped.
    /// </summary>
    public struct DISK_DETECTION_INFO
    {
        public UInt32 SizeOfDetectInfo;
        public DETECTION_TYPE DetectionType;
        public DISK_INT13_INFO Int13;
        public DISK_EX_INT13_INFO ExInt13;
    };

    /// <summary>
    /// Under the default sequential layout the UInt64 lands at offset 16 with no padding, because
    /// the five fields before it total 16 bytes.
    /// </summary>
    public struct DISK_EX_INT13_INFO
    {
        public UInt16 ExBufferSize;
        public UInt16 ExFlags;
        public UInt32 ExCylinders;
        public UInt32 ExHeads;
        public UInt32 ExSectorsPerTrack;
        public UInt64 ExSectorsPerDrive;
        public UInt16 ExSectorSize;
        public UInt16 ExReserved;
    };

    /// <summary>
    /// The first member of DISK_GEOMETRY_EX_Marshal. An eight-byte Cylinders, a four-byte MediaType
    /// and three UInt32 fields marshal to 24 bytes.
    /// </summary>
    public struct DISK_GEOMETRY
    {
        public UInt64 Cylinders;
        public MEDIA_TYPE MediaType;
        public UInt32 TracksPerCylinder;
        public UInt32 SectorsPerTrack;
        public UInt32 BytesPerSector;
    };

    /// <summary>
    /// A fixed header that lets the marshaller place Geometry and DiskSize and marks where the
    /// variable tail begins. Data is a one-byte placeholder at offset 32 (24 bytes of geometry plus
    /// the eight-byte DiskSize), and eight-byte alignment pads the struct to 40.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    private struct DISK_GEOMETRY_EX_Marshal
    {
        public DISK_GEOMETRY Geometry;
        public UInt64 DiskSize;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public Byte[] Data;
    };

    /// <summary>
    /// Managed view of a geometry reply whose tail holds a partition-info block of self-reported
    /// length, followed by detection info. The MBR and GPT views are both filled from the same
    /// bytes. DiskPartitionInfoMbr's SizeOfPartitionInfo and PartitionStyle drive both the offsets
    /// and the view chosen on write, so they must be set even for a GPT disk.
    /// </summary>
    public struct DISK_GEOMETRY_EX : IFromNative, IToNative
    {
        public DISK_GEOMETRY Geometry;
        public UInt64 DiskSize;
        public DISK_PARTITION_INFO_Mbr DiskPartitionInfoMbr;
        public DISK_PARTITION_INFO_Gpt DiskPartitionInfoGpt;
        public DISK_DETECTION_INFO DiskDetectionInfo;

        /// <summary>
        /// Reads the fixed header through the marshal struct, then the union and detection info at
        /// hand-computed offsets; ptr must cover the whole reported tail.
        /// </summary>
        public void FromNative(IntPtr ptr)
        {
            var native = Marshal.PtrToStructure<DISK_GEOMETRY_EX_Marshal>(ptr);
            Geometry = native.Geometry;
            DiskSize = native.DiskSize;

            // FromSizeOf returns 40, and subtracting 8 lands on offset 32, where the placeholder
            // and the partition info begin. Both views are read at that address and share
            // SizeOfPartitionInfo and PartitionStyle as their first two fields.
            var pData = ptr + FromSizeOf() - 8;
            DiskPartitionInfoMbr = Marshal.PtrToStructure<DISK_PARTITION_INFO_Mbr>(pData);
            DiskPartitionInfoGpt = Marshal.PtrToStructure<DISK_PARTITION_INFO_Gpt>(pData);

            // Detection info follows the partition block at 32 + SizeOfPartitionInfo, so a block
            // reporting 24 bytes puts it at offset 56. Convert.ToInt32 throws OverflowException if
            // the reported size exceeds Int32.MaxValue.
            var pDetectionInfo = ptr + FromSizeOf() - 8 + Convert.ToInt32(DiskPartitionInfoMbr.SizeOfPartitionInfo);
            DiskDetectionInfo = Marshal.PtrToStructure<DISK_DETECTION_INFO>(pDetectionInfo);
        }

        /// <summary>
        /// Returns 40: the header plus the padded one-byte placeholder, not the size of the whole
        /// reply.
        /// </summary>
        public Int32 FromSizeOf()
        {
            return Marshal.SizeOf<DISK_GEOMETRY_EX_Marshal>();
        }

        /// <summary>
        /// Writes the header, one partition view and the detection info into a buffer of at least
        /// ToSizeOf bytes.
        /// </summary>
        public void ToNative(IntPtr ptr)
        {
            // This is the offset of Data, 32, where the tail starts; both tail writes use it as
            // their base.
            var fromPtrToArrayStart = Marshal.OffsetOf(typeof(DISK_GEOMETRY_EX_Marshal), nameof(DISK_GEOMETRY_EX_Marshal.Data));

            var size = ToSizeOf();

            var toPtrToArrayStart = ptr + fromPtrToArrayStart;

            unsafe
            {
                // Zeroes the whole ToSizeOf span first, so bytes not covered by the later writes,
                // such as padding or the tail of the smaller MBR view, read as zero. The header is
                // then marshalled over the start of the buffer.
                NativeMemory.Clear(ptr.ToPointer(), (nuint)size);
                Marshal.StructureToPtr(new DISK_GEOMETRY_EX_Marshal
                {
                    Geometry = Geometry,
                    DiskSize = DiskSize,
                },
                    ptr, false);
            }

            // The style is read from the MBR view even when a GPT layout is being written. Only
            // GPT selects DiskPartitionInfoGpt; MBR and RAW both write the MBR view.
            var s = DiskPartitionInfoMbr.PartitionStyle;
            if (s == PARTITION_STYLE.GPT)
            {
                Marshal.StructureToPtr(DiskPartitionInfoGpt, toPtrToArrayStart, false);
            }
            else
            {
                Marshal.StructureToPtr(DiskPartitionInfoMbr, toPtrToArrayStart, false);
            }

            // The pointer advances by the stored SizeOfPartitionInfo, not by the size of the
            // struct just written, so the detection info lands where FromNative looks for it.
            toPtrToArrayStart += Convert.ToInt32(DiskPartitionInfoMbr.SizeOfPartitionInfo);

            Marshal.StructureToPtr(DiskDetectionInfo, toPtrToArrayStart, false);
        }

        public Int32 ToSizeOf()
        {
            var templateStructSize = Marshal.SizeOf<DISK_GEOMETRY_EX_Marshal>();
            // The subtraction cancels to the Data offset: 40 - (40 - 32) = 32. The total is
            // therefore 32 + SizeOfPartitionInfo + the marshalled size of DISK_DETECTION_INFO.
            var sansDataArraySize = templateStructSize - (templateStructSize - Marshal.OffsetOf<DISK_GEOMETRY_EX_Marshal>(nameof(DISK_GEOMETRY_EX_Marshal.Data)).ToInt32());

            /*
             * partition-info + detection-info
             */
            return sansDataArraySize + Convert.ToInt32(DiskPartitionInfoMbr.SizeOfPartitionInfo) + Marshal.SizeOf<DISK_DETECTION_INFO>();
        }
    };

    /// <summary>
    /// Shares its first two fields with DISK_PARTITION_INFO_Mbr, so either struct can be read at
    /// the same address; the caller uses PartitionStyle to decide which view to trust.
    /// </summary>
    public struct DISK_PARTITION_INFO_Gpt
    {
        public UInt32 SizeOfPartitionInfo;
        public PARTITION_STYLE PartitionStyle;
        public Guid DiskId;
    }

    /// <summary>
    /// The four-byte Signature follows the two four-byte fields, so this view is 12 bytes. It is
    /// shorter than the GPT view, whose Guid makes that one 24 bytes.
    /// </summary>
    public struct DISK_PARTITION_INFO_Mbr
    {
        public UInt32 SizeOfPartitionInfo;
        public PARTITION_STYLE PartitionStyle;
        public UInt32 Signature;
    }

    /// <summary>
    /// Under sequential layout, the UInt32 after the leading UInt16 gets two bytes of padding and
    /// starts at offset 4.
    /// </summary>
    public struct DISK_INT13_INFO
    {
        public UInt16 DriveSelect;
        public UInt32 MaxCylinders;
        public UInt16 SectorsPerTrack;
        public UInt16 MaxHeads;
        public UInt16 NumberDrives;
    };

    /// <summary>
    /// Has no explicit StructLayout, so the struct default (sequential) applies. Four single bytes
    /// precede the four-byte capability word without padding, and dwReserved is marshalled inline
    /// as 16 bytes, 24 bytes in total.
    /// </summary>
    public struct GETVERSIONPARAMS
    {
        public Byte bVersion;
        public Byte bRevision;
        public Byte bReserved;
        public DEV_MAP bIDEDeviceMap;
        public CAP fCapabilities;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public Int32[] dwReserved;

        /// <summary>
        /// The device map and capabilities print through Flags formatting, so each set bit appears
        /// by name.
        /// </summary>
        public override String ToString()
        {
            return $"Version={bVersion}, Revision={bRevision}, DeviceMap={bIDEDeviceMap}, Capabilities={fCapabilities}";
        }
    }

    /// <summary>
    /// Eight one-byte registers, so the sequential layout has no padding and marshals to exactly 8
    /// bytes, the same length as the task-file arrays IDEREGS_48 builds.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct IDEREGS_28 : IFromNative, IToNative
    {
        public Byte Feature;
        public Byte Count;
        public Byte LbaLow;
        public Byte LbaMid;
        public Byte LbaHigh;
        public Byte Device;
        public Byte Command;
        public Byte Reserved;

        /// <summary>
        /// Marshals a temporary and copies all eight fields into this instance, so the variable the
        /// method is called on is updated in place; thePtr must address at least 8 readable bytes.
        /// </summary>
        public void FromNative(IntPtr thePtr)
        {
            var aStruct = Marshal.PtrToStructure<IDEREGS_28>(thePtr);

            Feature = aStruct.Feature;
            Count = aStruct.Count;
            LbaLow = aStruct.LbaLow;
            LbaMid = aStruct.LbaMid;
            LbaHigh = aStruct.LbaHigh;
            Device = aStruct.Device;
            Command = aStruct.Command;
            Reserved = aStruct.Reserved;
        }

        /// <summary>
        /// Pins the array so its address stays fixed while FromNative reads it, and frees the
        /// handle even if reading throws. The array's length is not checked, so it must hold at
        /// least SizeOf() bytes.
        /// </summary>
        public void FromBytes(byte[] theBytes)
        {
            var handle = GCHandle.Alloc(theBytes, GCHandleType.Pinned);
            try
            {
                FromNative(Marshal.UnsafeAddrOfPinnedArrayElement(theBytes, 0));
            }
            finally
            {
                handle.Free();
            }
        }

        /// <summary>
        /// An explicit interface implementation, so FromSizeOf is reachable only through
        /// IFromNative; direct callers use SizeOf, which returns 8.
        /// </summary>
        Int32 IFromNative.FromSizeOf() => SizeOf();
        public Int32 SizeOf() => Marshal.SizeOf<IDEREGS_28>();

        public void ToNative(IntPtr thePtr)
        {
            // Passing true for fDeleteOld asks the marshaller to release reference fields in the
            // old content first; every field here is a byte, so nothing is released.
            Marshal.StructureToPtr(this, thePtr, true);
        }

        /// <summary>
        /// Allocates an 8-byte array, pins it and writes this struct into it, the reverse of
        /// FromBytes.
        /// </summary>
        public Byte[] ToBytes()
        {
            var aStructAsBytes = new Byte[SizeOf()];

            var handle = GCHandle.Alloc(aStructAsBytes, GCHandleType.Pinned);
            try
            {
                ToNative(Marshal.UnsafeAddrOfPinnedArrayElement(aStructAsBytes, 0));
            }
            finally
            {
                handle.Free();
            }

            return aStructAsBytes;
        }

        public Int32 ToSizeOf()
        {
            return SizeOf();
        }

        /// <summary>
        /// Splits a 28-bit LBA across the three LBA bytes and the low nibble of Device, and drops
        /// bits 28-31 of the input. Device is ORed rather than replaced, so a caller reusing the
        /// struct must clear Device's low nibble for a new value to stand alone. Example:
        /// 0x0ABCDEF1 gives LbaLow 0xF1, LbaMid 0xDE and LbaHigh 0xBC, and ORs 0x0A into Device.
        /// </summary>
        public void SetLba(UInt32 theLba)
        {
            LbaLow = unchecked((Byte)(theLba & 0x000000ff));
            LbaMid = unchecked((Byte)((theLba & 0x0000ff00) >> 8));
            LbaHigh = unchecked((Byte)((theLba & 0x00ff0000) >> 16));
            Device = unchecked((Byte)(Device | ((theLba & 0x0f000000) >> 24)));
        }

        /// <summary>
        /// Rebuilds only bits 0-23 from the three LBA bytes and does not read Device, so after
        /// SetLba(0x0ABCDEF1) this returns 0xBCDEF1.
        /// </summary>
        public UInt32 GetLba() => LbaLow | (UInt32)LbaMid << 8 | (UInt32)LbaHigh << 16;
    }

    /// <summary>
    /// Pack = 1 keeps the five 16-bit registers at offsets 0, 2, 4, 6 and 8, with Device and
    /// Command at 10 and 11, 12 bytes in all. Each 16-bit register holds its current-file byte in
    /// the low half and its previous-file byte in the high half, matching how the two task-file
    /// methods below split them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct IDEREGS_48 : IFromNative, IToNative
    {
        public UInt16 Feature;
        public UInt16 Count;
        public UInt16 LbaLow;
        public UInt16 LbaMid;
        public UInt16 LbaHigh;
        public Byte Device;
        public Byte Command;

        public void FromNative(IntPtr thePtr)
        {
            // The 16-bit fields are read one by one by offset through GetUShortAt. A full
            // marshalled copy then supplies the two byte fields at offsets 10 and 11.
            Feature = thePtr.GetUShortAt(0);
            Count = thePtr.GetUShortAt(2);
            LbaLow = thePtr.GetUShortAt(4);
            LbaMid = thePtr.GetUShortAt(6);
            LbaHigh = thePtr.GetUShortAt(8);

            var aStruct = Marshal.PtrToStructure<IDEREGS_48>(thePtr);
            Device = aStruct.Device;
            Command = aStruct.Command;
        }

        Int32 IFromNative.FromSizeOf() => SizeOf();
        public Int32 SizeOf() => Marshal.SizeOf<IDEREGS_48>();

        /// <summary>
        /// Writes the 16-bit fields by offset, then marshals the whole struct over the same 12
        /// bytes.
        /// </summary>
        public void ToNative(IntPtr thePtr)
        {
            thePtr.SetUShortAt(0, Feature);
            thePtr.SetUShortAt(2, Count);
            thePtr.SetUShortAt(4, LbaLow);
            thePtr.SetUShortAt(6, LbaMid);
            thePtr.SetUShortAt(8, LbaHigh);
            Marshal.StructureToPtr(this, thePtr, true);
        }

        public Int32 ToSizeOf()
        {
            return SizeOf();
        }

        /// <summary>
        /// Splits a 48-bit LBA into three 16-bit words; bits 48-63 are dropped and Device is not
        /// changed. Example: 0x123456789A gives LbaLow 0x789A, LbaMid 0x3456 and LbaHigh 0x0012.
        /// </summary>
        public void SetLba(UInt64 theLba)
        {
            LbaLow = unchecked((UInt16)(theLba & 0xffff));                     // Bits 0-15.
            LbaMid = unchecked((UInt16)((theLba & 0xffff0000) >> 16));         // Bits 16-31.
            LbaHigh = unchecked((UInt16)((theLba & 0xffff00000000) >> 32));    // Bits 32-47.
        }

        /// <summary>
        /// Reassembles the three words into one value; for the example above it returns
        /// 0x123456789A again.
        /// </summary>
        public UInt64 GetLba() => LbaLow | (UInt64)LbaMid << 16 | (UInt64)LbaHigh << 32;

        /// <summary>
        /// Builds the eight-byte current task file from the low bytes of Feature and Count, LBA
        /// bits 0-23 (both bytes of LbaLow and the low byte of LbaMid), then Device and Command,
        /// with a trailing zero. For LBA 0x123456789A, bytes 2-4 are 0x9A, 0x78 and 0x56.
        /// </summary>
        public Byte[] ToCurrentTaskFileBytes()
        {
            var tf = new Byte[8];

            tf[0] = unchecked((Byte)(Feature & 0xff));                  // Low data bits 0 - 7
            tf[1] = unchecked((Byte)(Count & 0xff));                    // Low data bits 8 - 15
            tf[2] = unchecked((Byte)(LbaLow & 0xff));                   // Low data bits 16 - 23
            tf[3] = unchecked((Byte)((LbaLow & ((UInt32)0xff << 8)) >>> 8)); // Low data bits 24 - 31
            tf[4] = unchecked((Byte)(LbaMid & 0xff));                   // Low data bits 32 - 39
            tf[5] = Device;
            tf[6] = Command;
            tf[7] = 0;

            return tf;
        }

        /// <summary>
        /// Builds the matching previous task file from the high bytes of Feature and Count,
        /// followed by LBA bits 24-47 (the high byte of LbaMid and both bytes of LbaHigh). For LBA
        /// 0x123456789A, bytes 2-4 are 0x34, 0x12 and 0x00. Device and Command are repeated, and
        /// byte 7 stays zero from array creation.
        /// </summary>
        public Byte[] ToPreviousTaskFileBytes()
        {
            var tfHob = new Byte[8];

            tfHob[0] = unchecked((Byte)((Feature & ((UInt32)0xff00)) >>> 8)); // High data bits 0 - 7
            tfHob[1] = unchecked((Byte)((Count & ((UInt32)0xff00)) >>> 8));   // High data bits 8 - 15
            tfHob[2] = unchecked((Byte)((LbaMid & ((UInt32)0xff00)) >>> 8));  // High data bits 16 - 23
            tfHob[3] = unchecked((Byte)(LbaHigh & 0xff));                     // High data bits 24 - 31
            tfHob[4] = unchecked((Byte)((LbaHigh & ((UInt32)0xff00)) >>> 8)); // High data bits 32 - 39
            tfHob[5] = Device;
            tfHob[6] = Command;

            return tfHob;
        }
    };

    /// <summary>
    /// Has the same eight-byte shape as IDEREGS_28, with Err and Status in the places Feature and
    /// Command hold there.
    /// </summary>
    public struct IDEREGS_RETURN_28 : IFromNative
    {
        public Byte Err;
        public Byte Count;
        public Byte LbaLow;
        public Byte LbaMid;
        public Byte LbaHigh;
        public Byte Device;
        public Byte Status;
        public Byte Reserved;

        /// <summary>
        /// The casts reinterpret the raw bytes as the Flags enums; bits that have no named member
        /// are kept and print as part of a number.
        /// </summary>
        public IdeReturnGeneralErr GeneralErr { get => (IdeReturnGeneralErr)Err; }
        public IdeReturnGeneralStatus GeneralStatus { get => (IdeReturnGeneralStatus)Status; }

        public void FromNative(IntPtr thePtr)
        {
            var aStruct = Marshal.PtrToStructure<IDEREGS_RETURN_28>(thePtr);

            Err = aStruct.Err;
            Count = aStruct.Count;
            LbaLow = aStruct.LbaLow;
            LbaMid = aStruct.LbaMid;
            LbaHigh = aStruct.LbaHigh;
            Device = aStruct.Device;
            Status = aStruct.Status;
            Reserved = aStruct.Reserved;
        }

        public void FromBytes(byte[] theBytes)
        {
            var handle = GCHandle.Alloc(theBytes, GCHandleType.Pinned);
            try
            {
                FromNative(Marshal.UnsafeAddrOfPinnedArrayElement(theBytes, 0));
            }
            finally
            {
                handle.Free();
            }
        }

        Int32 IFromNative.FromSizeOf() => SizeOf();
        public Int32 SizeOf() => Marshal.SizeOf<IDEREGS_RETURN_28>();

        /// <summary>
        /// Performs the same 24-bit reassembly as IDEREGS_28.GetLba and does not include Device.
        /// </summary>
        public UInt32 GetLba() => LbaLow | (UInt32)LbaMid << 8 | (UInt32)LbaHigh << 16;
    };

    /// <summary>
    /// Pack = 1 puts Err at offset 0, the four 16-bit fields at the odd offsets 1, 3, 5 and 7, and
    /// Device and Status at 9 and 10, 11 bytes in total. FromNative and FromBytes both depend on
    /// these offsets.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct IDEREGS_RETURN_48 : IFromNative
    {
        public Byte Err;
        public UInt16 Count;
        public UInt16 LbaLow;
        public UInt16 LbaMid;
        public UInt16 LbaHigh;
        public Byte Device;
        public Byte Status;

        public IdeReturnGeneralErr GeneralErr { get => (IdeReturnGeneralErr)Err; }
        public IdeReturnGeneralStatus GeneralStatus { get => (IdeReturnGeneralStatus)Status; }

        /// <summary>
        /// Reads the 16-bit fields by explicit offset through GetUShortAt, and takes Err, Device
        /// and Status from a marshalled copy.
        /// </summary>
        public void FromNative(IntPtr thePtr)
        {
            var aStruct = Marshal.PtrToStructure<IDEREGS_RETURN_48>(thePtr);

            Err = aStruct.Err;
            Count = thePtr.GetUShortAt(1);
            LbaLow = thePtr.GetUShortAt(3);
            LbaMid = thePtr.GetUShortAt(5);
            LbaHigh = thePtr.GetUShortAt(7);
            Device = aStruct.Device;
            Status = aStruct.Status;
        }

        Int32 IFromNative.FromSizeOf() => SizeOf();
        public Int32 SizeOf() => Marshal.SizeOf<IDEREGS_RETURN_48>();

        public UInt64 GetLba() => LbaLow | (UInt64)LbaMid << 16 | (UInt64)LbaHigh << 32;

        /// <summary>
        /// Merges a current file (theHob0Bytes) and a previous file (theHob1Bytes) into the 11-byte
        /// packed layout, then parses it. Count and LbaMid take their first byte from the current
        /// file and their second from the previous one; LbaLow comes entirely from the current file
        /// and LbaHigh entirely from the previous one, the same split the two task-file builders
        /// use. theHob0Bytes needs at least 7 bytes and theHob1Bytes at least 5, and Err, Device
        /// and Status come only from the current file.
        /// </summary>
        public void FromBytes(Byte[] theHob0Bytes, Byte[] theHob1Bytes)
        {
            var array = new Byte[11];

            array[0] = theHob0Bytes[0];
            array[1] = theHob0Bytes[1];
            array[2] = theHob1Bytes[1];
            array[3] = theHob0Bytes[2];
            array[4] = theHob0Bytes[3];
            array[5] = theHob0Bytes[4];
            array[6] = theHob1Bytes[2];
            array[7] = theHob1Bytes[3];
            array[8] = theHob1Bytes[4];
            array[9] = theHob0Bytes[5];
            array[10] = theHob0Bytes[6];

            var handle = GCHandle.Alloc(array, GCHandleType.Pinned);
            try
            {
                FromNative(Marshal.UnsafeAddrOfPinnedArrayElement(array, 0));
            }
            finally
            {
                handle.Free();
            }
        }
    };

    /// <summary>
    /// Pack = 1 with an explicit Size of 32: the four-byte cBufferSize, the 8-byte register block
    /// at offset 4, the drive number at 12, then 3 and 16 reserved bytes, which add up to exactly
    /// 32. The fixed buffers keep the reserved areas inline, which requires the unsafe modifier.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 32)]
    public unsafe struct SENDCMDINPARAMS
    {
        public int cBufferSize;
        public IDEREGS_28 irDriveRegs;
        public byte bDriveNumber;
        public fixed byte bReserved[3];
        public fixed Int32 dwReserved[4];
    }

    /// <summary>
    /// A header only. The four-byte cBufferSize plus the 12-byte DRIVERSTATUS make the declared 16
    /// bytes, and returned data starts right after it, which is where the generic version below
    /// reads its buffer.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 16)]
    public struct SENDCMDOUTPARAMS
    {
        public int cBufferSize;
        public DRIVERSTATUS DriverStatus;
    }

    /// <summary>
    /// Parses the 16-byte reply header and passes the bytes after it to T's own FromNative. When T
    /// is a struct, the constructor stores a copy of the argument, and FromNative updates that copy
    /// rather than the caller's original.
    /// </summary>
    public struct SENDCMDOUTPARAMS<T> : IFromNative where T : IFromNative, new()
    {
        public int cBufferSize;
        public DRIVERSTATUS DriverStatus;
        public T bBuffer;

        public SENDCMDOUTPARAMS(T theBuffer)
        {
            cBufferSize = 0;
            DriverStatus = new DRIVERSTATUS();
            bBuffer = theBuffer;
        }

        public void FromNative(IntPtr thePtr)
        {
            // Reads cBufferSize from offset 0, DriverStatus from its field offset in the
            // non-generic header (4), and T from offset 16, the end of that header.
            cBufferSize = thePtr.GetIntegerAt(0);
            DriverStatus = Marshal.PtrToStructure<DRIVERSTATUS>(thePtr + Marshal.OffsetOf<SENDCMDOUTPARAMS>(nameof(SENDCMDOUTPARAMS.DriverStatus)));
            bBuffer.FromNative(thePtr + Marshal.SizeOf<SENDCMDOUTPARAMS>());
        }

        Int32 IFromNative.FromSizeOf() => SizeOf();
        /// <summary>
        /// Reports only the 16-byte header, not the size of T, so a caller sizing a receive buffer
        /// must add the payload size itself.
        /// </summary>
        public Int32 SizeOf() => Marshal.SizeOf<SENDCMDOUTPARAMS>();
    }

    /// <summary>
    /// Seven UInt32 fields, 28 bytes with no padding; FromNative copies them out of a marshalled
    /// temporary.
    /// </summary>
    public struct STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR : IFromNative
    {
        public UInt32 Version;
        public UInt32 Size;
        public UInt32 BytesPerCacheLine;
        public UInt32 BytesOffsetForCacheAlignment;
        /// <summary>
        /// Sector Size
        /// </summary>
        public UInt32 BytesPerLogicalSector;
        public UInt32 BytesPerPhysicalSector;
        public UInt32 BytesOffsetForSectorAlignment;

        public void FromNative(IntPtr ptr)
        {
            var structData = Marshal.PtrToStructure<STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR>(ptr);
            Version = structData.Version;
            Size = structData.Size;
            BytesPerCacheLine = structData.BytesPerCacheLine;
            BytesOffsetForCacheAlignment = structData.BytesOffsetForCacheAlignment;
            BytesPerLogicalSector = structData.BytesPerLogicalSector;
            BytesPerPhysicalSector = structData.BytesPerPhysicalSector;
            BytesOffsetForSectorAlignment = structData.BytesOffsetForSectorAlignment;
        }

        public Int32 FromSizeOf()
        {
            return Marshal.SizeOf(typeof(STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR));
        }
    }

    /// <summary>
    /// Two UInt32 fields followed by a bool marshalled as a single byte (I1) rather than the
    /// default four-byte BOOL. Four-byte alignment pads the struct, so Marshal.SizeOf reports 12.
    /// </summary>
    public struct DEVICE_TRIM_DESCRIPTOR : IFromNative
    {
        public UInt32 Version;
        public UInt32 Size;
        /// <summary>
        /// TRIM supported
        /// </summary>
        [MarshalAs(UnmanagedType.I1)]
        public bool TrimEnabled;

        public void FromNative(IntPtr ptr)
        {
            var structData = Marshal.PtrToStructure<DEVICE_TRIM_DESCRIPTOR>(ptr);
            Version = structData.Version;
            Size = structData.Size;
            TrimEnabled = structData.TrimEnabled;
        }

        public Int32 FromSizeOf()
        {
            return Marshal.SizeOf(typeof(DEVICE_TRIM_DESCRIPTOR));
        }
    }

    /// <summary>
    /// Uses the same 4 + 4 + one-byte layout as DEVICE_TRIM_DESCRIPTOR, so FromSizeOf also returns
    /// 12.
    /// </summary>
    public struct DEVICE_SEEK_PENALTY_DESCRIPTOR : IFromNative
    {
        public UInt32 Version;
        public UInt32 Size;
        [MarshalAs(UnmanagedType.I1)]
        public bool IncursSeekPenalty;

        public void FromNative(IntPtr ptr)
        {
            var structData = Marshal.PtrToStructure<DEVICE_SEEK_PENALTY_DESCRIPTOR>(ptr);
            Version = structData.Version;
            Size = structData.Size;
            IncursSeekPenalty = structData.IncursSeekPenalty;
        }

        public Int32 FromSizeOf()
        {
            return Marshal.SizeOf(typeof(DEVICE_SEEK_PENALTY_DESCRIPTOR));
        }
    }

    /// <summary>
    /// A 16-byte Guid followed by three UInt64 values, 40 bytes in all; this exactly fills the
    /// remainder of the 48-byte GPT header below.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct DRIVE_LAYOUT_INFORMATION_GPT
    {
        public Guid DiskId;
        public UInt64 StartingUsableOffset;
        public UInt64 UsableLength;
        public UInt64 MaxPartitionCount;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct DRIVE_LAYOUT_INFORMATION_MBR
    {
        public UInt64 Signature;
    }

    /// <summary>
    /// Both header variants have an explicit Size of 48, so they are the same size. The GPT form
    /// fills it exactly (4 + 4 + 40), and the MBR form (4 + 4 + 8) is padded to match, so partition
    /// entries start at offset 48 whichever style is read.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 48)]
    private struct DRIVE_LAYOUT_INFORMATION_EX_Gpt_Marshal
    {
        #region Common 2
        public PARTITION_STYLE PartitionStyle;
        public UInt32 PartitionCount;
        #endregion

        public DRIVE_LAYOUT_INFORMATION_GPT Gpt;
    };

    /// <summary>
    /// Has the same leading fields as the GPT header, so both can be read from one pointer and
    /// their PartitionStyle and PartitionCount agree.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 48)]
    private struct DRIVE_LAYOUT_INFORMATION_EX_Mbr_Marshal
    {
        #region Common 2
        public PARTITION_STYLE PartitionStyle;
        public UInt32 PartitionCount;
        #endregion

        public DRIVE_LAYOUT_INFORMATION_MBR Mbr;
    };

    /// <summary>
    /// Drive layout information
    /// </summary>
    /// <remarks>
    /// ```plaintext
    ///   +---------------------------------+
    ///   | [DRIVE_LAYOUT_INFORMATION_EX]   |
    ///   +---------------------------------+
    ///                   |
    ///     Partition Style MBR | GPT
    ///   +---------------------------------+
    ///   | [DRIVE_LAYOUT_INFORMATION_MBR]  |
    ///   | - or -                          |
    ///   | [DRIVE_LAYOUT_INFORMATION_GPT]  |
    ///   +---------------------------------+
    ///                   |
    ///           n = Partition count
    ///   +---------------------------------+
    ///   | [PARTITION_INFORMATION_EX][0]   |
    ///   | [PARTITION_INFORMATION_EX][1]   |
    ///   | [PARTITION_INFORMATION_EX][DIM] |
    ///   | - or -                          |
    ///   | [...][N]                        |
    ///   +---------------------------------+
    /// ```
    /// </remarks>
    public struct DRIVE_LAYOUT_INFORMATION_EX : IFromNative, IToNative
    {
        #region Common
        /// <summary>
        /// Selects which of Mbr and Gpt, and which entry array, holds data; the other one keeps its
        /// default or is set to empty by FromNative.
        /// </summary>
        public PARTITION_STYLE PartitionStyle;
        public UInt32 PartitionCount;
        #endregion

        public DRIVE_LAYOUT_INFORMATION_MBR Mbr;
        public DRIVE_LAYOUT_INFORMATION_GPT Gpt;
        /// <summary>
        /// FromNative fills only the array matching PartitionStyle and sets the other to an empty
        /// array. ToNative writes PartitionCount entries from the matching array, so that array
        /// must hold at least PartitionCount entries.
        /// </summary>
        public PARTITION_INFORMATION_EX_Mbr[] MbrPartitionEntries;
        public PARTITION_INFORMATION_EX_Gpt[] GptPartitionEntries;

        /// <summary>
        /// Reads the 48-byte header through both views, then chooses the array, entry size and
        /// union member by style. For GPT or MBR it reads each 144-byte record at 48 + i × 144. For
        /// RAW or any other value, both arrays are empty and the loop stores nothing.
        /// </summary>
        public void FromNative(IntPtr ptr)
        {
            var structDataMbr = Marshal.PtrToStructure<DRIVE_LAYOUT_INFORMATION_EX_Mbr_Marshal>(ptr);
            var structDataGpt = Marshal.PtrToStructure<DRIVE_LAYOUT_INFORMATION_EX_Gpt_Marshal>(ptr);

            PartitionStyle = structDataMbr.PartitionStyle;
            PartitionCount = structDataMbr.PartitionCount;

            var structSize = 0;
            switch (PartitionStyle)
            {
                case PARTITION_STYLE.GPT:
                    // PartitionCount - 1 + 1 equals PartitionCount, so four partitions give an
                    // array of four whose records start at offsets 48, 192, 336 and 480.
                    GptPartitionEntries = new PARTITION_INFORMATION_EX_Gpt[PartitionCount - 1 + 1];
                    MbrPartitionEntries = [];
                    structSize = Marshal.SizeOf<PARTITION_INFORMATION_EX_Gpt>();

                    Gpt = structDataGpt.Gpt;

                    break;

                case PARTITION_STYLE.MBR:
                    GptPartitionEntries = [];
                    MbrPartitionEntries = new PARTITION_INFORMATION_EX_Mbr[PartitionCount - 1 + 1];
                    structSize = Marshal.SizeOf<PARTITION_INFORMATION_EX_Mbr>();

                    Mbr = structDataMbr.Mbr;

                    break;

                default:
                    GptPartitionEntries = [];
                    MbrPartitionEntries = [];
                    structSize = 0;

                    break;
            }

            // The bound Convert.ToInt32(PartitionCount) - 1 with <= runs exactly PartitionCount
            // times, and not at all when the count is 0; a count above Int32.MaxValue makes
            // Convert throw.
            for (var i = 0; i <= Convert.ToInt32(PartitionCount) - 1; i++)
            {
                var pNext = ptr + FromSizeOf() + (i * structSize);
                switch (PartitionStyle)
                {
                    case PARTITION_STYLE.GPT:
                        GptPartitionEntries[i] = Marshal.PtrToStructure<PARTITION_INFORMATION_EX_Gpt>(pNext);
                        break;

                    case PARTITION_STYLE.MBR:
                        MbrPartitionEntries[i] = Marshal.PtrToStructure<PARTITION_INFORMATION_EX_Mbr>(pNext);
                        break;
                }
            }
        }

        /// <summary>
        /// Returns 48, the size both header variants share; FromNative uses it as the offset of the
        /// first entry.
        /// </summary>
        public Int32 FromSizeOf()
        {
            return Marshal.SizeOf(typeof(DRIVE_LAYOUT_INFORMATION_EX_Gpt_Marshal));
        }

        /// <summary>
        /// Writes the header and PartitionCount records into a buffer of at least ToSizeOf bytes.
        /// </summary>
        public void ToNative(IntPtr ptr)
        {
            var currentPtr = ptr;

            unsafe
            {
                // Clears ToSizeOf bytes first. For RAW or an unknown style ToSizeOf is 0, so
                // nothing is cleared, no header is written, and the method returns at the default
                // branch below.
                NativeMemory.Clear(ptr.ToPointer(), (nuint)ToSizeOf());

                switch (PartitionStyle)
                {
                    case PARTITION_STYLE.MBR:
                        Marshal.StructureToPtr(new DRIVE_LAYOUT_INFORMATION_EX_Mbr_Marshal
                        {
                            PartitionStyle = PartitionStyle,
                            PartitionCount = PartitionCount,
                            Mbr = Mbr,
                        }, ptr, false);
                        break;

                    case PARTITION_STYLE.GPT:
                        Marshal.StructureToPtr(new DRIVE_LAYOUT_INFORMATION_EX_Gpt_Marshal
                        {
                            PartitionStyle = PartitionStyle,
                            PartitionCount = PartitionCount,
                            Gpt = Gpt,
                        }, ptr, false);
                        break;
                }
            }

            // Entries start 48 bytes in for either style, because both header structs declare Size
            // = 48.
            switch (PartitionStyle)
            {
                case PARTITION_STYLE.MBR:
                    currentPtr += Marshal.SizeOf<DRIVE_LAYOUT_INFORMATION_EX_Mbr_Marshal>();
                    break;

                case PARTITION_STYLE.GPT:
                    currentPtr += Marshal.SizeOf<DRIVE_LAYOUT_INFORMATION_EX_Gpt_Marshal>();
                    break;

                default:
                    return;
            }

            // Writes PartitionCount records, 144 bytes apart, from the array matching the style;
            // the other array is never read.
            for (var i = 0; i <= Convert.ToInt32(PartitionCount) - 1; i++)
            {
                switch (PartitionStyle)
                {
                    case PARTITION_STYLE.GPT:
                        Marshal.StructureToPtr(GptPartitionEntries[i], currentPtr, false);
                        currentPtr += Marshal.SizeOf<PARTITION_INFORMATION_EX_Gpt>();
                        break;

                    case PARTITION_STYLE.MBR:
                        Marshal.StructureToPtr(MbrPartitionEntries[i], currentPtr, false);
                        currentPtr += Marshal.SizeOf<PARTITION_INFORMATION_EX_Mbr>();
                        break;
                }
            }
        }

        /// <summary>
        /// Returns the 48-byte header plus 144 bytes per entry. It counts the MBR array if that is
        /// non-empty and otherwise the GPT array, taking the count from the array length rather
        /// than PartitionCount, so ToNative stays inside the buffer only when the two agree.
        /// Example: MBR with 4 entries gives 48 + 4 × 144 = 624, and RAW gives 0.
        /// </summary>
        public Int32 ToSizeOf()
        {
            var structSize = 0;

            switch (PartitionStyle)
            {
                case PARTITION_STYLE.GPT:
                    structSize += Marshal.SizeOf<DRIVE_LAYOUT_INFORMATION_EX_Gpt_Marshal>();
                    break;

                case PARTITION_STYLE.MBR:
                    structSize += Marshal.SizeOf<DRIVE_LAYOUT_INFORMATION_EX_Mbr_Marshal>();
                    break;

                default:
                    return 0;
            }

            if (MbrPartitionEntries is not null &&
                MbrPartitionEntries.Length > 0)
            {
                structSize += Marshal.SizeOf<PARTITION_INFORMATION_EX_Mbr>() * MbrPartitionEntries.Length;
            }
            else if (GptPartitionEntries is not null
                     && GptPartitionEntries.Length > 0)
            {
                structSize += Marshal.SizeOf<PARTITION_INFORMATION_EX_Gpt>() * GptPartitionEntries.Length;
            }

            return structSize;
        }
    };

    /// <summary>
    /// CharSet.Unicode makes Name an inline UTF-16 field of 36 characters (72 bytes). With two
    /// Guids and a UInt64 ahead of it, the struct marshals to 112 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct PARTITION_INFORMATION_GPT
    {
        public Guid PartitionType;
        public Guid PartitionId;
        public UInt64 Attributes;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 36)]
        public string Name;
    }

    /// <summary>
    /// The type byte and the two one-byte bools occupy offsets 0-2; padding then aligns
    /// HiddenSectors to offset 4, for 8 bytes in total.
    /// </summary>
    public struct PARTITION_INFORMATION_MBR
    {
        public PARTITION PartitionType;
        [MarshalAs(UnmanagedType.I1)]
        public bool BootIndicator;
        [MarshalAs(UnmanagedType.I1)]
        public bool RecognizedPartition;
        public UInt32 HiddenSectors;
    }

    /// <summary>
    /// The common fields end after RewritePartition at offset 28. Padding aligns the union member
    /// to offset 32, and Size = 144 fixes the record stride, which the GPT payload (32 + 112) fills
    /// exactly.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 144)]
    public struct PARTITION_INFORMATION_EX_Gpt
    {
        public PARTITION_STYLE PartitionStyle;
        public UInt64 StartingOffset;
        public UInt64 PartitionLength;
        public UInt32 PartitionNumber;
        [MarshalAs(UnmanagedType.I1)]
        public bool RewritePartition;
        public PARTITION_INFORMATION_GPT Gpt;
    };

    /// <summary>
    /// Has the same common prefix and 144-byte size as the GPT record, so one stride works for both
    /// styles; the 8-byte MBR payload at offset 32 leaves the rest of the record as padding.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 144)]
    public struct PARTITION_INFORMATION_EX_Mbr
    {
        public PARTITION_STYLE PartitionStyle;
        public UInt64 StartingOffset;
        public UInt64 PartitionLength;
        public UInt32 PartitionNumber;
        [MarshalAs(UnmanagedType.I1)]
        public bool RewritePartition;
        public PARTITION_INFORMATION_MBR Mbr;
    };

    /// <summary>
    /// A managed record holding both payload kinds. FromNative fills the one matching the stored
    /// style and resets the other to its default.
    /// </summary>
    public struct PARTITION_INFORMATION_EX : IFromNative
    {
        public PARTITION_STYLE PartitionStyle;
        public UInt64 StartingOffset;
        public UInt64 PartitionLength;
        public UInt32 PartitionNumber;
        [MarshalAs(UnmanagedType.I1)]
        public bool RewritePartition;

        public PARTITION_INFORMATION_MBR Mbr;
        public PARTITION_INFORMATION_GPT Gpt;

        public void FromNative(IntPtr ptr)
        {
            // The style is the first four bytes of every record, so it is read first to choose
            // which layout to marshal.
            var partitionStyle = (PARTITION_STYLE)Marshal.ReadInt32(ptr);
            switch (partitionStyle)
            {
                case PARTITION_STYLE.GPT:
                    {
                        var structData = Marshal.PtrToStructure<PARTITION_INFORMATION_EX_Gpt>(ptr);

                        AssignCommon(structData.PartitionStyle,
                            structData.StartingOffset,
                            structData.PartitionLength,
                            structData.PartitionNumber,
                            structData.RewritePartition);

                        Gpt = structData.Gpt;
                        Mbr = new PARTITION_INFORMATION_MBR();
                        break;
                    }

                case PARTITION_STYLE.MBR:
                    {
                        var structData = Marshal.PtrToStructure<PARTITION_INFORMATION_EX_Mbr>(ptr);

                        AssignCommon(structData.PartitionStyle,
                            structData.StartingOffset,
                            structData.PartitionLength,
                            structData.PartitionNumber,
                            structData.RewritePartition);

                        Mbr = structData.Mbr;
                        Gpt = new PARTITION_INFORMATION_GPT();
                        break;
                    }

                // Any other style, such as RAW, has its common fields parsed through the MBR
                // layout, but both payloads are reset to their defaults.
                default:
                    {
                        // Treat as MBR
                        var structData = Marshal.PtrToStructure<PARTITION_INFORMATION_EX_Mbr>(ptr);

                        AssignCommon(structData.PartitionStyle,
                            structData.StartingOffset,
                            structData.PartitionLength,
                            structData.PartitionNumber,
                            structData.RewritePartition);

                        Mbr = new PARTITION_INFORMATION_MBR();
                        Gpt = new PARTITION_INFORMATION_GPT();
                        break;
                    }
            }
        }

        /// <summary>
        /// Used by every branch, so the five common fields are set the same way whichever layout
        /// was read.
        /// </summary>
        private void AssignCommon(PARTITION_STYLE styleValue,
                                UInt64 startingOffsetValue,
                                UInt64 partitionLengthValue,
                                UInt32 partitionNumberValue,
                                Boolean rewritePartitionValue)
        {
            PartitionStyle = styleValue;
            StartingOffset = startingOffsetValue;
            PartitionLength = partitionLengthValue;
            PartitionNumber = partitionNumberValue;
            RewritePartition = rewritePartitionValue;
        }

        /// <summary>
        /// Returns 144, the record stride; the MBR record is the same size, so choosing the GPT
        /// type here does not change the value.
        /// </summary>
        public int FromSizeOf()
        {
            return Marshal.SizeOf<PARTITION_INFORMATION_EX_Gpt>();
        }
    }

    /// <summary>
    /// Pack = 1 gives two error bytes, two reserved bytes and eight reserved bytes, 12 in total,
    /// which is what SENDCMDOUTPARAMS adds after its four-byte count.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public unsafe struct DRIVERSTATUS
    {
        public byte bDriverError;
        public byte bIDEError;
        public fixed byte bReserved[2];
        public fixed Int32 dwReserved[2];
    }

    /// <summary>
    /// Flags over the returned Err byte, with names only for bits 2, 4, 6 and 7; any other set bit
    /// prints as a number.
    /// </summary>
    [Flags]
    public enum IdeReturnGeneralErr : Byte
    {
        Abort = 4,
        IdNotFound = 0x10,
        UncorrectableError = 0x40,
        InterfaceCrc = 0x80,
    }

    /// <summary>
    /// Names only bits 0, 1, 3, 5 and 7 of the returned Status byte; the remaining bits survive the
    /// cast but have no name.
    /// </summary>
    [Flags]
    public enum IdeReturnGeneralStatus : Byte
    {
        StatusError = 1,
        SenseDataAvailable = 2,
        TransportDependent1 = 8,
        DeviceFault = 32,
        TransportDependent2 = 128,
    }

    /// <summary>
    /// Members are numbered implicitly from 0 in declaration order, so FixedMedia is 12. Inserting
    /// or reordering members would change how the numbers marshalled into DISK_GEOMETRY.MediaType
    /// are read.
    /// </summary>
    public enum MEDIA_TYPE
    {
        Unknown,
        F5_1Pt2_512,
        F3_1Pt44_512,
        F3_2Pt88_512,
        F3_20Pt8_512,
        F3_720_512,
        F5_360_512,
        F5_320_512,
        F5_320_1024,
        F5_180_512,
        F5_160_512,
        RemovableMedia,
        FixedMedia,
        F3_120M_512,
        F3_640_512,
        F5_640_512,
        F5_720_512,
        F3_1Pt2_512,
        F3_1Pt23_1024,
        F5_1Pt23_1024,
        F3_128Mb_512,
        F3_230Mb_512,
        F8_256_128,
        F3_200Mb_512,
        F3_240M_512,
        F3_32M_512
    };

    /// <summary>
    /// Byte-sized, so it takes a single byte as PARTITION_INFORMATION_MBR.PartitionType; a type
    /// byte with no member still keeps its number after marshalling.
    /// </summary>
    public enum PARTITION : byte
    {
        ENTRY_UNUSED = 0x00,
        FAT_12 = 0x01,
        XENIX_1 = 0x02,
        XENIX_2 = 0x03,
        FAT_16 = 0x04,
        EXTENDED = 0x05,
        HUGE = 0x06,
        IFS = 0x07,
        OS2BOOTMGR = 0x0A,
        FAT32 = 0x0B,
        FAT32_XINT13 = 0x0C,
        XINT13 = 0x0E,
        XINT13_EXTENDED = 0x0F,
        PREP = 0x41,
        LDM = 0x42,
        UNIX = 0x63
    };

    /// <summary>
    /// Implicitly MBR = 0, GPT = 1 and RAW = 2, marshalled as four bytes. The code above tests GPT
    /// and MBR explicitly and handles every other value as it handles RAW.
    /// </summary>
    public enum PARTITION_STYLE
    {
        MBR,
        GPT,
        RAW,
    }

    /// <summary>
    /// Managed form of a descriptor whose native layout is a 36-byte header
    /// (STORAGE_DEVICE_DESCRIPTOR_Marshal), followed by raw property bytes and zero-terminated ANSI
    /// strings. The strings are located by offsets from the start of the buffer, and an offset of 0
    /// means the string is absent.
    /// </summary>
    public struct STORAGE_DEVICE_DESCRIPTOR : IFromNative, IToNative
    {
        public Int32 Version;
        public Int32 Size;
        public Byte DeviceType;
        public Byte DeviceTypeModifier;
        public Boolean RemovableMedia;
        public Boolean CommandQueueing;
        public String VendorId;
        public String ProductId;
        public String ProductRevision;
        public String SerialNumber;
        public STORAGE_BUS_TYPE BusType;
        public Byte[] RawDeviceProperties;

        /// <summary>
        /// Concatenation of <see cref="VendorId"/> + <see cref="ProductId"/>
        /// </summary>
        public String Model
        {
            // Concatenates without a separator. A null part contributes nothing, so Model is an
            // empty string when both parts are null.
            get => VendorId + ProductId;
        }

        public unsafe void FromNative(IntPtr ptr)
        {
            var structData = Marshal.PtrToStructure<STORAGE_DEVICE_DESCRIPTOR_Marshal>(ptr);
            Version = structData.Version;
            Size = structData.Size;
            DeviceType = structData.DeviceType;
            DeviceTypeModifier = structData.DeviceTypeModifier;
            RemovableMedia = structData.RemovableMedia;
            CommandQueueing = structData.CommandQueueing;

            // A zero offset leaves the field at whatever value it already held (null on a fresh
            // struct). Each string is read up to its first zero byte and then passed through
            // TrimNonPrintableAscii.
            if (structData.VendorIdOffset > 0)
            {
                VendorId = Marshal.PtrToStringAnsi(ptr + structData.VendorIdOffset).TrimNonPrintableAscii();
            }

            if (structData.ProductIdOffset > 0)
            {
                ProductId = Marshal.PtrToStringAnsi(ptr + structData.ProductIdOffset).TrimNonPrintableAscii();
            }

            if (structData.ProductRevisionOffset > 0)
            {
                ProductRevision = Marshal.PtrToStringAnsi(ptr + structData.ProductRevisionOffset).TrimNonPrintableAscii();
            }

            if (structData.SerialNumberOffset > 0)
            {
                SerialNumber = Marshal.PtrToStringAnsi(ptr + structData.SerialNumberOffset).TrimNonPrintableAscii();
            }

            BusType = structData.BusType;

            // Raw properties are taken to start immediately after the 36-byte header and to span
            // RawPropertiesLength bytes. They are copied into a managed array, so the result does
            // not depend on the native buffer afterwards; a negative length makes the Span
            // constructor throw.
            var ppRawDeviceProperties = new Span<byte>((ptr + Marshal.SizeOf<STORAGE_DEVICE_DESCRIPTOR_Marshal>()).ToPointer(), structData.RawPropertiesLength);
            RawDeviceProperties = ppRawDeviceProperties.ToArray();
        }

        Int32 IFromNative.FromSizeOf() => SizeOf();

        /// <summary>
        /// Covers only the 36-byte header; the strings and raw properties are not included.
        /// </summary>
        public Int32 SizeOf()
        {
            return Marshal.SizeOf<STORAGE_DEVICE_DESCRIPTOR_Marshal>();
        }

        /// <summary>
        /// Lays out the header, then the raw properties, then each non-empty string followed by one
        /// terminator byte, computing every offset before anything is written.
        /// </summary>
        public unsafe void ToNative(IntPtr ptr)
        {
            var toStruct = new STORAGE_DEVICE_DESCRIPTOR_Marshal
            {
                Version = Version,
                Size = Size,
                DeviceType = DeviceType,
                DeviceTypeModifier = DeviceTypeModifier,
                RemovableMedia = RemovableMedia,
                CommandQueueing = CommandQueueing,
                BusType = BusType,
            };

            var toStructSize = Marshal.SizeOf<STORAGE_DEVICE_DESCRIPTOR_Marshal>();

            // GetByteCount and the later GetBytes calls use the same ASCII encoding, so each
            // counted length matches the number of bytes copied below.
            var vendorInBytes = Encoding.ASCII.GetByteCount(VendorId ?? String.Empty);
            var productInBytes = Encoding.ASCII.GetByteCount(ProductId ?? String.Empty);
            var revisionNumberInBytes = Encoding.ASCII.GetByteCount(ProductRevision ?? String.Empty);
            var serialNumberInBytes = Encoding.ASCII.GetByteCount(SerialNumber ?? String.Empty);

            toStruct.RawPropertiesLength = RawDeviceProperties?.Length ?? 0;
            // Strings start after the header and the raw bytes. Example: with no raw properties,
            // VendorId "ABC" and ProductId "XY", VendorIdOffset is 36, ProductIdOffset is 40 and
            // the next free offset is 43.
            var currentOffset = toStructSize + toStruct.RawPropertiesLength;

            // A null or empty string gets no space and keeps offset 0, which FromNative reads as
            // absent.
            if (vendorInBytes > 0)
            {
                toStruct.VendorIdOffset = currentOffset;
                currentOffset += vendorInBytes + 1;
            }
            if (productInBytes > 0)
            {
                toStruct.ProductIdOffset = currentOffset;
                currentOffset += productInBytes + 1;
            }
            if (revisionNumberInBytes > 0)
            {
                toStruct.ProductRevisionOffset = currentOffset;
                currentOffset += revisionNumberInBytes + 1;
            }
            if (serialNumberInBytes > 0)
            {
                toStruct.SerialNumberOffset = currentOffset;
                currentOffset += serialNumberInBytes + 1;
            }

            // Clearing ToSizeOf bytes supplies the zero terminators, since only the string bytes
            // are copied below. ToSizeOf reserves a terminator even for empty strings, so it is
            // never less than the span used; in the example above with two empty strings it is 36
            // + 4 + 3 + 1 + 1 = 45, while 43 bytes are used.
            NativeMemory.Clear(ptr.ToPointer(), (nuint)ToSizeOf());

            // fDeleteOld is false because the target was just cleared and holds no marshalled
            // content to release.
            Marshal.StructureToPtr(toStruct, ptr, false);

            var pRef = ptr + toStructSize;
            if (toStruct.RawPropertiesLength > 0 && RawDeviceProperties is not null)
            {
                Marshal.Copy(RawDeviceProperties, 0, pRef, RawDeviceProperties.Length);
            }

            if (vendorInBytes > 0)
            {
                pRef = ptr + toStruct.VendorIdOffset;
                var asciiBytes = Encoding.ASCII.GetBytes(VendorId ?? String.Empty);
                Marshal.Copy(asciiBytes, 0, pRef, asciiBytes.Length);
            }

            if (productInBytes > 0)
            {
                pRef = ptr + toStruct.ProductIdOffset;
                var asciiBytes = Encoding.ASCII.GetBytes(ProductId ?? String.Empty);
                Marshal.Copy(asciiBytes, 0, pRef, asciiBytes.Length);
            }

            if (revisionNumberInBytes > 0)
            {
                pRef = ptr + toStruct.ProductRevisionOffset;
                var asciiBytes = Encoding.ASCII.GetBytes(ProductRevision ?? String.Empty);
                Marshal.Copy(asciiBytes, 0, pRef, asciiBytes.Length);
            }

            if (serialNumberInBytes > 0)
            {
                pRef = ptr + toStruct.SerialNumberOffset;
                var asciiBytes = Encoding.ASCII.GetBytes(SerialNumber ?? String.Empty);
                Marshal.Copy(asciiBytes, 0, pRef, asciiBytes.Length);
            }
        }

        /// <summary>
        /// Adds the header, the raw properties and each string's ASCII length plus one; the buffer
        /// given to ToNative must be at least this large.
        /// </summary>
        public Int32 ToSizeOf()
        {
            int sizeOfStruct = Marshal.SizeOf<STORAGE_DEVICE_DESCRIPTOR_Marshal>();
            int vendorStringLength = Encoding.ASCII.GetByteCount(VendorId ?? String.Empty) + 1;
            int productIdStringLength = Encoding.ASCII.GetByteCount(ProductId ?? String.Empty) + 1;
            int productRevisionStringLength = Encoding.ASCII.GetByteCount(ProductRevision ?? String.Empty) + 1;
            int serialNumberStringLength = Encoding.ASCII.GetByteCount(SerialNumber ?? String.Empty) + 1;
            int rawPropertiesLength = RawDeviceProperties?.Length ?? 0;

            return sizeOfStruct + vendorStringLength + productIdStringLength + productRevisionStringLength + serialNumberStringLength + rawPropertiesLength;
        }
    }

    /// <summary>
    /// The explicit I1 on both bools makes each one byte, so the four leading single bytes fill one
    /// four-byte slot and the offsets start at 12. With BusType and RawPropertiesLength, the header
    /// is 36 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    private struct STORAGE_DEVICE_DESCRIPTOR_Marshal
    {
        public Int32 Version;
        public Int32 Size;
        public Byte DeviceType;
        public Byte DeviceTypeModifier;
        [MarshalAs(UnmanagedType.I1)]
        public Boolean RemovableMedia;
        [MarshalAs(UnmanagedType.I1)]
        public Boolean CommandQueueing;
        public Int32 VendorIdOffset;
        public Int32 ProductIdOffset;
        public Int32 ProductRevisionOffset;
        public Int32 SerialNumberOffset;
        public STORAGE_BUS_TYPE BusType;
        public Int32 RawPropertiesLength;
    }

    /// <summary>
    /// Numbered implicitly after Unknown = 0, so Nvme is 17 and TypeMax is 20. Inserting a member
    /// would shift every later value read from BusType.
    /// </summary>
    public enum STORAGE_BUS_TYPE
    {
        Unknown = 0,
        Scsi,
        Atapi,
        Ata,
        _1394,
        Ssa,
        Fibre,
        Usb,
        RAID,
        iScsi,
        Sas,
        Sata,
        Sd,
        Mmc,
        Virtual,
        FileBackedVirtual,
        Spaces,
        Nvme,
        SCM,
        Ufs,
        TypeMax,
        MaxReserved = 0x7F
    }

    /// <summary>
    /// Values 0-25 match MEDIA_TYPE member by member. DDS_4mm restarts the count at 0x20, and each
    /// later member is one higher than the one before it.
    /// </summary>
    public enum STORAGE_MEDIA_TYPE : UInt32
    {
        Unknown,                // Format is unknown
        F5_1Pt2_512,            // 5.25", 1.2MB,  512 bytes/sector
        F3_1Pt44_512,           // 3.5",  1.44MB, 512 bytes/sector
        F3_2Pt88_512,           // 3.5",  2.88MB, 512 bytes/sector
        F3_20Pt8_512,           // 3.5",  20.8MB, 512 bytes/sector
        F3_720_512,             // 3.5",  720KB,  512 bytes/sector
        F5_360_512,             // 5.25", 360KB,  512 bytes/sector
        F5_320_512,             // 5.25", 320KB,  512 bytes/sector
        F5_320_1024,            // 5.25", 320KB,  1024 bytes/sector
        F5_180_512,             // 5.25", 180KB,  512 bytes/sector
        F5_160_512,             // 5.25", 160KB,  512 bytes/sector
        RemovableMedia,         // Removable media other than floppy
        FixedMedia,             // Fixed hard disk media
        F3_120M_512,            // 3.5", 120M Floppy
        F3_640_512,             // 3.5" ,  640KB,  512 bytes/sector
        F5_640_512,             // 5.25",  640KB,  512 bytes/sector
        F5_720_512,             // 5.25",  720KB,  512 bytes/sector
        F3_1Pt2_512,            // 3.5" ,  1.2Mb,  512 bytes/sector
        F3_1Pt23_1024,          // 3.5" ,  1.23Mb, 1024 bytes/sector
        F5_1Pt23_1024,          // 5.25",  1.23MB, 1024 bytes/sector
        F3_128Mb_512,           // 3.5" MO 128Mb   512 bytes/sector
        F3_230Mb_512,           // 3.5" MO 230Mb   512 bytes/sector
        F8_256_128,             // 8",     256KB,  128 bytes/sector
        F3_200Mb_512,           // 3.5",   200M Floppy (HiFD)
        F3_240M_512,            // 3.5",   240Mb Floppy (HiFD)
        F3_32M_512,             // 3.5",   32Mb Floppy
        DDS_4mm = 0x20,         // Tape - DAT DDS1,2,... (all vendors)
        MiniQic,                // Tape - miniQIC Tape
        Travan,                 // Tape - Travan TR-1,2,3,...
        QIC,                    // Tape - QIC
        MP_8mm,                 // Tape - 8mm Exabyte Metal Particle
        AME_8mm,                // Tape - 8mm Exabyte Advanced Metal Evap
        AIT1_8mm,               // Tape - 8mm Sony AIT
        DLT,                    // Tape - DLT Compact IIIxt, IV
        NCTP,                   // Tape - Philips NCTP
        IBM_3480,               // Tape - IBM 3480
        IBM_3490E,              // Tape - IBM 3490E
        IBM_Magstar_3590,       // Tape - IBM Magstar 3590
        IBM_Magstar_MP,         // Tape - IBM Magstar MP
        STK_DATA_D3,            // Tape - STK Data D3
        SONY_DTF,               // Tape - Sony DTF
        DV_6mm,                 // Tape - 6mm Digital Video
        DMI,                    // Tape - Exabyte DMI and compatible devices
        SONY_D2,                // Tape - Sony D2S and D2L
        CLEANER_CARTRIDGE,      // Cleaner - All Drive types that support Drive Cleaners
        CD_ROM,                 // Opt_Disk - CD
        CD_R,                   // Opt_Disk - CD-Recordable (Write Once)
        CD_RW,                  // Opt_Disk - CD-Rewriteable
        DVD_ROM,                // Opt_Disk - DVD-ROM
        DVD_R,                  // Opt_Disk - DVD-Recordable (Write Once)
        DVD_RW,                 // Opt_Disk - DVD-Rewriteable
        MO_3_RW,                // Opt_Disk - 3.5" Rewriteable MO Disk
        MO_5_WO,                // Opt_Disk - MO 5.25" Write Once
        MO_5_RW,                // Opt_Disk - MO 5.25" Rewriteable (not LIMDOW)
        MO_5_LIMDOW,            // Opt_Disk - MO 5.25" Rewriteable (LIMDOW)
        PC_5_WO,                // Opt_Disk - Phase Change 5.25" Write Once Optical
        PC_5_RW,                // Opt_Disk - Phase Change 5.25" Rewriteable
        PD_5_RW,                // Opt_Disk - PhaseChange Dual Rewriteable
        ABL_5_WO,               // Opt_Disk - Ablative 5.25" Write Once Optical
        PINNACLE_APEX_5_RW,     // Opt_Disk - Pinnacle Apex 4.6GB Rewriteable Optical
        SONY_12_WO,             // Opt_Disk - Sony 12" Write Once
        PHILIPS_12_WO,          // Opt_Disk - Philips/LMS 12" Write Once
        HITACHI_12_WO,          // Opt_Disk - Hitachi 12" Write Once
        CYGNET_12_WO,           // Opt_Disk - Cygnet/ATG 12" Write Once
        KODAK_14_WO,            // Opt_Disk - Kodak 14" Write Once
        MO_NFR_525,             // Opt_Disk - Near Field Recording (Terastor)
        NIKON_12_RW,            // Opt_Disk - Nikon 12" Rewriteable
        IOMEGA_ZIP,             // Mag_Disk - Iomega Zip
        IOMEGA_JAZ,             // Mag_Disk - Iomega Jaz
        SYQUEST_EZ135,          // Mag_Disk - Syquest EZ135
        SYQUEST_EZFLYER,        // Mag_Disk - Syquest EzFlyer
        SYQUEST_SYJET,          // Mag_Disk - Syquest SyJet
        AVATAR_F2,              // Mag_Disk - 2.5" Floppy
        MP2_8mm,                // Tape - 8mm Hitachi
        DST_S,                  // Ampex DST Small Tapes
        DST_M,                  // Ampex DST Medium Tapes
        DST_L,                  // Ampex DST Large Tapes
        VXATape_1,              // Ecrix 8mm Tape
        VXATape_2,              // Ecrix 8mm Tape
        STK_9840,               // STK 9840
        LTO_Ultrium,            // IBM, HP, Seagate LTO Ultrium
        LTO_Accelis,            // IBM, HP, Seagate LTO Accelis
        DVD_RAM,                // Opt_Disk - DVD-RAM
        AIT_8mm,                // AIT2 or higher
        ADR_1,                  // OnStream ADR Mediatypes
        ADR_2,
        STK_9940,               // STK 9940
        SAIT,                   // SAIT Tapes
        VXATape                 // VXA/SLR Tapes
    }

    /// <summary>
    /// Values are explicit; the jump from 17 to 48 leaves 18-47 without names, although casting
    /// such a number still yields an enum value.
    /// </summary>
    public enum STORAGE_PROPERTY_ID
    {
        StorageDeviceProperty = 0,
        StorageAdapterProperty = 1,
        StorageDeviceIdProperty = 2,
        StorageDeviceUniqueIdProperty = 3,
        StorageDeviceWriteCacheProperty = 4,
        StorageMiniportProperty = 5,
        StorageAccessAlignmentProperty = 6,
        StorageDeviceSeekPenaltyProperty = 7,
        StorageDeviceTrimProperty = 8,
        StorageDeviceWriteAggregationProperty = 9,
        StorageDeviceDeviceTelemetryProperty = 10,
        StorageDeviceLBProvisioningProperty = 11,
        StorageDevicePowerProperty = 12,
        StorageDeviceCopyOffloadProperty = 13,
        StorageDeviceResiliencyProperty = 14,
        StorageDeviceMediumProductType = 15,
        StorageAdapterRpmbProperty = 16,
        StorageAdapterCryptoProperty = 17,
        StorageDeviceIoCapabilityProperty = 48,
        StorageAdapterProtocolSpecificProperty = 49,
        StorageDeviceProtocolSpecificProperty = 50,
        StorageAdapterTemperatureProperty = 51,
        StorageDeviceTemperatureProperty = 52,
        StorageAdapterPhysicalTopologyProperty = 53,
        StorageDevicePhysicalTopologyProperty = 54,
        StorageDeviceAttributesProperty = 55,
        StorageDeviceManagementStatus = 56,
        StorageAdapterSerialNumberProperty = 57,
        StorageDeviceLocationProperty = 58,
        StorageDeviceNumaProperty = 59,
        StorageDeviceZonedDeviceProperty = 60,
        StorageDeviceUnsafeShutdownCount = 61,
    }

    /// <summary>
    /// Has a UInt32 base so it fills the four-byte DataType slot of STORAGE_PROTOCOL_SPECIFIC_DATA;
    /// the members are implicitly 0 to 5.
    /// </summary>
    public enum STORAGE_PROTOCOL_NVME_DATA_TYPE : UInt32
    {
        NVMeDataTypeUnknown = 0,
        NVMeDataTypeIdentify,
        NVMeDataTypeLogPage,
        NVMeDataTypeFeature,
        NVMeDataTypeLogPageEx,
        NVMeDataTypeFeatureEx,
    }

    /// <summary>
    /// Two UInt32 header fields followed inline by the 40-byte specific-data block, 48 bytes in
    /// all.
    /// </summary>
    public struct STORAGE_PROTOCOL_DATA_DESCRIPTOR
    {
        public UInt32 Version;
        public UInt32 Size;
        public STORAGE_PROTOCOL_SPECIFIC_DATA ProtocolSpecificData;
    }

    /// <summary>
    /// Ten four-byte fields, 40 bytes with no padding. ProtocolDataOffset and ProtocolDataLength
    /// are plain numbers here, and nothing in this struct resolves them to memory.
    /// </summary>
    public struct STORAGE_PROTOCOL_SPECIFIC_DATA
    {
        public STORAGE_PROTOCOL_TYPE ProtocolType;
        public STORAGE_PROTOCOL_NVME_DATA_TYPE DataType;
        public UInt32 ProtocolDataRequestValue;
        public UInt32 ProtocolDataRequestSubValue;
        public UInt32 ProtocolDataOffset;
        public UInt32 ProtocolDataLength;
        public UInt32 FixedProtocolReturnData;
        public UInt32 ProtocolDataRequestSubValue2;
        public UInt32 ProtocolDataRequestSubValue3;
        public UInt32 ProtocolDataRequestSubValue4;
    }

    /// <summary>
    /// After Unknown the members are implicitly 1 to 5; the last two are set explicitly to 0x7E and
    /// 0x7F.
    /// </summary>
    public enum STORAGE_PROTOCOL_TYPE : UInt32
    {
        ProtocolTypeUnknown = 0X00,
        ProtocolTypeScsi,
        ProtocolTypeAta,
        ProtocolTypeNvme,
        ProtocolTypeSd,
        ProtocolTypeUfs,
        ProtocolTypeProprietary = 0x7E,
        ProtocolTypeMaxReserved = 0x7F
    }

    public enum STORAGE_QUERY_TYPE
    {
        PropertyStandardQuery = 0,          // Retrieves the descriptor
        PropertyExistsQuery,                // Used to test whether the descriptor is supported
        PropertyMaskQuery,                  // Used to retrieve a mask of writeable fields in the descriptor
        PropertyQueryMaxDefined     // use to validate the value
    }

    /// <summary>
    /// Two four-byte enums followed by an inline one-byte AdditionalParameters array; padding to
    /// four-byte alignment makes ToSizeOf return 12.
    /// </summary>
    public struct STORAGE_PROPERTY_QUERY : IToNative
    {
        #region Common
        public STORAGE_PROPERTY_ID PropertyId;
        public STORAGE_QUERY_TYPE QueryType;
        #endregion

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] AdditionalParameters;

        public Int32 ToSizeOf()
        {
            return Marshal.SizeOf<STORAGE_PROPERTY_QUERY>();
        }

        public void ToNative(IntPtr ptr)
        {
            // Passes false for fDeleteOld, so the target is treated as raw memory with no earlier
            // marshalled content to release.
            Marshal.StructureToPtr(this, ptr, false);
        }
    }
}
