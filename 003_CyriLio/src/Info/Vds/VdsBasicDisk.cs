/*
 * Snapshots one disk of a basic VDS pack: the disk's properties, the pack's properties, free
 * extents and a VdsVolume for each volume in the pack. Clone copies the fields and clones each
 * volume separately.
 */
using CyriLio;
using CyriLio.Com;
using CyriLio.Extensions;
using System;
using System.Diagnostics;
using System.Linq;
using System.Runtime.Versioning;

namespace CyriLio.Info.Vds
{
    [Serializable]
    [SupportedOSPlatform("windows")]
    [DebuggerDisplay("{ToString()}")]
    public class VdsBasicDisk : VdsDisk, ICloneable
    {
        public VdsVolume[] BasicVolumes { get; private set; }
        public readonly VdsCom.VDS_PACK_PROP PackProperties;
        public readonly VdsCom.VDS_DISK_FREE_EXTENT[] DiskFreeExtents;

        /// <summary>
        /// Uses the pack's first disk, so First throws if the pack has no disks.
        /// </summary>
        public VdsBasicDisk(VdsCom.IVdsPack basicPack)
            : this(basicPack, basicPack.EnumDisks().First())
        {
        }

        public VdsBasicDisk(VdsCom.IVdsPack basicPack, VdsCom.IVdsDisk disk) : base(disk)
        {

            PackProperties = basicPack.GetProperties();
            try
            {
                // Free extents come from the pack's first disk. A failed cast or call is swallowed
                // and leaves DiskFreeExtents null.
                var disk3 = (VdsCom.IVdsDisk3)basicPack.EnumDisks().First();
                DiskFreeExtents = disk3.GetFreeExtents(0u);
            }
            catch
            { }
            this.BasicVolumes = basicPack.EnumVolumes()
                .Select(volume => new VdsVolume(volume))
                .ToArray();
        }

        public override string ToString()
        {
            return this.DiskProperties2.ToString();
        }
        public object Clone()
        {
            // The shallow copy shares the DiskFreeExtents and DiskExtents arrays with the
            // original, and only the volumes are copied anew.
            VdsBasicDisk copy = (VdsBasicDisk)this.MemberwiseClone();
            if (this.BasicVolumes != null)
            {
                copy.BasicVolumes = this.BasicVolumes.Select(V => (VdsVolume)V.Clone()).ToArray();
            }
            return copy;
        }
    }
}
