using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace CyriLio.Com;
/// <summary>
/// Container for the Virtual Disk Service interop types. It holds no state of its own.
/// </summary>
public class VdsCom
{
    /// <summary>
    /// Default Constructor
    /// </summary>
    public VdsCom() { }

    /// <summary>
    /// VDS_NF
    /// </summary>
    public enum VDS_NF
    {
        /// <summary>
        /// A pack has arrived. This includes LDM packs since they are logically grouped
        /// </summary>
        PACK_ARRIVE = 1,
        /// <summary>
        /// A pack has departed
        /// </summary>
        PACK_DEPART = 2,
        /// <summary>
        /// A pack has been modified
        /// </summary>
        PACK_MODIFY = 3,
        /// <summary>
        /// A volume has arrived
        /// </summary>
        VOLUME_ARRIVE = 4,
        /// <summary>
        /// A volume has departed
        /// </summary>
        VOLUME_DEPART = 5,
        /// <summary>
        /// A volume has been modified
        /// </summary>
        VOLUME_MODIFY = 6,
        /// <summary>
        /// A volume plex rebuild progress notification for the object
        /// associated with the notification target. The notification structure
        /// contains two additional fields to identify the volume, and the volume
        /// plex that is being rebuilt. The ulPercentCompleted field in the
        /// notification structure contains the rebuild progress information
        /// </summary>
        VOLUME_REBUILDING_PROGRESS = 7,
        /// <summary>
        /// A disk has arrived
        /// </summary>
        DISK_ARRIVE = 8,
        /// <summary>
        /// A disk has departed
        /// </summary>
        DISK_DEPART = 9,
        /// <summary>
        /// A disk has been modified
        /// </summary>
        DISK_MODIFY = 10,
        /// <summary>
        /// A partition has arrived
        /// </summary>
        PARTITION_ARRIVE = 11,
        /// <summary>
        /// A partition has departed
        /// </summary>
        PARTITION_DEPART = 12,
        /// <summary>
        /// A partition has been modified
        /// </summary>
        PARTITION_MODIFY = 13,
        /// <summary>
        /// A subsystem has arrived
        /// </summary>
        SUB_SYSTEM_ARRIVE = 101,
        /// <summary>
        /// A subsystem has departed
        /// </summary>
        SUB_SYSTEM_DEPART = 102,
        /// <summary>
        /// A controller has arrived
        /// </summary>
        CONTROLLER_ARRIVE = 103,
        /// <summary>
        /// A controller has departed
        /// </summary>
        CONTROLLER_DEPART = 104,
        /// <summary>
        /// A drive has arrived
        /// </summary>
        DRIVE_ARRIVE = 105,
        /// <summary>
        /// A drive has departed
        /// </summary>
        DRIVE_DEPART = 106,
        /// <summary>
        /// A drive has been modified
        /// </summary>
        DRIVE_MODIFY = 107,
        /// <summary>
        /// A LUN has arrived
        /// </summary>
        LUN_ARRIVE = 108,
        /// <summary>
        /// A LUN has departed
        /// </summary>
        LUN_DEPART = 109,
        /// <summary>
        /// A LUN has been modified
        /// </summary>
        LUN_MODIFY = 110,
        /// <summary>
        /// A port has arrived
        /// </summary>
        PORT_ARRIVE = 121,
        /// <summary>
        /// A port has departed
        /// </summary>
        PORT_DEPART = 122,
        /// <summary>
        /// A portal has arrived
        /// </summary>
        PORTAL_ARRIVE = 123,
        /// <summary>
        /// A portal has departed
        /// </summary>
        PORTAL_DEPART = 124,
        /// <summary>
        /// A portal has been modified
        /// </summary>
        PORTAL_MODIFY = 125,
        /// <summary>
        /// A target has arrived
        /// </summary>
        TARGET_ARRIVE = 126,
        /// <summary>
        /// A target has departed
        /// </summary>
        TARGET_DEPART = 127,
        /// <summary>
        /// A target has been modified
        /// </summary>
        TARGET_MODIFY = 128,
        /// <summary>
        /// A portal group has arrived
        /// </summary>
        PORTAL_GROUP_ARRIVE = 129,
        /// <summary>
        /// A portal group has departed
        /// </summary>
        PORTAL_GROUP_DEPART = 130,
        /// <summary>
        /// A portal group has been modified
        /// </summary>
        PORTAL_GROUP_MODIFY = 131,
        /// <summary>
        /// A subsystem has been modified
        /// </summary>
        SUB_SYSTEM_MODIFY = 151,
        /// <summary>
        /// A drive letter has been freed
        /// </summary>
        DRIVE_LETTER_FREE = 201,
        /// <summary>
        /// A drive letter has been assigned
        /// </summary>
        DRIVE_LETTER_ASSIGN = 202,
        /// <summary>
        /// A file system has been modified
        /// </summary>
        FILE_SYSTEM_MODIFY = 203,
        /// <summary>
        /// A file system has been formated
        /// </summary>
        FILE_SYSTEM_FORMAT_PROGRESS = 204,
        /// <summary>
        /// One or more mount points were added or removed from the volume
        /// </summary>
        MOUNT_POINTS_CHANGE = 205,
        /// <summary>
        /// A file system has been shrinked
        /// </summary>
        FILE_SYSTEM_SHRINKING_PROGRESS = 206,
        /// <summary>
        /// The VDS service is temporarily out of synch with the underlying storage
        /// since one or more disks are changed directly by applications and not
        /// through the VDS APIs. The VDS service will synch itself again
        /// pending unlocking of the database, which happens at the completion of
        /// scheduled health checks. Applications should simply expect subsequent
        /// notifications relating to the changed disks.
        /// </summary>
        SERVICE_OUT_OF_SYNC = 301,
        /// <summary>
        /// A controller (RAID or other vendor-specific hardware) has been modified.
        /// The <see cref="VDS_NOTIFICATION_TARGET_TYPE"/> in the notification will specify the controller that was modified. 
        /// </summary>
        CONTROLLER_MODIFY = 350,
        /// <summary>
        /// A controller (RAID or other vendor-specific hardware) has been removed.
        /// The <see cref="VDS_NOTIFICATION_TARGET_TYPE"/> in the notification will specify the controller that was removed. 
        /// </summary>
        CONTROLLER_REMOVED = 351,
        /// <summary>
        /// A controller port has been modified.
        /// The <see cref="VDS_NOTIFICATION_TARGET_TYPE"/> in the notification will specify the port that was modified. 
        /// </summary>
        PORT_MODIFY = 352,
        /// <summary>
        /// A controller port has been removed.
        /// The <see cref="VDS_NOTIFICATION_TARGET_TYPE"/> in the notification will specify the port that was removed. 
        /// </summary>
        PORT_REMOVED = 353,
        /// <summary>
        /// A controller drive has been removed.
        /// The <see cref="VDS_NOTIFICATION_TARGET_TYPE"/> in the notification will specify the drive that was removed. 
        /// </summary>
        DRIVE_REMOVED = 354
    }
    /// <summary>
    /// Specifies the event and an array of <see cref="VDS_NOTIFICATION"/> notifications.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, CharSet = CharSet.Unicode)]
    public struct VDS_NOTIFICATION
    {
        /// <summary>
        /// Type of object to which this notification refers.
        /// </summary>
        [FieldOffset(0)]
        public VDS_NOTIFICATION_TARGET_TYPE objectType;
        /// <summary>
        /// Specifies the pack to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_PACK_NOTIFICATION Pack;
        /// <summary>
        /// Specifies the disk to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_DISK_NOTIFICATION Disk;
        /// <summary>
        /// Specifies the volume to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_VOLUME_NOTIFICATION Volume;
        /// <summary>
        /// Specifies the partition to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_PARTITION_NOTIFICATION Partition;
        /// <summary>
        /// Specifies the drive letter to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_DRIVE_LETTER_NOTIFICATION Letter;
        /// <summary>
        /// Specifies the file system to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_FILE_SYSTEM_NOTIFICATION FileSystem;
        /// <summary>
        /// Specifies the mount point to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_MOUNT_POINT_NOTIFICATION MountPoint;
        /// <summary>
        /// Specifies the sub system to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_SUB_SYSTEM_NOTIFICATION SubSystem;
        /// <summary>
        /// Specifies the controller to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_CONTROLLER_NOTIFICATION Controller;
        /// <summary>
        /// Specifies the drive to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_DRIVE_NOTIFICATION Drive;
        /// <summary>
        /// Specifies the LUN to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_LUN_NOTIFICATION Lun;
        /// <summary>
        /// Specifies the port to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_PORT_NOTIFICATION Port;
        /// <summary>
        /// Specifies the portal to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_PORTAL_NOTIFICATION Portal;
        /// <summary>
        /// Specifies the target to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_TARGET_NOTIFICATION Target;
        /// <summary>
        /// Specifies the portal group to which this notification refers.
        /// </summary>
        [FieldOffset(8)]
        public VDS_PORTAL_GROUP_NOTIFICATION PortalGroup;
    }
    /// <summary>
    /// VdsCom TargetType
    /// </summary>
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    public enum VDS_NOTIFICATION_TARGET_TYPE
    {
        /// <summary>
        /// Values are grouped by base: pack at 10, partition at 60, subsystem at 30 (60 - 30). For
        /// example VDS_NTT_DISK = 13 and VDS_NTT_PORT = 35. The gaps keep the native numbering, so
        /// do not renumber.
        /// </summary>
        VDS_NTT_UNKNOWN = 0,
        VDS_NTT_PACK = 10,
        VDS_NTT_VOLUME = VDS_NTT_PACK + 1,
        VDS_NTT_DISK = VDS_NTT_PACK + 3,
        VDS_NTT_PARTITION = 60,
        VDS_NTT_DRIVE_LETTER = VDS_NTT_PARTITION + 1,
        VDS_NTT_FILE_SYSTEM = VDS_NTT_PARTITION + 2,
        VDS_NTT_MOUNT_POINT = VDS_NTT_PARTITION + 3,
        /// <summary>
        /// 60 - 30 = 30, placing the subsystem-related targets from 30 to 38.
        /// </summary>
        VDS_NTT_SUB_SYSTEM = VDS_NTT_PARTITION - 30,
        VDS_NTT_CONTROLLER = VDS_NTT_SUB_SYSTEM + 1,
        VDS_NTT_DRIVE = VDS_NTT_SUB_SYSTEM + 2,
        VDS_NTT_LUN = VDS_NTT_SUB_SYSTEM + 3,
        /// <summary>
        /// 30 + 5 = 35. The value 34 is skipped deliberately to match the native numbering.
        /// </summary>
        VDS_NTT_PORT = VDS_NTT_SUB_SYSTEM + 5,
        VDS_NTT_PORTAL = VDS_NTT_SUB_SYSTEM + 6,
        VDS_NTT_TARGET = VDS_NTT_SUB_SYSTEM + 7,
        VDS_NTT_PORTAL_GROUP = VDS_NTT_SUB_SYSTEM + 8,
        VDS_NTT_SERVICE = 200,
    }
    /// <summary>
    /// VdsCom Association_Headers
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    public struct VDS_DRIVE_LETTER_NOTIFICATION
    {
        /// <summary>
        /// Drive letter freed or assigned
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// Drive letter
        /// </summary>
        public char wcLetter;
        /// <summary>
        /// VolumeId
        /// </summary>
        public Guid volumeId;
    }
    /// <summary>
    /// VDS_DRIVE_NOTIFICATION
    /// </summary>
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_DRIVE_NOTIFICATION
    {
        /// <summary>
        /// Drive arrived, departed or modified
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// DriveId
        /// </summary>
        public Guid driveId;
    }
    /// <summary>
    /// VDS_DISK_NOTIFICATION
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_DISK_NOTIFICATION
    {
        /// <summary>
        /// Disk arrived, departed or modified
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// DiskId
        /// </summary>
        public Guid diskId;
    }
    /// <summary>
    /// VDS_VOLUME_NOTIFICATION
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_VOLUME_NOTIFICATION
    {
        /// <summary>
        /// Volume arrived, departed, modified or rebuilding
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// VolumeId
        /// </summary>
        public Guid volumeId;
        /// <summary>
        /// The plex being rebuilt
        /// </summary>
        public Guid plexId;
        /// <summary>
        /// Rebuild progress
        /// </summary>
        public uint ulPercentCompleted;
    }
    /// <summary>
    /// VDS_FILE_SYSTEM_NOTIFICATION
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_FILE_SYSTEM_NOTIFICATION
    {
        /// <summary>
        /// The file system has been modified, formatted or shrinked
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// The Id of the volume (File system) associated with the event
        /// </summary>
        public Guid volumeId;
        /// <summary>
        /// For the notification <see cref="VDS_NF.FILE_SYSTEM_FORMAT_PROGRESS"/>, contains the total progress.
        /// For the notification <see cref="VDS_NF.FILE_SYSTEM_SHRINKING_PROGRESS"/>, contains the percentage complete for the operation. See IVdsVolumeShrink::Shrink
        /// </summary>
        public uint dwPercentCompleted;
    }
    /// <summary>
    /// Used with VDS_NOTIFICATION for notifications.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    public struct VDS_MOUNT_POINT_NOTIFICATION
    {
        /// <summary>
        /// Mount points are changed as a result of shrinking an existing volume
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// Volume (File system) Id
        /// </summary>
        public Guid volumeId;
    }
    /// <summary>
    /// Used with VDS_NOTIFICATION for notifications.
    /// </summary>
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_CONTROLLER_NOTIFICATION
    {
        /// <summary>
        /// Arrive, depart or modify code for the controller.
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// Value is filled in when the ulEvent field is VDS_NF_CONTROLLER_ARRIVE or VDS_NF_CONTROLLER_DEPART.
        /// </summary>
        public Guid controllerId;
    }
    /// <summary>
    /// Used with VDS_NOTIFICATION for notifications.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_LUN_NOTIFICATION
    {
        /// <summary>
        /// Arrive, depart or modify code for the LUN.
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// Value is filled in when the ulEvent field is VDS_NF_LUN_ARRIVE or VDS_NF_LUN_DEPART
        /// </summary>
        public Guid LunId;
    }
    /// <summary>
    /// Used with VDS_NOTIFICATION for notifications.
    /// </summary>
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_PORT_NOTIFICATION
    {
        /// <summary>
        /// Arrive, depart or modify code for the port.
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// Value is filled in when the ulEvent field is VDS_NF_PORT_ARRIVE or VDS_NF_PORT_DEPART
        /// </summary>
        public Guid portId;
    }
    /// <summary>
    /// VDS_PORTAL_NOTIFICATION
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_PORTAL_NOTIFICATION
    {
        /// <summary>
        /// VDS_NF_PORTAL_ARRIVE = 123,
        ///VDS_NF_PORTAL_DEPART = 124,
        ///VDS_NF_PORTAL_MODIFY = 125,
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// ID of the portal that caused the event to occur.
        /// </summary>
        public Guid portalId;
    }
    /// <summary>
    /// VdsCom Notification_Structures
    /// </summary>
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_PACK_NOTIFICATION
    {
        /// <summary>
        /// Notification code for the event associated with the
        /// change in the data member identified by the VDS
        /// object member of the notification structure.
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// IF the objectType is the corresponding ID here.
        /// </summary>
        public Guid packId;
    }
    /// <summary>
    /// VdsCom VDS_PACK_FLAG
    /// </summary>
    [Flags]
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    public enum VDS_PACK_FLAG
    {
        /// <summary>
        /// The pack in foreign
        /// </summary>
        VDS_PKF_FOREIGN = 0x00000001,
        /// <summary>
        /// The pack is in nonquorum mode. This means that at least one of the consumed disks was unable to join the pack.
        /// VDS does not support opening packs in a nonquorum state
        /// </summary>
        VDS_PKF_NOQUORUM = 0x00000002,
        /// <summary>
        /// Further pack state bits, combinable with the others.
        /// </summary>
        VDS_PKF_POLICY = 0x00000004,
        VDS_PKF_CORRUPTED = 0x00000008,
        VDS_PKF_ONLINE_ERROR = 0x00000010
    }
    /// <summary>
    /// VdsCom VDS_PACK_STATUS
    /// </summary>
    public enum VDS_PACK_STATUS
    {
        /// <summary>
        /// The values are not contiguous (0, 1, 4), so do not treat them as an index.
        /// </summary>
        VDS_PS_UNKNOWN = 0,
        /// <summary>
        /// The pack is online meaning that the pack contents have been successfully interpreted.
        /// </summary>
        VDS_PS_ONLINE = 1,
        /// <summary>
        /// The pack is marked offline. This can happen only for foreign packs and LDM packs
        /// </summary>
        VDS_PS_OFFLINE = 4
    }
    /// <summary>
    /// VdsCom VDS_VOLUME_PLEX_PROP
    /// </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    [DebuggerDisplay("{ullSize} bytes - {status}")]
    public struct VDS_VOLUME_PLEX_PROP
    {
        /// <summary>
        /// Field order must match the native plex property layout, because the whole struct is
        /// filled through an out parameter.
        /// </summary>
        public Guid id;
        public VDS_VOLUME_PLEX_TYPE type;
        public VDS_VOLUME_PLEX_STATUS status;
        public VDS_HEALTH health;
        public VDS_TRANSITION_STATE TransitionState;
        public ulong ullSize;
        public uint ulStripeSize;
        public uint ulNumberOfMembers;
    }
    /// <summary>
    /// VDS_PACK_PROP
    /// </summary>
    [Serializable]
    [DebuggerDisplay("{pwszName} - {status}")]
    public struct VDS_PACK_PROP
    {
        /// <summary>
        /// Unique Id
        /// </summary>
        public Guid id;
        /// <summary>
        /// Private, yet still marshalled from a native string and kept for DebuggerDisplay.
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        private String pwszName;
        /// <summary>
        /// <see cref="VDS_PACK_STATUS"/>
        /// </summary>
        public VDS_PACK_STATUS status;
        /// <summary>
        /// <see cref="VDS_PACK_FLAG"/>
        /// </summary>
        public VDS_PACK_FLAG ulFlags;
    }
    /// <summary>
    /// VdsCom Disk_Properties_(VDS_DISK_PROP)
    /// </summary>
    [DebuggerDisplay("{pwszFriendlyName} - {ullSize} bytes")]
    public struct VDS_DISK_PROP
    {
        /// <summary>
        /// Field order must follow the native disk property layout. dwSignature is the 16-byte
        /// overlay, so everything after it depends on its size.
        /// </summary>
        public Guid Id;
        public VDS_DISK_STATUS Status;
        public VDS_LUN_RESERVE_MODE ReserveMode;
        public VDS_HEALTH health;
        /// <summary>
        /// Type defined in Winioctl. It must stay 4 bytes wide to keep the layout.
        /// </summary>
        public Winioctl.FILE_DEVICE dwDeviceType;
        public Winioctl.STORAGE_MEDIA_TYPE dwMediaType;
        public ulong ullSize;
        public uint ulBytesPerSector;
        public uint ulSectorsPerTrack;
        public uint ulTracksPerCylinder;
        public VDS_DISK_FLAG ulFlags;
        public VDS_STORAGE_BUS_TYPE BusType;
        public VDS_PARTITION_STYLE PartitionStyle;
        /// <summary>
        /// The 16-byte Signature union. Its meaning depends on PartitionStyle.
        /// </summary>
        public Signature dwSignature;
        /// <summary>
        /// Native strings converted to managed strings by the marshaller.
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszDiskAddress;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszName;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszFriendlyName;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszAdaptorName;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszDevicePath;
    }
    /// <summary>
    /// VdsCom Disk_Advanced_Properties_(VDS_DISK_PROP2) 
    /// </summary>
    [Serializable]
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    [DebuggerDisplay("{ToString()}")]
    public struct VDS_DISK_PROP2
    {
        /// <summary>
        /// Disk ID
        /// </summary>
        public Guid Id;
        /// <summary>
        /// Current <see cref="VDS_DISK_STATUS"/>
        /// </summary>
        public VDS_DISK_STATUS Status;
        /// <summary>
        /// The reason (if applicable) the disk is taken offline
        /// </summary>
        public VDS_DISK_OFFLINE_REASON OfflineReason;
        /// <summary>
        /// The type of SCSI reservation to claim on the disk
        /// </summary>
        public VDS_LUN_RESERVE_MODE ReserveMode;
        /// <summary>
        /// The health <see cref="VDS_HEALTH"/> of the disk or LUN on which it resides.
        /// </summary>
        public VDS_HEALTH health;
        /// <summary>
        /// The device type <see cref="Winioctl.FILE_DEVICE"/> of the storage device on which the disk is based
        /// </summary>
        public Winioctl.FILE_DEVICE dwDeviceType;
        /// <summary>
        /// The media type of the storage device on which the disk is based
        /// </summary>
        public Winioctl.STORAGE_MEDIA_TYPE dwMediaType;
        /// <summary>
        /// The size, in bytes, of the disk or LUN
        /// </summary>
        public ulong ullSize;
        /// <summary>
        /// The number of bytes in a sector
        /// </summary>
        public uint ulBytesPerSector;
        /// <summary>
        /// The number of sectors in a track
        /// </summary>
        public uint ulSectorsPerTrack;
        /// <summary>
        /// The number of tracks in a cylinder
        /// </summary>
        public uint ulTracksPerCylinder;
        /// <summary>
        /// Attribute flags identifying state of disk
        /// </summary>
        public VDS_DISK_FLAG ulFlags;
        /// <summary>
        /// The bus type of the storage device to which the disk belongs
        /// </summary>
        public VDS_STORAGE_BUS_TYPE BusType;
        /// <summary>
        /// Current partition style
        /// </summary>
        public VDS_PARTITION_STYLE PartitionStyle;
        /// <summary>
        /// (MBR) The disk signature
        /// </summary>
        public Signature dwSignature;
        /// <summary>
        /// The disk address
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszDiskAddress;
        /// <summary>
        /// The friendly display name
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszName;
        /// <summary>
        /// The friendly product ID reported by the device.
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszFriendlyName;
        /// <summary>
        /// The name of the adapter that discovered the disk
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszAdaptorName;
        /// <summary>
        /// The Windows device object name
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszDevicePath;
        /// <summary>
        /// The location path of disk obtained via IOCTL_SCSI_GET_ADDRESS
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszLocationPath;

