/*
 * Snapshots a VDS disk with only the base disk data and no pack information. ToString shows its
 * extended properties.
 */
using CyriLio;
using CyriLio.Com;
using System;
using System.Diagnostics;
using System.Runtime.Versioning;


namespace CyriLio.Info.Vds
{
    [Serializable]
    [SupportedOSPlatform("windows")]
    [DebuggerDisplay("{ToString()}")]
    public class VdsUnallocatedDisk : VdsDisk
    {
        public VdsUnallocatedDisk(VdsCom.IVdsDisk disk) : base(disk)
        {
        }

        public override string ToString()
        {
            return this.DiskProperties2.ToString();
        }
    }
}
