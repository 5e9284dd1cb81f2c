/*
 * Base for VDS disk snapshots. It reads a disk's properties and extents once at construction and
 * keeps the live COM disk for later operations. That COM reference is not serialized, so a
 * deserialized instance keeps its data, but SetSANMode, SetReadOnly and ConvertStyle then throw
 * InvalidOperationException.
 */
using CyriLio;
using CyriLio.Com;
using CyriLio.Extensions;
using System;
using System.Runtime.Versioning;

namespace CyriLio.Info.Vds
{
    [Serializable]
    [SupportedOSPlatform("windows")]
    public abstract class VdsDisk
    {
        /// <summary>
        /// Flag passed to SetFlags and ClearFlags to toggle read-only.
        /// </summary>
        private const int VDS_DF_READ_ONLY = 0x40;

        public readonly VdsCom.VDS_DISK_PROP2 DiskProperties2;
        public readonly VdsCom.VDS_DISK_EXTENT[] DiskExtents;
        [NonSerialized]
        private VdsCom.IVdsDisk _disk;

        /// <summary>
        /// A disk counts as removable if it reports no media or a removable media type.
        /// </summary>
        public bool IsRemovable =>
            this.DiskProperties2.Status == VdsCom.VDS_DISK_STATUS.VDS_DS_NO_MEDIA ||
            this.DiskProperties2.dwMediaType == Winioctl.STORAGE_MEDIA_TYPE.RemovableMedia;

        public bool IsFixedHardDisk =>
            !this.IsRemovable && this.DiskProperties2.dwDeviceType == Winioctl.FILE_DEVICE.DISK;

        /// <summary>
        /// Parses the number after the PhysicalDrive prefix, so a name ending in PhysicalDrive3
        /// gives 3. A null name, another prefix or a non-numeric tail gives -1.
        /// </summary>
        public int DiskIndex
        {
            get
            {
                string name = this.DiskProperties2.pwszName;
                if (name == null)
                    return -1;
                string key = @"\\?\PhysicalDrive";
                if (!name.StartsWith(key))
                    return -1;
                if (!int.TryParse(name.Substring(key.Length), out int i))
                    return -1;
                return i;
            }
        }

        protected VdsDisk(VdsCom.IVdsDisk disk)
        {
            this._disk = disk;
            // The extended properties are tried first. If the cast or call fails, the older
            // property set is copied across field by field.
            try
            {
                var disk3 = (VdsCom.IVdsDisk3)disk;
                this.DiskProperties2 = disk3.GetProperties2();
            }
            catch
            {
                var props = disk.GetProperties();
                this.DiskProperties2.BusType = props.BusType;
                this.DiskProperties2.dwDeviceType = props.dwDeviceType;
                this.DiskProperties2.dwMediaType = props.dwMediaType;
                this.DiskProperties2.dwSignature = props.dwSignature;
                this.DiskProperties2.health = props.health;
                this.DiskProperties2.Id = props.Id;
                // The older set has no offline reason or location path, so these get "none" and
                // null.
                this.DiskProperties2.OfflineReason = VdsCom.VDS_DISK_OFFLINE_REASON.VDSDiskOfflineReasonNone;
                this.DiskProperties2.PartitionStyle = props.PartitionStyle;
                this.DiskProperties2.pwszAdaptorName = props.pwszAdaptorName;
                this.DiskProperties2.pwszDevicePath = props.pwszDevicePath;
                this.DiskProperties2.pwszDiskAddress = props.pwszDiskAddress;
                this.DiskProperties2.pwszFriendlyName = props.pwszFriendlyName;
                this.DiskProperties2.pwszLocationPath = null;
                this.DiskProperties2.pwszName = props.pwszName;
                this.DiskProperties2.ReserveMode = props.ReserveMode;
                this.DiskProperties2.Status = props.Status;
                this.DiskProperties2.ulBytesPerSector = props.ulBytesPerSector;
                this.DiskProperties2.ulFlags = props.ulFlags;
                this.DiskProperties2.ullSize = props.ullSize;
                this.DiskProperties2.ulSectorsPerTrack = props.ulSectorsPerTrack;
                this.DiskProperties2.ulTracksPerCylinder = props.ulTracksPerCylinder;

            }
            // Extents are read after either branch, and an exception here is not caught.
            this.DiskExtents = disk.GetExtents();
        }

        /// <summary>
        /// Returns a one-element array that names this disk by Id, with the free extent's size. The
        /// extent's offset is not carried over.
        /// </summary>
        public VdsCom.VDS_INPUT_DISK[] ToInputDisks(VdsCom.VDS_DISK_FREE_EXTENT diskFreeExtent)
        {
            VdsCom.VDS_INPUT_DISK inputDisk = new VdsCom.VDS_INPUT_DISK()
            {
                diskId = this.DiskProperties2.Id,
                ullSize = diskFreeExtent.ullSize,
            };
            return new VdsCom.VDS_INPUT_DISK[] { inputDisk };
        }

        public void SetSANMode(bool online)
        {
            if (this._disk == null)
                throw new InvalidOperationException("Disk == null (cannot perform functions on serialized disk).");
            // Online and Offline are tried first. If that cast or call fails, it falls back to
            // SetSANMode, whose own exceptions propagate.
            try
            {
                var disk = (VdsCom.IVdsDiskOnline)this._disk;
                if (online)
                    disk.Online();
                else
                    disk.Offline();
            }
            catch
            {
                var disk = (VdsCom.IVdsDisk2)this._disk;
                disk.SetSANMode(online);
            }
        }

        public void SetReadOnly(bool readOnly)
        {
            if (this._disk == null)
                throw new InvalidOperationException("Disk == null (cannot perform functions on serialized disk).");

            if (readOnly)
            {
                this._disk.SetFlags(VDS_DF_READ_ONLY);
            }
            else
            {
                this._disk.ClearFlags(VDS_DF_READ_ONLY);
            }
        }

        public void ConvertStyle(VdsCom.VDS_PARTITION_STYLE newStyle)
        {
            if (this._disk == null)
                throw new InvalidOperationException("Disk == null (cannot perform functions on serialized disk).");

            this._disk.ConvertStyle(newStyle);
        }
    }
}
