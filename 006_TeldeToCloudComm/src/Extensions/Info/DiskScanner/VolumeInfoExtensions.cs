using System;
using System.Linq;
using TeldeTo.Cloud.Comm.Info.DiskScanner;

namespace TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner
{
    public static class VolumeInfoExtensions
    {
        /// <summary>
        ///     GetHumanMountPoints() - Get the mount points from a volume info.
        ///     On Windows systems, this will fall back to the volume GUID path, if no mount points are specified.
        /// </summary>
        /// <param name="volumeInfo">The volume info from which to extract the mount points.</param>
        /// <returns>An array of human-readable mount points.</returns>
        public static string[] GetHumanMountPoints(this VolumeInfo volumeInfo)
        {
            var retMountPoints = volumeInfo.MountPoints;
            // The GUID path is only used when the volume has no mount points at all. Otherwise the
            // MountPoints array is returned as it is, not a copy.
            if (!retMountPoints.Any() &&
                OperatingSystem.IsWindows())
            {
                if (volumeInfo.WindowsSpecific?.VolumeGuidPath != null)
                {
                    // The result then holds exactly one entry, the volume GUID path.
                    retMountPoints = [volumeInfo.WindowsSpecific?.VolumeGuidPath];
                }
            }
            return retMountPoints;
        }
    }
}