        /// <inheritdoc/>
        public override string ToString()
        {
            // #,0 groups thousands, so 1000204886016 shows as 1,000,204,886,016.
            return $"{pwszFriendlyName} - {ullSize:#,0} bytes";
        }
    }
    /// <summary>
    /// VdsCom VDS_VOLUME_PROP
    /// </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    [DebuggerDisplay("{ToString()}")]
    public struct VDS_VOLUME_PROP
    {
        /// <summary>
        /// The ID of the volume
        /// </summary>
        public Guid id;
        /// <summary>
        /// The type of volume
        /// </summary>
        public VDS_VOLUME_TYPE type;
        /// <summary>
        /// The current status of the volume
        /// </summary>
        public VDS_VOLUME_STATUS status;
        /// <summary>
        /// The current health of the underlying volume implementation
        /// </summary>
        public VDS_HEALTH health;
        /// <summary>
        /// The current transition state of the volume
        /// </summary>
        public VDS_TRANSITION_STATE TransitionState;
        /// <summary>
        /// The size, in bytes, of the volume
        /// </summary>
        public ulong ullSize;
        /// <summary>
        /// Attribute flags identifying state of volume
        /// </summary>
        public VDS_VOLUME_FLAG ulFlags;
        /// <summary>
        /// The recommended file system type for the volume based on partition type 
        /// </summary>
        public VDS_FILE_SYSTEM_TYPE RecommendedFileSystemType;
        /// <summary>
        /// The friendly display name associated with the volume
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszName;

