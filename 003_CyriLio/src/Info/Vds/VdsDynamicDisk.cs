/*
 * Snapshots one disk of a dynamic VDS pack and adds its free extents to the base disk data. These
 * are read through IVdsDisk3, and any failure leaves them null. Clone is shallow, so copies share
 * the arrays.
 */
using CyriLio.Com;
using CyriLio.Extensions;
using System;
using System.Diagnostics;
using System.Runtime.Versioning;

namespace CyriLio.Info.Vds {
    [Serializable]
    [SupportedOSPlatform("windows")]
    [DebuggerDisplay("{ToString()}")]
    public class VdsDynamicDisk : VdsDisk, ICloneable {

        public readonly VdsCom.VDS_DISK_FREE_EXTENT[] DiskFreeExtents;

        public VdsDynamicDisk(VdsCom.IVdsDisk disk) : base(disk) {
            try {
                var disk3 = (VdsCom.IVdsDisk3)disk;

                DiskFreeExtents = disk3.GetFreeExtents(0u);

            }
            catch
            { }
        }

        public override string ToString() {
            return this.DiskProperties2.ToString();
        }
        public object Clone() {
            VdsDynamicDisk copy = (VdsDynamicDisk)this.MemberwiseClone();
            return copy;
        }
    }
}
