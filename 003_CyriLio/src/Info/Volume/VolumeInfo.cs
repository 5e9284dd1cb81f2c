/*
 * Describes a volume by root path, label, serial number, maximum component length, flags and file
 * system, with VolumeSize holding its byte counts. Each read of Size queries free space again when
 * a root path is set. On failure it logs a warning and returns the last stored size, which is
 * zeros if none was ever stored. Because VolumeInfo is a struct, the refreshed size is stored only
 * in the copy whose getter ran.
 */
using BelviRo;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.Marshalling;
using System.Runtime.Versioning;

namespace CyriLio.Info.Volume {
    
    [SupportedOSPlatform("windows")]
    [DebuggerDisplay("{ToString()}")]
    public struct VolumeInfo
    {
        public string RootPathName;
        public string VolumeName;
        public uint VolumeSerialNumber;
        public uint MaximumComponentLength;
        public WinNt.FILE_FLAGS FileFlags;
        public string FileSystem;

        private VolumeSize _size;
        public VolumeSize Size {
            get
            {
                if (RootPathName != null)
                    UpdateSize();
                return _size;
            }
        }

        private bool UpdateSize()
        {
            VolumeSize size = new VolumeSize();

            ulong dummy;            
            // The outputs fill free bytes available to the caller and then total bytes; the third
            // output, total free bytes, is discarded.
            if (false == Kernel32.GetDiskFreeSpaceEx(RootPathName, out size.TotalFreeBytesAvailable,
                out size.TotalNumberOfBytesAvailable, out dummy))
            {
                Trace.TraceWarning("Error updating size for volume. " + new Win32Exception(Marshal.GetLastWin32Error()).ToString());
                return false;
            }
            
            _size = size;
            return true;
        }

        public override string ToString()
        {
            // Null fields are shown as [NULL], so this never throws on a partly filled value.
            return string.Format("Volume {0} [{1}, {2}]", RootPathName ?? "[NULL]", VolumeName ?? "[NULL]", FileSystem ?? "[NULL]");
        }
    }
    [Serializable]
    [SupportedOSPlatform("windows")]
    [DebuggerDisplay("{ToString()}")]
    public struct VolumeSize
    {
        public ulong TotalNumberOfBytesAvailable;
        public ulong TotalFreeBytesAvailable;
        public override string ToString()
        {
            // Formats as free / total using human-readable sizes.
            return BelviRo.Str.ToHumanSize(TotalFreeBytesAvailable) + " / " + BelviRo.Str.ToHumanSize(TotalNumberOfBytesAvailable);
        }
    }
}