        /// <inheritdoc/>
        public override string ToString()
        {
            // Same grouped format as the disk ToString.
            return $"{status} - {ullSize:#,0} bytes";
        }
    }
    /// <summary>
    /// VdsCom VDS_VOLUME_PLEX_TYPE
    /// </summary>
    public enum VDS_VOLUME_PLEX_TYPE
    {
        /// <summary>
        /// The values are not contiguous. 13 is skipped, as VDS_VT_MIRROR has no plex counterpart.
        /// </summary>
        VDS_VPT_UNKNOWN = 0,
        VDS_VPT_SIMPLE = 10,
        VDS_VPT_SPAN = VDS_VPT_SIMPLE + 1,
        VDS_VPT_STRIPE = VDS_VPT_SIMPLE + 2,
        VDS_VPT_PARITY = VDS_VPT_SIMPLE + 4
    }
    /// <summary>
    /// DEPENDENT_DISK_FLAG
    /// </summary>
    public enum DEPENDENT_DISK_FLAG : Int32
    {
        /// <summary>
        /// Bit flags; several may be set at once.
        /// </summary>
        DEPENDENT_DISK_FLAG_NONE = 0x00000000,  // no particular characteristics
        DEPENDENT_DISK_FLAG_MULT_BACKING_FILES = 0x00000001,    // There is more than one backing file
        DEPENDENT_DISK_FLAG_FULLY_ALLOCATED = 0x00000002,   // This is a fully allocated file
        DEPENDENT_DISK_FLAG_READ_ONLY = 0x00000004, // All writes to this file are redirected to a separate place
        DEPENDENT_DISK_FLAG_REMOTE = 0x00000008,    // This disk is located remotely off box
        DEPENDENT_DISK_FLAG_SYSTEM_VOLUME = 0x00000010, // This backing file is part of a virtual disk that contains an active system volume
        DEPENDENT_DISK_FLAG_SYSTEM_VOLUME_PARENT = 0x00000020,
        DEPENDENT_DISK_FLAG_REMOVABLE = 0x00000040, // Disk has removable media.
        DEPENDENT_DISK_FLAG_NO_DRIVE_LETTER = 0x00000080,	// Volumes on disk do not get a drive letter assigned to them.
        DEPENDENT_DISK_FLAG_PARENT = 0x00000100, // The virtual disk has at least one child that depends upon its contents.
        DEPENDENT_DISK_FLAG_NO_HOST_DISK = 0x00000200,	// No host volume is associated with the virtual disk.
        DEPENDENT_DISK_FLAG_PERMANENT_LIFETIME = 0x00000400	// Use a permanent lifetime for this virtual disk independent of the lifetime of this VdsVDisk object
    }
    /// <summary>
    /// VDS_VDISK_PROPERTIES
    /// </summary>
    [SuppressMessage("Design", "CA1051:Do not declare visible instance fields", Justification = "<Pending>")]
    public struct VDS_VDISK_PROPERTIES
    {
        /// <summary>
        /// Id of the virtual disk.
        /// </summary>
        public Guid Id;
        /// <summary>
        /// <see cref="VDS_VDISK_STATE"/>
        /// </summary>
        public VDS_VDISK_STATE State;
        /// <summary>
        /// Virtual storage device type of the virtual disk.
        /// </summary>
        public VIRTUAL_STORAGE_TYPE VirtualDeviceType;
        /// <summary>
        /// The size, in bytes, of the virtual disk.
        /// </summary>
        public ulong VirtualSize;
        /// <summary>
        /// The size, in bytes, of the virtual disk on physical storage.
        /// </summary>
        public ulong PhysicalSize;
        /// <summary>
        /// The path to the virtual disk file.
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pPath;    // path to the virtual disk file
        /// <summary>
        /// The device name associated with the virtual disk object.
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pDeviceName;   // file name associated with this virtual disk object
        /// <summary>
        /// The disk flags (<see cref="DEPENDENT_DISK_FLAG"/>) for the virtual disk.
        /// </summary>
        public DEPENDENT_DISK_FLAG DiskFlag;
        /// <summary>
        /// Defines whether the virtual disk object has any children backing files.
        /// </summary>
        [SuppressMessage("Design", "CA1051:Do not declare visible instance fields", Justification = "<Pending>")]
        public bool bIsChild;
        /// <summary>
        /// Defines the parent device of the virtual disk if it has any.
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pParentPath;   // path to the parent object of this virtual disk object

    }
    /// <summary>
    /// VdsCom VDS_DISK_EXTENT
    /// </summary>
    [Serializable]
    [DebuggerDisplay("{ToString()}")]
    public struct VDS_DISK_EXTENT
    {
        /// <summary>
        /// The offset and size are in bytes. volumeId and plexId apply to data extents.
        /// </summary>
        public Guid diskId;
        public VDS_DISK_EXTENT_TYPE type;
        public ulong ullOffset;
        public ulong ullSize;
        public Guid volumeId;
        public Guid plexId;
        public uint memberIdx;

        /// <summary>
        /// Shows the extent in grouped byte counts for the debugger.
        /// </summary>
        public override string ToString()
        {
            return $"Offset={ullOffset:#,0}, Length={ullSize:#,0} - {type}";
        }
    }
    /// <summary>
    /// VDS_INPUT_DISK
    /// </summary>
    public struct VDS_INPUT_DISK
    {
        /// <summary>
        /// ullSize is the number of bytes to take from diskId. Each entry is one member of the
        /// array passed to create, extend or repair.
        /// </summary>
        public Guid diskId;
        public ulong ullSize;
        public Guid plexId;
        public uint memberIdx;
    }
    /// <summary>
    /// VDS_DISK_FREE_EXTENT
    /// </summary>
    [Serializable]
    [DebuggerDisplay("{ToString()}")]
    public struct VDS_DISK_FREE_EXTENT
    {
        /// <summary>
        /// A free region in bytes on diskId, as returned by QueryFreeExtents for a given alignment.
        /// </summary>
        public Guid diskId;
        public ulong ullOffset;
        public ulong ullSize;

