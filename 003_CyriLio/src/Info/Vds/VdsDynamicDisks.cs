/*
 * Groups every disk of a dynamic VDS pack with the pack's properties and a VdsVolume for each of
 * its volumes. ToString joins the disks' descriptions with commas.
 */
using CyriLio;
using CyriLio.Com;
using CyriLio.Extensions;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.Versioning;

namespace CyriLio.Info.Vds
{
    [Serializable]
    [SupportedOSPlatform("windows")]
    [DebuggerDisplay("{ToString()}")]
    public class VdsDynamicDisks : ICloneable
    {
        public VdsVolume[] DynamicVolumes { get; private set; }
        public IEnumerable<VdsDynamicDisk> Disks { get; private set; }
        public readonly VdsCom.VDS_PACK_PROP PackProperties;

        public VdsDynamicDisks(VdsCom.IVdsPack dynamicPack)
        {
            // ToArray runs the enumeration once here, so later reads of Disks do not query the
            // pack again.
            this.Disks = dynamicPack.EnumDisks().Select(d => new VdsDynamicDisk(d)).ToArray();
            this.PackProperties = dynamicPack.GetProperties();

            this.DynamicVolumes = dynamicPack.EnumVolumes()
                    .Select(volume => new VdsVolume(volume))
                    .ToArray();

        }
        public override string ToString()
        {
            return string.Join(", ", this.Disks.Select(d => d.ToString()).ToArray());
        }
        public object Clone()
        {
            // Disks are cloned one by one, but DynamicVolumes stays the same array in the copy.
            VdsDynamicDisks copy = (VdsDynamicDisks)this.MemberwiseClone();
            if (Disks != null)
            {
                copy.Disks = Disks.Select(d => (VdsDynamicDisk)d.Clone()).ToArray();
            }
            return copy;
        }
    }
}
