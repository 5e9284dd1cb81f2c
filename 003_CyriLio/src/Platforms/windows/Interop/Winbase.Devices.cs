using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio;

/// <summary>
/// The handle constant and the device number of winbase.h/winioctl.h that the device helpers use.
/// </summary>
public static partial class Winbase
{
    public static readonly nint INVALID_HANDLE_VALUE = -1;

    /// <summary>
    /// The output of IOCTL_STORAGE_GET_DEVICE_NUMBER. PartitionNumber is 0 for a whole disk and
    /// 0xFFFFFFFF for a device that cannot be partitioned.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct STORAGE_DEVICE_NUMBER
    {
        public uint DeviceType;
        public uint DeviceNumber;
        public uint PartitionNumber;
    }
}
