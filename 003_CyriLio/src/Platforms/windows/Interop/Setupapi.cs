using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Text;
using CyriLio.Interfaces;

namespace CyriLio;

/// <summary>
/// The device installation calls of setupapi.h (Windows SDK values). The structs read and write
/// themselves to native buffers through IFromNative/IToNative.
/// </summary>
[SupportedOSPlatform("windows")]
public static partial class Setupapi
{
    private const string SetupapiLibrary = "setupapi.dll";

    [Flags]
    public enum DIGCF : uint
    {
        DEFAULT = 0x00000001,
        PRESENT = 0x00000002,
        ALLCLASSES = 0x00000004,
        PROFILE = 0x00000008,
        DEVICEINTERFACE = 0x00000010,
    }

    public enum SPDRP : uint
    {
        DEVICEDESC = 0x00000000,
        HARDWAREID = 0x00000001,
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct SP_DEVINFO_DATA : IFromNative, IToNative
    {
        public uint cbSize;
        public Guid ClassGuid;
        public uint DevInst;
        public nuint Reserved;

        public void FromNative(nint ptr) => this = Marshal.PtrToStructure<SP_DEVINFO_DATA>(ptr);
        public int FromSizeOf() => Marshal.SizeOf<SP_DEVINFO_DATA>();
        public void ToNative(nint ptr) => Marshal.StructureToPtr(this, ptr, false);
        public int ToSizeOf() => Marshal.SizeOf<SP_DEVINFO_DATA>();
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct SP_DEVICE_INTERFACE_DATA : IFromNative, IToNative
    {
        public uint cbSize;
        public Guid InterfaceClassGuid;
        public uint Flags;
        public nuint Reserved;

        public void FromNative(nint ptr) => this = Marshal.PtrToStructure<SP_DEVICE_INTERFACE_DATA>(ptr);
        public int FromSizeOf() => Marshal.SizeOf<SP_DEVICE_INTERFACE_DATA>();
        public void ToNative(nint ptr) => Marshal.StructureToPtr(this, ptr, false);
        public int ToSizeOf() => Marshal.SizeOf<SP_DEVICE_INTERFACE_DATA>();
    }

    /// <summary>
    /// A DWORD cbSize followed by the NUL-terminated device path. The fixed part the API expects in
    /// cbSize is the struct with a one-character path: 8 bytes in a 64-bit process, 6 in a 32-bit
    /// one.
    /// </summary>
    public struct SP_DEVICE_INTERFACE_DETAIL_DATA_W : IFromNative, IToNative
    {
        public uint cbSize;
        public string DevicePath;

        private static int HeaderSize => nint.Size == 8 ? 8 : 6;

        public void FromNative(nint ptr)
        {
            cbSize = (uint)Marshal.ReadInt32(ptr);
            DevicePath = Marshal.PtrToStringUni(ptr + sizeof(uint)) ?? string.Empty;
        }
        public int FromSizeOf() => HeaderSize;
        public void ToNative(nint ptr)
        {
            Marshal.WriteInt32(ptr, (int)cbSize);
            Marshal.WriteInt16(ptr, sizeof(uint), 0);
        }
        public int ToSizeOf() => HeaderSize;
    }

    [DllImport(SetupapiLibrary, SetLastError = true, CharSet = CharSet.Unicode)]
    public static extern nint SetupDiGetClassDevsW(byte[]? ClassGuid, string? Enumerator, nint hwndParent, DIGCF Flags);

    [DllImport(SetupapiLibrary, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetupDiDestroyDeviceInfoList(nint DeviceInfoSet);

    [DllImport(SetupapiLibrary, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetupDiEnumDeviceInfo(nint DeviceInfoSet, uint MemberIndex, nint DeviceInfoData);

    [DllImport(SetupapiLibrary, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetupDiEnumDeviceInterfaces(nint DeviceInfoSet, nint DeviceInfoData, byte[] InterfaceClassGuid, uint MemberIndex, nint DeviceInterfaceData);

    [DllImport(SetupapiLibrary, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetupDiGetDeviceRegistryPropertyW(nint DeviceInfoSet, nint DeviceInfoData, SPDRP Property, out WinNt.REG PropertyRegDataType, nint PropertyBuffer, uint PropertyBufferSize, out uint RequiredSize);

    /// <summary>
    /// DeviceInfoData receives the device of the interface; its cbSize must be set before the call.
    /// </summary>
    [DllImport(SetupapiLibrary, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetupDiGetDeviceInterfaceDetailW(nint DeviceInfoSet, nint DeviceInterfaceData, nint DeviceInterfaceDetailData, uint DeviceInterfaceDetailDataSize, out uint RequiredSize, out SP_DEVINFO_DATA DeviceInfoData);

    [DllImport(SetupapiLibrary, SetLastError = true, CharSet = CharSet.Unicode, EntryPoint = "SetupDiGetDeviceInstanceIdW")]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetupDiGetDeviceInstanceId(nint DeviceInfoSet, ref SP_DEVINFO_DATA DeviceInfoData, StringBuilder? DeviceInstanceId, uint DeviceInstanceIdSize, out uint RequiredSize);
}
