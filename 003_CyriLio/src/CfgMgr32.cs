/*
 * P/Invoke bindings for the Windows Configuration Manager, covering two jobs: subscribing a
 * callback to Plug and Play notifications and walking the device-instance tree. Each native
 * function returns a CR status, where SUCCESS is 0 and any other value is a failure or end
 * condition. Registration takes a CM_NOTIFY_FILTER that selects what to watch and a
 * CM_NOTIFY_CALLBACK delegate. It returns a notification handle through its out parameter, and
 * that handle is what CM_Unregister_Notification later takes. The tree functions each take one
 * device instance and return a related one through their out parameter.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.Win32.SafeHandles;

namespace CyriLio
{
    [SupportedOSPlatform("windows")]
    public static partial class CfgMgr32
    {
        /// <summary>
        /// The delegate is marshaled to a native function pointer, so the caller must keep a
        /// reference to it until the handle is unregistered or the garbage collector may free it
        /// while native code can still call it.
        /// </summary>
        [DllImport("CfgMgr32.dll", CharSet = CharSet.Unicode)]
        public static extern CR CM_Register_Notification(in CM_NOTIFY_FILTER pFilter, nint pContext, CM_NOTIFY_CALLBACK pCallback, out nint pNotifyContext);

        [DllImport("CfgMgr32.dll")]
        public static extern CR CM_Unregister_Notification(nint hNotify);

        /// <summary>
        /// To walk the tree, start with CM_Get_Child for the first child and repeat CM_Get_Sibling
        /// on each result; a status other than SUCCESS ends the loop, and the out value is not
        /// meaningful then.
        /// </summary>
        [DllImport("cfgmgr32.dll")]
        public static extern CR CM_Get_Parent(out uint pdnDevInst, [In] uint dnDevInst, [In] uint ulFlags);

        [DllImport("cfgmgr32.dll")]
        public static extern CR CM_Get_Child(out uint pdnDevInst, [In] uint dnDevInst, [In] uint ulFlags);

        [DllImport("cfgmgr32.dll")]
        public static extern CR CM_Get_Sibling(out uint pdnDevInst, [In] uint dnDevInst, [In] uint ulFlags);

        /// <summary>
        /// Values run from 0, so DEVICEINSTANCESTARTED is 8 and MAX is 10. The short aliases come
        /// after MAX and repeat existing values, so they do not shift any numbering.
        /// </summary>
        public enum CM_NOTIFY_ACTION : uint
        {
            CM_NOTIFY_ACTION_DEVICEINTERFACEARRIVAL = 0,
            CM_NOTIFY_ACTION_DEVICEINTERFACEREMOVAL,
            CM_NOTIFY_ACTION_DEVICEQUERYREMOVE,
            CM_NOTIFY_ACTION_DEVICEQUERYREMOVEFAILED,
            CM_NOTIFY_ACTION_DEVICEREMOVEPENDING,
            CM_NOTIFY_ACTION_DEVICEREMOVECOMPLETE,
            CM_NOTIFY_ACTION_DEVICECUSTOMEVENT,
            CM_NOTIFY_ACTION_DEVICEINSTANCEENUMERATED,
            CM_NOTIFY_ACTION_DEVICEINSTANCESTARTED,
            CM_NOTIFY_ACTION_DEVICEINSTANCEREMOVED,
            CM_NOTIFY_ACTION_MAX,
            DEVICEINTERFACEARRIVAL = CM_NOTIFY_ACTION_DEVICEINTERFACEARRIVAL,
            DEVICEINTERFACEREMOVAL = CM_NOTIFY_ACTION_DEVICEINTERFACEREMOVAL,
            DEVICEINSTANCESTARTED = CM_NOTIFY_ACTION_DEVICEINSTANCESTARTED,
            DEVICEINSTANCEREMOVED = CM_NOTIFY_ACTION_DEVICEINSTANCEREMOVED,
        };

        /// <summary>
        /// EventData is a raw native pointer to EventDataSize bytes, and the handler has to read it
        /// itself. The uint return value goes back to native code.
        /// </summary>
        public delegate uint CM_NOTIFY_CALLBACK(nint hNotify, nint Context, CM_NOTIFY_ACTION Action, nint EventData, uint EventDataSize);

        /// <summary>
        /// cbSize is expected to hold this struct's byte size: four 4-byte fields plus a 400-byte
        /// union (200 UTF-16 chars) gives 416.
        /// </summary>
        public struct CM_NOTIFY_FILTER
        {
            private const int MAX_DEVICE_ID_LEN = 200;

            public uint cbSize;
            public CM_NOTIFY_FILTER_FLAG Flags;
            public CM_NOTIFY_FILTER_TYPE FilterType;
            public uint Reserved;
            public IdUnion union;

            /// <summary>
            /// All three members start at offset 0, so only one is meaningful at a time, chosen by
            /// FilterType: ClassGuid for DEVICEINTERFACE, hTarget for DEVICEHANDLE, and InstanceId
            /// for DEVICEINSTANCE.
            /// </summary>
            [StructLayout(LayoutKind.Explicit, CharSet = CharSet.Unicode)]
            public struct IdUnion
            {
                [FieldOffset(0)]
                public Guid ClassGuid;
                [FieldOffset(0)]
                public nint hTarget;
                /// <summary>
                /// A fixed buffer needs unsafe code and makes InstanceId the largest member, so it
                /// sets the union's size.
                /// </summary>
                [FieldOffset(0)]
                public unsafe fixed char InstanceId[MAX_DEVICE_ID_LEN];
            }
        }

        [FlagsAttribute]
        public enum CM_NOTIFY_FILTER_FLAG : uint
        {
            ALL_INTERFACE_CLASSES = 0x00000001,
            ALL_DEVICE_INSTANCES = 0x00000002,
            /// <summary>
            /// VALID_FLAGS is the OR of both flags: 0x1 | 0x2 = 0x3.
            /// </summary>
            VALID_FLAGS = 0x00000003
        }

        public enum CM_NOTIFY_FILTER_TYPE : uint
        {
            CM_NOTIFY_FILTER_TYPE_DEVICEINTERFACE = 0,
            CM_NOTIFY_FILTER_TYPE_DEVICEHANDLE,
            CM_NOTIFY_FILTER_TYPE_DEVICEINSTANCE,
            CM_NOTIFY_FILTER_TYPE_MAX,
            DEVICEINTERFACE = CM_NOTIFY_FILTER_TYPE_DEVICEINTERFACE,
            DEVICEHANDLE = CM_NOTIFY_FILTER_TYPE_DEVICEHANDLE,
            DEVICEINSTANCE = CM_NOTIFY_FILTER_TYPE_DEVICEINSTANCE,
        };

        /// <summary>
        /// Most members take implicit values, so inserting one shifts every later code. Some names
        /// repeat a value on purpose: INVALID_DEVNODE and INVALID_DEVINST are both 5, and
        /// NO_SUCH_DEVNODE and NO_SUCH_DEVINST are both 13. Because of this, ToString may print
        /// either name.
        /// </summary>
        public enum CR : uint
        {
            SUCCESS             = 0x00000000,
            DEFAULT             ,
            OUT_OF_MEMORY       ,
            INVALID_POINTER     ,
            INVALID_FLAG        ,
            INVALID_DEVNODE     ,
            INVALID_DEVINST     = 5,
            INVALID_RES_DES     = 6,
            INVALID_LOG_CONF    ,
            INVALID_ARBITRATOR  ,
            INVALID_NODELIST    ,
            DEVNODE_HAS_REQS    ,
            DEVINST_HAS_REQS    = 10,
            INVALID_RESOURCEID  ,
            DLVXD_NOT_FOUND     ,
            NO_SUCH_DEVNODE     ,
            NO_SUCH_DEVINST     = 13,
            NO_MORE_LOG_CONF    ,
            NO_MORE_RES_DES     ,
            ALREADY_SUCH_DEVNODE,
            ALREADY_SUCH_DEVINST= 16,
            INVALID_RANGE_LIST  ,
            INVALID_RANGE       ,
            FAILURE             ,
            NO_SUCH_LOGICAL_DEV ,
            CREATE_BLOCKED      ,
            NOT_SYSTEM_VM       ,
            REMOVE_VETOED       ,
            APM_VETOED          ,
            INVALID_LOAD_TYPE   ,
            BUFFER_SMALL        ,
            NO_ARBITRATOR       ,
            NO_REGISTRY_HANDLE  ,
            REGISTRY_ERROR      ,
            INVALID_DEVICE_ID   ,
            INVALID_DATA        ,
            INVALID_API         ,
            DEVLOADER_NOT_READY ,
            NEED_RESTART        ,
            NO_MORE_HW_PROFILES ,
            DEVICE_NOT_THERE    ,
            NO_SUCH_VALUE       ,
            WRONG_TYPE          ,
            INVALID_PRIORITY    ,
            NOT_DISABLEABLE     ,
            FREE_RESOURCES      ,
            QUERY_VETOED        ,
            CANT_SHARE_IRQ      ,
            NO_DEPENDENT        ,
            SAME_RESOURCES      ,
            NO_SUCH_REGISTRY_KEY,
            INVALID_MACHINENAME ,
            REMOTE_COMM_FAILURE ,
            MACHINE_UNAVAILABLE ,
            NO_CM_SERVICES      ,
            ACCESS_DENIED       ,
            CALL_NOT_IMPLEMENTED,
            INVALID_PROPERTY    ,
            DEVICE_INTERFACE_ACTIVE   ,
            NO_SUCH_DEVICE_INTERFACE  ,
            INVALID_REFERENCE_STRING  ,
            INVALID_CONFLICT_LIST     ,
            INVALID_INDEX             ,
            INVALID_STRUCTURE_SIZE    ,
            NUM_CR_RESULTS            ,
        }
    }
}
