using System.Runtime.InteropServices;

namespace CyriLio;

/// <summary>
/// The event data of a notification (CM_NOTIFY_EVENT_DATA), read into managed form.
/// </summary>
public static partial class CfgMgr32
{
    /// <summary>
    /// Only the member of u that FilterType names is filled.
    /// </summary>
    public struct CM_NOTIFY_EVENT_DATA
    {
        public CM_NOTIFY_FILTER_TYPE FilterType;
        public uint Reserved;
        public UnionStruct u;

        public struct UnionStruct
        {
            public DeviceInterfaceStruct DeviceInterface;
            public DeviceHandleStruct DeviceHandle;
            public DeviceInstanceStruct DeviceInstance;
        }

        public struct DeviceInterfaceStruct
        {
            public Guid ClassGuid;
            public string SymbolicLink;
        }

        /// <summary>
        /// NameOffset is the byte offset of a name inside Data, or -1 when the event has none.
        /// </summary>
        public struct DeviceHandleStruct
        {
            public Guid EventGuid;
            public int NameOffset;
            public uint DataSize;
            public byte[] Data;
        }

        public struct DeviceInstanceStruct
        {
            public string InstanceId;
        }
    }

    /// <summary>
    /// Reads the native event data a notification callback receives. Native layout: FilterType at 0,
    /// Reserved at 4, the union at 8; the strings are NUL-terminated UTF-16 and the handle data is
    /// DataSize bytes.
    /// </summary>
    public static class CM_NOTIFY_EVENT_DATA_UnmanagedToManaged_Marshaller
    {
        private const int UnionOffset = 8;
        private const int GuidSize = 16;

        public static CM_NOTIFY_EVENT_DATA ConvertToManaged(nint unmanaged)
        {
            var data = new CM_NOTIFY_EVENT_DATA
            {
                FilterType = (CM_NOTIFY_FILTER_TYPE)(uint)Marshal.ReadInt32(unmanaged),
                Reserved = (uint)Marshal.ReadInt32(unmanaged, 4),
            };
            nint union = unmanaged + UnionOffset;
            switch (data.FilterType)
            {
                case CM_NOTIFY_FILTER_TYPE.CM_NOTIFY_FILTER_TYPE_DEVICEINTERFACE:
                    data.u.DeviceInterface.ClassGuid = Marshal.PtrToStructure<Guid>(union);
                    data.u.DeviceInterface.SymbolicLink = Marshal.PtrToStringUni(union + GuidSize) ?? string.Empty;
                    break;
                case CM_NOTIFY_FILTER_TYPE.CM_NOTIFY_FILTER_TYPE_DEVICEHANDLE:
                    data.u.DeviceHandle.EventGuid = Marshal.PtrToStructure<Guid>(union);
                    data.u.DeviceHandle.NameOffset = Marshal.ReadInt32(union, GuidSize);
                    data.u.DeviceHandle.DataSize = (uint)Marshal.ReadInt32(union, GuidSize + 4);
                    data.u.DeviceHandle.Data = new byte[data.u.DeviceHandle.DataSize];
                    Marshal.Copy(union + GuidSize + 8, data.u.DeviceHandle.Data, 0, data.u.DeviceHandle.Data.Length);
                    break;
                case CM_NOTIFY_FILTER_TYPE.CM_NOTIFY_FILTER_TYPE_DEVICEINSTANCE:
                    data.u.DeviceInstance.InstanceId = Marshal.PtrToStringUni(union) ?? string.Empty;
                    break;
            }
            return data;
        }
    }
}
