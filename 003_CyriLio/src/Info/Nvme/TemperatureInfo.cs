/*
 * Reads a raw buffer laid out as one STORAGE_TEMPERATURE_DATA_DESCRIPTOR header followed by
 * InfoCount STORAGE_TEMPERATURE_INFO entries. The constructor pins the buffer, marshals the
 * header, then steps forward one entry size at a time, exposing the header and a read-only list of
 * entries.
 */
using System.Runtime.InteropServices;

namespace CyriLio.Info.Nvme;

/// <summary>
/// <see href="https://learn.microsoft.com/en-us/windows/win32/api/winioctl/ns-winioctl-storage_known_device_properties"/>
/// </summary>
public class TemperatureInfo
{
    /// <summary>
    /// <see href="https://learn.microsoft.com/en-us/windows/win32/api/winioctl/ns-winioctl-storage_temperature_info">STORAGE_TEMPERATURE_INFO</see>
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct STORAGE_TEMPERATURE_INFO
    {
        public ushort Index;
        public short Temperature;
        public short OverThreshold;
        public short UnderThreshold;

        /// <summary>
        /// I1 marshals each bool as a single byte rather than the default four-byte Win32 BOOL,
        /// keeping this struct at 16 bytes.
        /// </summary>
        [MarshalAs(UnmanagedType.I1)]
        public bool OverThresholdChangable;

        [MarshalAs(UnmanagedType.I1)]
        public bool UnderThresholdChangable;

        [MarshalAs(UnmanagedType.I1)]
        public bool EventGenerated;

        public byte Reserved0;
        public uint Reserved1;
    }

    /// <summary>
    /// <see href="https://learn.microsoft.com/en-us/windows/win32/api/winioctl/ns-winioctl-storage_temperature_data_descriptor">STORAGE_TEMPERATURE_DATA_DESCRIPTOR</see>
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct STORAGE_TEMPERATURE_DATA_DESCRIPTOR
    {
        public uint Version;
        public uint Size;
        public short CriticalTemperature;
        public short WarningTemperature;
        public ushort InfoCount;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] Reserved0;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public uint[] Reserved1;
    }

    public STORAGE_TEMPERATURE_DATA_DESCRIPTOR StorageTemperatureDataDescriptor { get; }

    public IEnumerable<STORAGE_TEMPERATURE_INFO> StorageTemperatureInfos { get; }

    public unsafe TemperatureInfo(byte[] data)
    {
        // Pinning keeps the garbage collector from moving the array while raw pointers into it are
        // in use; an empty array throws at data[0].
        fixed (byte* ptr = &data[0])
        {
            StorageTemperatureDataDescriptor = (STORAGE_TEMPERATURE_DATA_DESCRIPTOR)Marshal.PtrToStructure((nint)ptr, typeof(STORAGE_TEMPERATURE_DATA_DESCRIPTOR));
            // Entries start right after the header: 4+4+2+2+2 bytes, then Reserved0 at 14..15 and
            // Reserved1 aligned at 16, so SizeOf gives 24.
            var offset = ptr + Marshal.SizeOf(StorageTemperatureDataDescriptor);

            var temps = new List<STORAGE_TEMPERATURE_INFO>();
            // The entry count comes only from the header's InfoCount field.
            for (var i = 0; i < StorageTemperatureDataDescriptor.InfoCount; i++)
            {
                temps.Add((STORAGE_TEMPERATURE_INFO)Marshal.PtrToStructure((nint)offset, typeof(STORAGE_TEMPERATURE_INFO)));
                offset += Marshal.SizeOf(typeof(STORAGE_TEMPERATURE_INFO));
            }

            // AsReadOnly wraps the list so callers cannot add or remove entries.
            StorageTemperatureInfos = temps.AsReadOnly();
        }
    }
}