        /// <summary>
        /// Grouped byte formatting for the debugger.
        /// </summary>
        public override string ToString()
        {
            return $"Offset={ullOffset:#,0}, Length={ullSize:#,0}";
        }
    }
    /// <summary>
    /// VdsCom VDS_PATH
    /// </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    [DebuggerDisplay("{ToString()}")]
    public struct VDS_PATH
    {
        /// <summary>
        /// LPWStr becomes a managed string. The value can be null, and ToString then returns null.
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)]
        public string sAccessPath;

        /// <summary>
        /// Returns the raw path so the debugger shows it as is.
        /// </summary>
        public override string ToString()
        {
            return sAccessPath;
        }
    }
    /// <summary>
    /// VDS_REPARSE_POINT_PROP
    /// </summary>
    public struct VDS_REPARSE_POINT_PROP
    {
        /// <summary>
        /// The volume the reparse point belongs to, with its path.
        /// </summary>
        public Guid SourceVolumeId;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszPath;
    }
    /// <summary>
    /// VDS_DRIVE_LETTER_PROP
    /// </summary>
    /// <remarks>This is passed PInvoke as an array, therefore the fixed memory must be exact.</remarks>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    [DebuggerDisplay("{ToString()}")]
    public struct VDS_DRIVE_LETTER_PROP
    {
        /// <summary>
        /// The order char, Guid, flag, BOOL must match native layout, because QueryDriveLetters
        /// fills an array of these by raw pointer.
        /// </summary>
        public char wcLetter;
        public Guid volumeId;
        public VDS_DRIVE_LETTER_FLAG ulFlags;
        /// <summary>
        /// Marshalled as a 4-byte BOOL. A 1-byte bool would shift every following element in the
        /// array.
        /// </summary>
        [MarshalAs(UnmanagedType.Bool)]
        public Boolean bUsed;

        /// <summary>
        /// Debugger text built from the letter, whether it is in use, and the flags.
        /// </summary>
        public override string ToString()
        {
            return $"{wcLetter} ({(bUsed ? "Used" : "Unused")} - {ulFlags})";
        }
    }
    /// <summary>
    /// VDS_FILE_SYSTEM_FORMAT_SUPPORT_PROP
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_FILE_SYSTEM_FORMAT_SUPPORT_PROP
    {
        /// <summary>
        /// Format capability flags for this file system.
        /// </summary>
        public uint ulFlags;
        /// <summary>
        /// A UInt16 between two uints. Sequential layout pads it to keep
        /// ulDefaultUnitAllocationSize 4-byte aligned.
        /// </summary>
        public UInt16 usRevision;
        public uint ulDefaultUnitAllocationSize;
        /// <summary>
        /// ByValArray with SizeConst 32 is an inline array of 32 uints. The managed array must hold
        /// exactly 32 entries when marshalled back.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public uint[] rgulAllowedUnitAllocationSizes;
        /// <summary>
        /// ByValTStr with SizeConst 32 is an inline 32-character buffer, Unicode by the struct
        /// CharSet. Longer names are truncated.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string wszName;
    }


    /// <summary>
    /// Tagged union: type at offset 0 selects which member at offset 8 is valid. All members
    /// overlay offset 8, so only the one matching type may be read.
    /// </summary>
    [StructLayout(LayoutKind.Explicit)]
    public struct VDS_ASYNC_OUTPUT
    {
        /// <summary>
        /// Selects which union member below is valid.
        /// </summary>
        [FieldOffset(0)]
        public VDS_ASYNC_OUTPUT_TYPE type;
        /// <summary>
        /// Used for create-partition results.
        /// </summary>
        [FieldOffset(8)]
        public VDS_ASYNC_OUTPUT_CP cp;
        /// <summary>
        /// The interface-pointer members all share the same shape and differ only in which
        /// operation filled them.
        /// </summary>
        [FieldOffset(8)]
        public VDS_ASYNC_OUTPUT_IU cv;
        /// <summary>
        /// Interface-pointer result member for its operation type.
        /// </summary>
        [FieldOffset(8)]
        public VDS_ASYNC_OUTPUT_IU bvp;
        /// <summary>
        /// Valid when type is VDS_ASYNCOUT_SHRINKVOLUME.
        /// </summary>
        [FieldOffset(8)]
        public VDS_ASYNC_OUTPUT_SV sv;
        /// <summary>
        /// Interface-pointer result member for its operation type.
        /// </summary>
        [FieldOffset(8)]
        public VDS_ASYNC_OUTPUT_IU cl;
        /// <summary>
        /// Interface-pointer result member for its operation type.
        /// </summary>
        [FieldOffset(8)]
        public VDS_ASYNC_OUTPUT_IU ct;
        /// <summary>
        /// Interface-pointer result member for its operation type.
        /// </summary>
        [FieldOffset(8)]
        public VDS_ASYNC_OUTPUT_IU cpg;
        /// <summary>
        /// Interface-pointer result member for its operation type.
        /// </summary>
        [FieldOffset(8)]
        public VDS_ASYNC_OUTPUT_IU cvd;
    }
    /// <summary>
    /// Output for create-partition: the offset of the new partition and the volume id.
    /// </summary>
    public struct VDS_ASYNC_OUTPUT_CP
    {
        public ulong ullOffset;
        public Guid volumeId;
    }
    /// <summary>
    /// A raw interface pointer. Wrap it with Marshal.GetObjectForIUnknown and release it after use.
    /// </summary>
    public struct VDS_ASYNC_OUTPUT_IU
    {
        public nint pUnknown;
    }
    /// <summary>
    /// Bytes actually freed by a shrink.
    /// </summary>
    public struct VDS_ASYNC_OUTPUT_SV
    {
        public ulong ullReclaimedBytes;
    }
    /// <summary>
    /// Values are grouped in ranges: volume and disk operations from 1 to 11, LUN from 50, iSCSI
    /// from 60, format at 101, virtual disk from 200. The type selects the VDS_ASYNC_OUTPUT member.
    /// </summary>
    public enum VDS_ASYNC_OUTPUT_TYPE
    {
        VDS_ASYNCOUT_UNKNOWN = 0,
        VDS_ASYNCOUT_CREATEVOLUME = VDS_ASYNCOUT_UNKNOWN + 1,
        VDS_ASYNCOUT_EXTENDVOLUME = VDS_ASYNCOUT_UNKNOWN + 2,
        VDS_ASYNCOUT_SHRINKVOLUME = VDS_ASYNCOUT_UNKNOWN + 3,
        VDS_ASYNCOUT_ADDVOLUMEPLEX = VDS_ASYNCOUT_UNKNOWN + 4,
        VDS_ASYNCOUT_BREAKVOLUMEPLEX = VDS_ASYNCOUT_UNKNOWN + 5,
        VDS_ASYNCOUT_REMOVEVOLUMEPLEX = VDS_ASYNCOUT_UNKNOWN + 6,
        VDS_ASYNCOUT_REPAIRVOLUMEPLEX = VDS_ASYNCOUT_UNKNOWN + 7,
        VDS_ASYNCOUT_RECOVERPACK = VDS_ASYNCOUT_UNKNOWN + 8,
        VDS_ASYNCOUT_REPLACEDISK = VDS_ASYNCOUT_UNKNOWN + 9,
        VDS_ASYNCOUT_CREATEPARTITION = VDS_ASYNCOUT_UNKNOWN + 10,
        VDS_ASYNCOUT_CLEAN = VDS_ASYNCOUT_UNKNOWN + 11,
        VDS_ASYNCOUT_CREATELUN = 50,
        VDS_ASYNCOUT_ADDLUNPLEX = VDS_ASYNCOUT_CREATELUN + 2,
        VDS_ASYNCOUT_REMOVELUNPLEX = VDS_ASYNCOUT_CREATELUN + 3,
        VDS_ASYNCOUT_EXTENDLUN = VDS_ASYNCOUT_CREATELUN + 4,
        VDS_ASYNCOUT_SHRINKLUN = VDS_ASYNCOUT_CREATELUN + 5,
        VDS_ASYNCOUT_RECOVERLUN = VDS_ASYNCOUT_CREATELUN + 6,
        VDS_ASYNCOUT_LOGINTOTARGET = 60,
        VDS_ASYNCOUT_LOGOUTFROMTARGET = VDS_ASYNCOUT_LOGINTOTARGET + 1,
        VDS_ASYNCOUT_CREATETARGET = VDS_ASYNCOUT_LOGINTOTARGET + 2,
        VDS_ASYNCOUT_CREATEPORTALGROUP = VDS_ASYNCOUT_LOGINTOTARGET + 3,
        VDS_ASYNCOUT_DELETETARGET = VDS_ASYNCOUT_LOGINTOTARGET + 4,
        VDS_ASYNCOUT_ADDPORTAL = VDS_ASYNCOUT_LOGINTOTARGET + 5,
        VDS_ASYNCOUT_REMOVEPORTAL = VDS_ASYNCOUT_LOGINTOTARGET + 6,
        VDS_ASYNCOUT_DELETEPORTALGROUP = VDS_ASYNCOUT_LOGINTOTARGET + 7,
        VDS_ASYNCOUT_FORMAT = 101,
        VDS_ASYNCOUT_CREATE_VDISK = 200,
        VDS_ASYNCOUT_ATTACH_VDISK = VDS_ASYNCOUT_CREATE_VDISK + 1,
        VDS_ASYNCOUT_COMPACT_VDISK = VDS_ASYNCOUT_CREATE_VDISK + 2,
        VDS_ASYNCOUT_MERGE_VDISK = VDS_ASYNCOUT_CREATE_VDISK + 3,
        VDS_ASYNCOUT_EXPAND_VDISK = VDS_ASYNCOUT_CREATE_VDISK + 4
    }
    /// <summary>
    /// VdsCom VDS_QUERY_PROVIDER_FLAG
    /// </summary>
    public enum VDS_QUERY_PROVIDER_FLAG
    {
        /// <summary>
        /// Query all registered software providers
        /// </summary>
        VDS_QUERY_SOFTWARE_PROVIDERS = 0x00000001,
        /// <summary>
        /// Query all registered hardware providers
        /// </summary>
        VDS_QUERY_HARDWARE_PROVIDERS = 0x00000002,
        /// <summary>
        /// Query all registered virtual disk providers
        /// </summary>
        VDS_QUERY_VIRTUALDISK_PROVIDERS = 0x00000004
    }
    /// <summary>
    /// VdsCom VDS_FILE_SYSTEM_PROP
    /// </summary>
    [SuppressMessage("Design", "CA1034:Nested types should not be visible", Justification = "<Pending>")]
    [Serializable]
    public struct VDS_FILE_SYSTEM_PROP
    {
        /// <summary>
        /// Allocation units times ulAllocationUnitSize gives bytes. For example, 1000 units of 4096
        /// bytes is 4,096,000 bytes.
        /// </summary>
        public VDS_FILE_SYSTEM_TYPE type;
        public Guid volumeId;
        public uint ulFlags;
        public ulong ullTotalAllocationUnits;
        public ulong ullAvailableAllocationUnits;
        public uint ulAllocationUnitSize;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszLabel;
    }
    /// <summary>
    /// VDS_PROVIDER_TYPE
    /// </summary>
    public enum VDS_PROVIDER_TYPE
    {
        /// <summary>
        /// VDS_PT_MAX is 4 and marks the end of the range. It is not a real provider type.
        /// </summary>
        VDS_PT_UNKNOWN = 0,
        VDS_PT_SOFTWARE = 1,
        VDS_PT_HARDWARE = 2,
        VDS_PT_VIRTUALDISK = 3,
        VDS_PT_MAX
    }
    /// <summary>
    /// VDS_PROVIDER_PROP
    /// </summary>
    public struct VDS_PROVIDER_PROP
    {
        /// <summary>
        /// Field order must match the native provider properties.
        /// </summary>
        public Guid id;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszName;
        public Guid guidVersionId;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszVersion;
        public VDS_PROVIDER_TYPE type;
        public uint ulFlags;
        public uint ulStripeSizeFlags;
        public int sRebuildPriority;
    }
    /// <summary>
    /// Target event code and id.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_TARGET_NOTIFICATION
    {
        public VDS_NF ulEvent;
        public Guid targetId;
    }

    /// <summary>
    /// Portal group event code and id.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    public struct VDS_PORTAL_GROUP_NOTIFICATION
    {
        public VDS_NF ulEvent;
        public Guid portalGroupId;
    }

    /// <summary>
    /// Explicit overlay of a 4-byte value and a 16-byte Guid at offset 0, so the struct is 16
    /// bytes. Read dwSignature only when PartitionStyle is MBR and DiskGuid only when it is GPT.
    /// </summary>
    [Serializable]
    [StructLayout(LayoutKind.Explicit)]
    public struct Signature
    {
        [FieldOffset(0)]
        public uint dwSignature;
        [FieldOffset(0)]
        public Guid DiskGuid;
    }
    /// <summary>
    /// VdsCom VDS_SUB_SYSTEM_NOTIFICATION
    /// </summary>
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct VDS_SUB_SYSTEM_NOTIFICATION
    {
        /// <summary>
        /// Subsystem event code and id.
        /// </summary>
        public VDS_NF ulEvent;
        public Guid subSystemId;
    }
    /// <summary>
    /// VdsCom VDS_PARTITION_NOTIFICATION
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    public struct VDS_PARTITION_NOTIFICATION
    {
        /// <summary>
        /// Partition arrived, departed or modified
        /// </summary>
        public VDS_NF ulEvent;
        /// <summary>
        /// The disk Id that contains the partition
        /// </summary>
        public Guid diskId;
        /// <summary>
        /// Partition Offset
        /// </summary>
        public ulong ullOffset;
    }
    /// <summary>
    /// VDS_FILE_SYSTEM_TYPE
    /// </summary>
    public enum VDS_FILE_SYSTEM_TYPE
    {
        /// <summary>
        /// Numeric values must match the native enum, because they are passed to Format.
        /// </summary>
        VDS_FST_UNKNOWN = 0,
        VDS_FST_RAW = 1,
        VDS_FST_FAT = 2,
        VDS_FST_FAT32 = 3,
        VDS_FST_NTFS = 4,
        VDS_FST_CDFS = 5,
        VDS_FST_UDF = 6,
        VDS_FST_EXFAT = 7,
        VDS_FST_CSVFS = 8,
        VDS_FST_REFS = 9
    }
    /// <summary>
    /// VDS_LUN_RESERVE_MODE
    /// </summary>
    public enum VDS_LUN_RESERVE_MODE
    {
        /// <summary>
        /// Matches the native reserve modes numerically.
        /// </summary>
        VDS_LRM_NONE = 0,
        VDS_LRM_EXCLUSIVE_RW = 1,
        VDS_LRM_EXCLUSIVE_RO = 2,
        VDS_LRM_SHARED_RO = 3,
        VDS_LRM_SHARED_RW = 4
    }
    /// <summary>
    /// VdsCom GptPartInfo
    /// </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct CREATE_PARTITION_PARAMETERS_GptPartInfo
    {
        /// <summary>
        /// GPT partition type and id Guids, plus a 64-bit attribute mask.
        /// </summary>
        public Guid partitionType;
        public Guid partitionId;
        public ulong attributes;

        /// <summary>
        /// Explicit Size gives a fixed inline 144-byte block for the name field, not a pointer.
        /// This keeps the GPT parameter layout the size the native call expects.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode, Size = 36 * 4)]
        [UnsafeValueType]
        public struct NameBuffer
        {
            public char FirstChar;
        }
        /// <summary>
        /// Kept inline, so the name occupies fixed bytes inside the struct rather than being a
        /// marshalled string.
        /// </summary>
        [SuppressMessage("Design", "CA1051:Do not declare visible instance fields", Justification = "<Pending>")]
        private NameBuffer name;
    }
    /// <summary>
    /// VdsCom MbrPartitionStruct
    /// </summary>
    [Serializable]
    public struct CREATE_PARTITION_PARAMETERS_MbrPartInfo
    {
        /// <summary>
        /// partitionType is one byte and bootIndicator is a 1-byte BOOLEAN. The union overlays this
        /// MBR block with the GPT block, so the union is as large as the GPT member.
        /// </summary>
        public byte partitionType;
        [MarshalAs(UnmanagedType.U1)]
        public Boolean bootIndicator;
    }
    /// <summary>
    /// VdsCom VDS_PARTITION_STYLE
    /// </summary>
    public enum VDS_PARTITION_STYLE
    {
        /// <summary>
        /// Selects the Signature member and the CREATE_PARTITION_PARAMETERS union member.
        /// </summary>
        VDS_PST_UNKNOWN = 0,
        VDS_PST_MBR = 1,
        VDS_PST_GPT = 2
    }
    /// <summary>
    /// VdsCom VDS_DISK_STATUS
    /// </summary>
    public enum VDS_DISK_STATUS
    {
        /// <summary>
        /// Declared out of numeric order. VDS_DS_OFFLINE is 4.
        /// </summary>
        VDS_DS_UNKNOWN = 0,
        VDS_DS_ONLINE = 1,
        VDS_DS_NOT_READY = 2,
        VDS_DS_NO_MEDIA = 3,
        VDS_DS_FAILED = 5,
        VDS_DS_MISSING = 6,
        VDS_DS_OFFLINE = 4,
    }
    /// <summary>
    /// VdsCom VDS_DISK_OFFLINE_REASON
    /// </summary>
    public enum VDS_DISK_OFFLINE_REASON
    {
        /// <summary>
        /// Members without values follow on from 0, giving 1, 2 and 3.
        /// </summary>
        VDSDiskOfflineReasonNone = 0,
        VDSDiskOfflineReasonPolicy,
        VDSDiskOfflineReasonRedundantPath,
        VDSDiskOfflineReasonSnapshot,
        VDSDiskOfflineReasonCollision = 4
    }
    /// <summary>
    /// VdsCom VDS_DRIVE_LETTER_FLAG
    /// </summary>
    [Flags]
    public enum VDS_DRIVE_LETTER_FLAG
    {
        /// <summary>
        /// Letter assignment that does not persist.
        /// </summary>
        VDS_DLF_NON_PERSISTENT = 0x00000001,
    }
    /// <summary>
    /// VdsCom VDS_VOLUME_STATUS
    /// </summary>
    public enum VDS_VOLUME_STATUS
    {
        /// <summary>
        /// 2 is unused. VDS_VS_OFFLINE is 4.
        /// </summary>
        VDS_VS_UNKNOWN = 0,
        VDS_VS_ONLINE = 1,
        VDS_VS_NO_MEDIA = 3,
        VDS_VS_FAILED = 5,
        VDS_VS_OFFLINE = 4,
    }
    /// <summary>
    /// VdsCom VDS_VOLUME_PLEX_STATUS
    /// </summary>
    public enum VDS_VOLUME_PLEX_STATUS
    {
        /// <summary>
        /// The values match the volume status numbering.
        /// </summary>
        VDS_VPS_UNKNOWN = 0,
        VDS_VPS_ONLINE = 1,
        VDS_VPS_NO_MEDIA = 3,
        VDS_VPS_FAILED = 5
    }
    /// <summary>
    /// VdsCom VDS_VOLUME_TYPE
    /// </summary>
    public enum VDS_VOLUME_TYPE
    {
        /// <summary>
        /// The values run from 10 to 14.
        /// </summary>
        VDS_VT_UNKNOWN = 0,
        VDS_VT_SIMPLE = 10,
        VDS_VT_SPAN = VDS_VT_SIMPLE + 1,
        VDS_VT_STRIPE = VDS_VT_SIMPLE + 2,
        VDS_VT_MIRROR = VDS_VT_SIMPLE + 3,
        VDS_VT_PARITY = VDS_VT_SIMPLE + 4
    }
    /// <summary>
    /// VdsCom VDS_HEALTH
    /// </summary>
    public enum VDS_HEALTH
    {
        /// <summary>
        /// Matches the native health numbering.
        /// </summary>
        VDS_H_UNKNOWN = 0,
        VDS_H_HEALTHY = 1,
        VDS_H_REBUILDING = 2,
        VDS_H_STALE = 3,
        VDS_H_FAILING = 4,
        VDS_H_FAILING_REDUNDANCY = 5,
        VDS_H_FAILED_REDUNDANCY = 6,
        VDS_H_FAILED_REDUNDANCY_FAILING = 7,
        VDS_H_FAILED = 8,
        VDS_H_REPLACED = 9,
        VDS_H_PENDING_FAILURE = 10,
        VDS_H_DEGRADED = 11
    }
    /// <summary>
    /// VdsCom VDS_VDISK_STATE
    /// </summary>
    public enum VDS_VDISK_STATE
    {
        /// <summary>
        /// VDS_VST_MAX marks the end of the range.
        /// </summary>
        VDS_VST_UNKNOWN = 0,
        VDS_VST_ADDED = 1,
        VDS_VST_OPEN = 2,
        VDS_VST_ATTACH_PENDING = 3,
        VDS_VST_ATTACHED_NOT_OPEN = 4,
        VDS_VST_ATTACHED = 5,
        VDS_VST_DETACH_PENDING = 6,
        VDS_VST_COMPACTING = 7,
        VDS_VST_MERGING = 8,
        VDS_VST_EXPANDING = 9,
        VDS_VST_DELETED = 10,
        VDS_VST_MAX = 11
    }
    /// <summary>
    /// VdsCom VirtualStorageType
    /// </summary>
    public struct VIRTUAL_STORAGE_TYPE
    {
        /// <summary>
        /// The device id and vendor Guid together identify the virtual storage type.
        /// </summary>
        public uint DeviceId;
        public Guid VendorId;
    }
    /// <summary>
    /// VdsCom VDS_STORAGE_BUS_TYPE
    /// </summary>
    public enum VDS_STORAGE_BUS_TYPE
    {
        /// <summary>
        /// Implicit values run from 0 up to VDSBusTypeMax = 16. VDSBusTypeMaxReserved is a fixed
        /// 127.
        /// </summary>
        VDSBusTypeUnknown = 0,
        VDSBusTypeScsi,
        VDSBusTypeAtapi,
        VDSBusTypeAta,
        VDSBusType1394,
        VDSBusTypeSsa,
        VDSBusTypeFibre,
        VDSBusTypeUsb,
        VDSBusTypeRAID,
        VDSBusTypeiScsi,
        VDSBusTypeSas,
        VDSBusTypeSata,
        VDSBusTypeSd,
        VDSBusTypeMmc,
        VDSBusTypeVirtual,
        VDSBusTypeFileBackedVirtual,
        VDSBusTypeMax,
        VDSBusTypeMaxReserved = 0x7F
    }
    /// <summary>
    /// VdsCom VDS_DISK_FLAG
    /// </summary>
    [Flags]
    [SuppressMessage("Design", "CA1069:Enums values should not be duplicated", Justification = "<Pending>")]
    public enum VDS_DISK_FLAG : uint
    {
        /// <summary>
        /// Bit flags; test them with HasFlag or a mask.
        /// </summary>
        VDS_DF_AUDIO_CD = 0x00000001,
        VDS_DF_HOTSPARE = 0x00000002,
        VDS_DF_RESERVE_CAPABLE = 0x00000004,
        VDS_DF_MASKED = 0x00000008,
        VDS_DF_STYLE_CONVERTIBLE = 0x00000010,
        VDS_DF_CLUSTERED = 0x00000020,
        VDS_DF_READ_ONLY = 0x00000040,
        VDS_DF_SYSTEM_DISK = 0x00000080,
        VDS_DF_BOOT_DISK = 0x00000100,
        VDS_DF_PAGEFILE_DISK = 0x00000200,
        VDS_DF_HIBERNATIONFILE_DISK = 0x00000400,
        VDS_DF_CRASHDUMP_DISK = 0x00000800,
        VDS_DF_HAS_ARC_PATH = 0x00001000,
        VDS_DF_DYNAMIC = 0x00002000,
        VDS_DF_BOOT_FROM_DISK = 0x00004000,
        VDS_DF_CURRENT_READ_ONLY = 0x00008000
    }
    /// <summary>
    /// VdsCom VDS_DISK_EXTENT_TYPE
    /// </summary>
    public enum VDS_DISK_EXTENT_TYPE
    {
        /// <summary>
        /// VDS_DET_UNUSABLE sits far outside the 0 to 7 range.
        /// </summary>
        VDS_DET_UNKNOWN = 0,
        VDS_DET_FREE = 1,
        VDS_DET_DATA = 2,
        VDS_DET_OEM = 3,
        VDS_DET_ESP = 4,
        VDS_DET_MSR = 5,
        VDS_DET_LDM = 6,
        VDS_DET_CLUSTER = 7,
        VDS_DET_UNUSABLE = 0x7FFF
    }
    /// <summary>
    /// VdsCom VDS_TRANSITION_STATE
    /// </summary>
    public enum VDS_TRANSITION_STATE
    {
        /// <summary>
        /// The values match the native transition states.
        /// </summary>
        VDS_TS_UNKNOWN = 0,
        VDS_TS_STABLE = 1,
        VDS_TS_EXTENDING = 2,
        VDS_TS_SHRINKING = 3,
        VDS_TS_RECONFIGING = 4,
        VDS_TS_RESTRIPING = 5
    }
    /// <summary>
    /// VdsCom VDS_VOLUME_FLAG
    /// </summary>
    [Flags]
    [SuppressMessage("Critical Code Smell", "S2346:Flags enumerations zero-value members should be named \"None\"", Justification = "<Pending>")]
    public enum VDS_VOLUME_FLAG
    {
        /// <summary>
        /// There is no zero member, so a value of 0 means no flags are set.
        /// </summary>
        VDS_VF_SYSTEM_VOLUME = 0x00000001,
        VDS_VF_BOOT_VOLUME = 0x00000002,
        VDS_VF_ACTIVE = 0x00000004,
        VDS_VF_READONLY = 0x00000008,
        VDS_VF_HIDDEN = 0x00000010,
        VDS_VF_CAN_EXTEND = 0x00000020,
        VDS_VF_CAN_SHRINK = 0x00000040,
        VDS_VF_PAGEFILE = 0x00000080,
        VDS_VF_HIBERNATION = 0x00000100,
        VDS_VF_CRASHDUMP = 0x00000200,
        VDS_VF_INSTALLABLE = 0x00000400,
        VDS_VF_LBN_REMAP_ENABLED = 0x00000800,
        VDS_VF_FORMATTING = 0x00001000,
        VDS_VF_NOT_FORMATTABLE = 0x00002000,
        VDS_VF_NTFS_NOT_SUPPORTED = 0x00004000,
        VDS_VF_FAT32_NOT_SUPPORTED = 0x00008000,
        VDS_VF_FAT_NOT_SUPPORTED = 0x00010000,
        VDS_VF_NO_DEFAULT_DRIVE_LETTER = 0x00020000,
        VDS_VF_PERMANENTLY_DISMOUNTED = 0x00040000,
        VDS_VF_PERMANENT_DISMOUNT_SUPPORTED = 0x00080000,
        VDS_VF_SHADOW_COPY = 0x00100000,
        VDS_VF_FVE_ENABLED = 0x00200000,
        VDS_VF_DIRTY = 0x00400000,
    }
    /// <summary>
    /// VdsCom VDS_FORMAT_OPTION_FLAGS
    /// </summary>
    [Flags]
    public enum VDS_FORMAT_OPTION_FLAGS : uint
    {
        /// <summary>
        /// Combinable flags passed to IVdsVolumeMF3.FormatEx.
        /// </summary>
        VDS_FSOF_NONE = 0x0,
        VDS_FSOF_FORCE = 0x1,
        VDS_FSOF_QUICK = 0x2,
        VDS_FSOF_COMPRESSION = 0x4,
        VDS_FSOF_DUPLICATE_METADATA = 0x8
    }
    /// <summary>
    /// CreatePartitionParameter
    /// </summary>
    [Serializable]
    [DebuggerDisplay("{ToString()}")]
    public struct CREATE_PARTITION_PARAMETERS
    {
        /// <summary>
        /// style decides whether partitions.mbrPartInfo or partitions.gptPartInfo is read. Set them
        /// together.
        /// </summary>
        public VDS_PARTITION_STYLE style;
        public CREATE_PARTITION_PARAMETERS_Partitions partitions;

        /// <summary>
        /// Shows only the style, because the union content depends on it.
        /// </summary>
        public override string ToString()
        {
            return string.Format("Partition={0}", style);
        }
    }
    /// <summary>
    /// VdsCom CreatePartitionParameterPartition
    /// </summary>
    [Serializable]
    [StructLayout(LayoutKind.Explicit)]
    public struct CREATE_PARTITION_PARAMETERS_Partitions
    {
        /// <summary>
        /// Both members start at offset 0. Which one is meaningful is chosen by
        /// CREATE_PARTITION_PARAMETERS.style.
        /// </summary>
        [FieldOffset(0)]
        public CREATE_PARTITION_PARAMETERS_MbrPartInfo mbrPartInfo;
        [FieldOffset(0)]
        public CREATE_PARTITION_PARAMETERS_GptPartInfo gptPartInfo;
    }
    /// <summary>
    /// VdsCom IEnumVdsObject
    /// </summary>
    [SuppressMessage("Design", "CA1010:Generic interface should also be implemented", Justification = "<Pending>")]
    [ComImport]
    [Guid("118610b7-8d94-4030-b5b8-500889788e4e")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IEnumVdsObject
    {
        // Retrieves the next specified number of elements in the enumeration sequence
        void Next(UInt32 numberOfObjects, [MarshalAs(UnmanagedType.IUnknown)] out object objectUnk, out UInt32 numberFetched);
        // Skips the specified number of elements in the enumeration sequence
        void Skip(UInt32 NumberOfObjects);
        // Resets the position of the cursor back to the start of the enumeration sequence
        void Reset();
        // Creates a copy of the enumerator object with the same pointer location in the list
        void Clone(out IEnumVdsObject Enum);
    }
    /// <summary>
    /// VdsCom IVdsAdviseSink
    /// </summary>
    [ComImport]
    [Guid("8326cd1d-cf59-4936-b786-5efc08798e25")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsAdviseSink
    {
        /// <summary>
        /// The notification array arrives as a raw pointer, so each element must be marshalled by
        /// hand. Walk it with Marshal.SizeOf&lt;VDS_NOTIFICATION&gt;() as the stride,
        /// lNumberOfNotifications times, and read only the union member that matches each
        /// objectType.
        /// </summary>
        void OnNotify(Int32 lNumberOfNotifications, nint pNotificationArray);
    }
    /// <summary>
    /// VdsCom IVdsAsync
    /// </summary>
    [ComImport]
    [Guid("D5D23B6D-5A55-4492-9889-397A3C2D2DBC")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsAsync
    {
        void Cancel();
        /// <summary>
        /// Wait blocks until the operation ends. pHrResult holds the operation result, separate
        /// from the call's own HRESULT, and pAsyncOut is the tagged union.
        /// </summary>
        void Wait(out UInt32 pHrResult, out VDS_ASYNC_OUTPUT pAsyncOut);
        /// <summary>
        /// Polls without blocking. pulPercentComplete runs from 0 to 100.
        /// </summary>
        void QueryStatus(out UInt32 pHrResult, out UInt32 pulPercentComplete);
    }

    [ComImport]
    [Guid("9882f547-cfc3-420b-9750-00dfbec50662")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsCreatePartitionEx
    {
        /// <summary>
        /// para is a raw pointer, so the caller must pin or allocate CREATE_PARTITION_PARAMETERS in
        /// unmanaged memory for the whole call. ulAlign is passed straight through.
        /// </summary>
        void CreatePartitionEx(ulong ullOffset, ulong ullSize, UInt32 ulAlign, nint para, out IVdsAsync ppAsync);
    }

    [ComImport]
    [Guid("07e5c822-f00c-47a1-8fce-b244da56fd06")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsDisk
    {
        void GetProperties(out VDS_DISK_PROP diskProperties);
        void GetPack(out IVdsPack ppPack);
        /// <summary>
        /// Takes a raw pointer because no managed struct for the LUN data is declared here.
        /// </summary>
        void GetIdentificationData(nint lunInfo); //Need VDS_LUN_INFORMATION to rrun GetIdentificationData
        /// <summary>
        /// SizeParamIndex = 1 ties the returned array length to plNumberOfExtents. Reordering these
        /// parameters breaks the array marshalling.
        /// </summary>
        void QueryExtents([MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] out VDS_DISK_EXTENT[] ppExtentArray, out Int32 plNumberOfExtents);
        void ConvertStyle(VDS_PARTITION_STYLE NewStyle);
        /// <summary>
        /// The flags travel as Int32, so VDS_DISK_FLAG values need a cast.
        /// </summary>
        void SetFlags(Int32 ulFlags);
        void ClearFlags(Int32 ulFlags);
    }
    /// <summary>
    /// VdsCom IVdsDisk2
    /// </summary>
    [ComImport]
    [Guid("40F73C8B-687D-4a13-8D96-3D7F2E683936")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsDisk2
    {
        /// <summary>
        /// The BOOL is marshalled as 4 bytes.
        /// </summary>
        void SetSANMode([MarshalAs(UnmanagedType.Bool)] Boolean bEnable);
    }
    /// <summary>
    /// VdsCom IVdsDisk3
    /// </summary>
    [ComImport]
    [Guid("8F4B2F5D-EC15-4357-992F-473EF10975B9")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsDisk3
    {
        void GetProperties2(out VDS_DISK_PROP2 pDiskProperties);
        /// <summary>
        /// SizeParamIndex = 2 points at plNumberOfFreeExtents, the third parameter, because ulAlign
        /// comes first. Keep the index in step if the signature changes.
        /// </summary>
        void QueryFreeExtents(uint ulAlign, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 2)] out VDS_DISK_FREE_EXTENT[] ppFreeExtentArray, out Int32 plNumberOfFreeExtents);
    }
    /// <summary>
    /// VdsCom IVdsDiskOnline
    /// </summary>
    [ComImport]
    [Guid("90681B1D-6A7F-48e8-9061-31B7AA125322")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsDiskOnline
    {
        /// <summary>
        /// Brings the disk online or takes it offline.
        /// </summary>
        void Online();
        void Offline();
    }
    /// <summary>
    /// VdsCom IVdsPack
    /// </summary>
    [ComImport]
    [Guid("3B69D7F5-9D94-4648-91CA-79939BA263BF")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsPack
    {
        /// <summary>
        /// Slot order matters for every member of this COM interface.
        /// </summary>
        void GetProperties(out VDS_PACK_PROP pPackProp);
        /// <summary>
        /// Parameterless placeholder that keeps its vtable slot. Calling it does not fit the native
        /// signature.
        /// </summary>
        void GetProvider(); //Not necessary to implement
        void QueryVolumes(out IEnumVdsObject ppEnum);
        void QueryDisks(out IEnumVdsObject ppEnum);
        /// <summary>
        /// lNumberOfDisks must equal disks.Length. ulStripeSize applies to stripe-type volumes.
        /// </summary>
        void CreateVolume(VDS_VOLUME_TYPE type, [MarshalAs(UnmanagedType.LPArray)] VDS_INPUT_DISK[] disks, Int32 lNumberOfDisks, UInt32 ulStripeSize, out IVdsAsync ppAsync);
        void AddDisk(Guid DiskId, VDS_PARTITION_STYLE PartitionStyle, [MarshalAs(UnmanagedType.Bool)] Boolean bAsHotSpare);
        /// <summary>
        /// Slot placeholders that preserve the order for RemoveMissingDisk and Recover.
        /// </summary>
        void MigrateDisks();//Not necessary to implement
        void ReplaceDisk();//Not necessary to implement
        void RemoveMissingDisk(Guid DiskId);
        void Recover(out IVdsAsync ppAsync);
    }
    /// <summary>
    /// VdsCom IVdsProvider
    /// </summary>
    [ComImport]
    [Guid("10C5E575-7984-4E81-A56B-431F5F92AE42")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsProvider
    {
        /// <summary>
        /// The provider properties are filled in one call.
        /// </summary>
        void GetProperties(out VDS_PROVIDER_PROP pProviderProp);
    }
    /// <summary>
    /// VdsCom IVdsService
    /// </summary>
    [ComImport]
    [Guid("0818a8ef-9ba9-40d8-a6f9-e22833cc771e")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsService
    {
        /// <summary>
        /// PreserveSig returns the HRESULT as is instead of throwing. A non-zero value must be
        /// checked by the caller.
        /// </summary>
        [PreserveSig]
        Int32 IsServiceReady();
        /// <summary>
        /// Also returns the raw HRESULT. Check it before using the service.
        /// </summary>
        [PreserveSig]
        Int32 WaitForServiceReady();
        /// <summary>
        /// These members are declared without parameters only to keep their vtable slots in order.
        /// Removing or reordering any of them shifts every later method.
        /// </summary>
        void GetProperties();
        void QueryProviders(VDS_QUERY_PROVIDER_FLAG mask, out IEnumVdsObject providers);
        void QueryMaskedDisks(out IEnumVdsObject disks);
        void QueryUnallocatedDisks(out IEnumVdsObject disks);
        /// <summary>
        /// Slot placeholder. It must stay so that QueryDriveLetters and the later methods keep
        /// their positions.
        /// </summary>
        void GetObject();
        /// <summary>
        /// pDriveLetterPropArray must point to unmanaged memory holding at least count
        /// VDS_DRIVE_LETTER_PROP elements. The elements start at wcFirstLetter.
        /// </summary>
        void QueryDriveLetters(Char wcFirstLetter, uint count, nint pDriveLetterPropArray);
        /// <summary>
        /// Returns an unmanaged array pointer and a count. The caller reads numberOfFileSystems
        /// elements from fileSystemTypeProps itself.
        /// </summary>
        void QueryFileSystemTypes(out nint fileSystemTypeProps, out uint numberOfFileSystems);
        void Reenumerate();
        void Refresh();
        void CleanupObsoleteMountPoints();
        /// <summary>
        /// The returned cookie is the only handle for Unadvise. Keep it for as long as the sink is
        /// registered.
        /// </summary>
        void Advise(IVdsAdviseSink pSink, out UInt32 pdwCookie);
        /// <summary>
        /// Takes the cookie from Advise. After this call no more OnNotify callbacks are expected on
        /// that sink.
        /// </summary>
        void Unadvise(UInt32 dwCookie);
        void Reboot();
        void SetFlags();
        void ClearFlags();
    }
    /// <summary>
    /// VdsCom IVdsServiceLoader
    /// </summary>
    [ComImport]
    [Guid("e0393303-90d4-4a97-ab71-e9b671ee2729")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsServiceLoader
    {
        /// <summary>
        /// A null machineName selects the local machine.
        /// </summary>
        void LoadService([In][MarshalAs(UnmanagedType.LPWStr)] String machineName, out IVdsService vdsService);
    }
    /// <summary>
    /// VdsCom IVdsSwProvider
    /// </summary>
    [ComImport]
    [Guid("9AA58360-CE33-4F92-B658-ED24B14425B8")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsSwProvider
    {
        /// <summary>
        /// Enumerates packs; CreatePack returns an empty pack.
        /// </summary>
        void QueryPacks(out IEnumVdsObject ppEnum);
        void CreatePack(out IVdsPack ppPack);

    }
    /// <summary>
    /// VdsCom IVdsVDisk
    /// </summary>
    [ComImport]
    [Guid("1e062b84-e5e6-4b4b-8a25-67b81e8f13e8")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsVDisk
    {
        /// <summary>
        /// Slot order must follow the native interface.
        /// </summary>
        void Open();
        void GetProperties(out VDS_VDISK_PROPERTIES pDiskProperties);
        /// <summary>
        /// Placeholder slots keep the interface the same length as the native one.
        /// </summary>
        void GetHostVolume();
        void GetDeviceName();
    }
    /// <summary>
    /// VdsCom IVdsVdProvider
    /// </summary>
    [ComImport]
    [Guid("b481498c-8354-45f9-84a0-0bdd2832a91f")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsVdProvider
    {
        /// <summary>
        /// Enumerates the virtual disks.
        /// </summary>
        void QueryVDisks(out IEnumVdsObject ppEnum);
        /// <summary>
        /// Placeholders that hold slots so GetDiskFromVDisk and GetVDiskFromDisk stay at the right
        /// positions.
        /// </summary>
        void CreateVDisk();
        void AddVDisk();
        void GetDiskFromVDisk(IVdsVDisk pVDisk, out IVdsDisk ppDisk);
        void GetVDiskFromDisk(IVdsDisk pDisk, out IVdsVDisk ppVDisk);
    }
    /// <summary>
    /// VdsCom IVdsVolume
    /// </summary>
    [ComImport]
    [Guid("88306BB2-E71F-478C-86A2-79DA200A0F11")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsVolume
    {
        /// <summary>
        /// Slot order must follow the native interface.
        /// </summary>
        void GetProperties(out VDS_VOLUME_PROP pVolumeProperties);
        void GetPack(out IVdsPack ppPack); //Recommend Not to implement
        void QueryPlexes(out IEnumVdsObject ppEnum);
        /// <summary>
        /// lNumberOfDisks must equal the length of pInputDiskArray.
        /// </summary>
        void Extend([MarshalAs(UnmanagedType.LPArray)] VDS_INPUT_DISK[] pInputDiskArray, Int32 lNumberOfDisks, out IVdsAsync ppAsync);
        void Shrink(ulong uNumberOfBytesToRemove, out IVdsAsync ppAsync);
        void AddPlex(Guid VolumeId, out IVdsAsync ppAsync);
        void BreakPlex(Guid plexId, out IVdsAsync ppAsync);
        void RemovePlex(Guid plexId, out IVdsAsync ppAsync);
        void Delete([MarshalAs(UnmanagedType.Bool)] Boolean bForce);
        /// <summary>
        /// With bRevertOnClose true the flags last only while this object is held.
        /// </summary>
        void SetFlags(uint ulFlags, [MarshalAs(UnmanagedType.Bool)] Boolean bRevertOnClose);
        void ClearFlags(uint ulFlags);
    }
    /// <summary>
    /// VdsCom IVdsVolumeMF
    /// </summary>
    [ComImport]
    [Guid("EE2D5DED-6236-4169-931D-B9778CE03DC6")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsVolumeMF
    {
        /// <summary>
        /// The method order matches the native vtable.
        /// </summary>
        void GetFileSystemProperties(out VDS_FILE_SYSTEM_PROP pFileSystemProp);
        /// <summary>
        /// pwszLabel carries no MarshalAs, so it uses the default string marshalling for COM
        /// interfaces.
        /// </summary>
        void Format(VDS_FILE_SYSTEM_TYPE type, string pwszLabel, UInt32 dwUnitAllocationSize, [MarshalAs(UnmanagedType.Bool)] Boolean bForce, [MarshalAs(UnmanagedType.Bool)] Boolean bQuickFormat, [MarshalAs(UnmanagedType.Bool)] Boolean bEnableCompression, out IVdsAsync ppAsync);
        void AddAccessPath(string pwszPath);
        /// <summary>
        /// SizeParamIndex = 1 points at plNumberOfAccesPaths. Each element is an LPWStr that the
        /// marshaller converts to a managed string.
        /// </summary>
        void QueryAccessPaths([MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] out VDS_PATH[] pwszPathArray, out Int32 plNumberOfAccesPaths);
        /// <summary>
        /// SizeParamIndex = 1 points at plNumberOfReparsePointProps, the count for the returned
        /// array.
        /// </summary>
        void QueryReparsePoints([MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] out VDS_REPARSE_POINT_PROP[] ppReparsePointProps, out Int32 plNumberOfReparsePointProps);
        void DeleteAccessPath(string pwszPath, [MarshalAs(UnmanagedType.Bool)] Boolean bForce);
        void Mount();
        void Dismount([MarshalAs(UnmanagedType.Bool)] Boolean bForce, [MarshalAs(UnmanagedType.Bool)] Boolean bPermanent);
        void SetFileSystemFlags(uint ulFlags);
        void ClearFileSystemFlags();

    }
    /// <summary>
    /// VdsCom IVdsVolumeMF2
    /// </summary>
    [ComImport]
    [Guid("4DBCEE9A-6343-4651-B85F-5E75D74D983C")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsVolumeMF2
    {
        /// <summary>
        /// The type name comes back as a managed string.
        /// </summary>
        void GetFileSystemTypeName([MarshalAs(UnmanagedType.LPWStr)] out string ppwszFileSystemTypeName);
        /// <summary>
        /// SizeParamIndex = 1 points at plNumberOfFileSystems. Each element carries fixed inline
        /// buffers, so the element size must match the native layout exactly.
        /// </summary>
        void QueryFileSystemFormatSupport([MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] out VDS_FILE_SYSTEM_FORMAT_SUPPORT_PROP[] ppFileSystemSupportProps, out Int32 plNumberOfFileSystems);
        void FormatEx([MarshalAs(UnmanagedType.LPWStr)] string pwszFileSystemTypeName, UInt16 usFileSystemRevision, UInt32 ulDesiredUnitAllocationSize, [MarshalAs(UnmanagedType.LPWStr)] string pwszLabel, [MarshalAs(UnmanagedType.Bool)] Boolean bForce, [MarshalAs(UnmanagedType.Bool)] Boolean bQuickFormat, [MarshalAs(UnmanagedType.Bool)] Boolean bEnableCompression, out IVdsAsync ppAsync);
    }
    /// <summary>
    /// VdsCom IVdsVolumeMF3
    /// </summary>
    [ComImport]
    [Guid("6788FAF9-214E-4b85-BA59-266953616E09")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsVolumeMF3
    {   //May not need to implement
        /// <summary>
        /// SizeParamIndex = 1 points at pulNumberOfPaths, which sizes the returned path array.
        /// </summary>
        void QueryVolumeGuidPathnames([MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] out VDS_PATH[] pwszPathArray, out Int32 pulNumberOfPaths);
        /// <summary>
        /// Flags replace the separate BOOLs of IVdsVolumeMF2.FormatEx. VDS_FSOF_NONE requests no
        /// options.
        /// </summary>
        void FormatEx([MarshalAs(UnmanagedType.LPWStr)] string pwszFileSystemTypeName, UInt16 usFileSystemRevision, UInt32 ulDesiredUnitAllocationSize, [MarshalAs(UnmanagedType.LPWStr)] string pwszLabel, VDS_FORMAT_OPTION_FLAGS options, out IVdsAsync ppAsync);
        void OfflineVolume();
    }
    /// <summary>
    /// VdsCom IVdsVolumePlex
    /// </summary>
    [ComImport]
    [Guid("4daa0135-e1d1-40f1-aaa5-3cc1e53221c3")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsVolumePlex
    {
        /// <summary>
        /// Slot order must follow the native interface.
        /// </summary>
        void GetProperties(out VDS_VOLUME_PLEX_PROP pPlexProperties);
        void GetVolume(out IVdsVolume ppVolume);
        void QueryExtents([MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] out VDS_DISK_EXTENT[] ppExtentArray, out Int32 plNumberOfExtents);
        /// <summary>
        /// Here SizeParamIndex applies to an input array and names lNumberOfDisks. Keep the count
        /// equal to the array length.
        /// </summary>
        void Repair([MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] VDS_INPUT_DISK[] pInputDiskArray, Int32 lNumberOfDisks, out IVdsAsync ppAsync);
    }
    /// <summary>
    /// VdsCom IVdsVolumeShrink
    /// </summary>
    [ComImport]
    [Guid("d68168c9-82a2-4f85-b6e9-74707c49a58f")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IVdsVolumeShrink
    {
        /// <summary>
        /// Read this first to get an upper bound for the Shrink arguments.
        /// </summary>
        void QueryMaxReclaimableBytes(out ulong pullMaxNumberOfReclaimableBytes);
        /// <summary>
        /// The desired amount is an upper bound and the minimum is the least accepted. On success
        /// the bytes actually reclaimed come back in VDS_ASYNC_OUTPUT.sv.
        /// </summary>
        void Shrink(ulong ullDesiredNumberOfReclaimableBytes, ulong ullMinNumberOfReclaimableBytes, out IVdsAsync ppAsync);
    }
}
