/*
 * Cloud record whose entries start null for SettingsDataInfo's declared properties. It is
 * synchronized one way to the cloud with the same throttle text as CloudControllersInfo.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    /// <summary>
    /// Server-only settings that we want to display in the cloud.
    /// </summary>
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud, ChangeThrottleText = "00:05:00", ChangeThrottleWhenSeenOnWebText = "00:00:00")]
    public class CloudSettingsInfo : CloudInfoOfDataInfo<SettingsDataInfo>
    {
        public CloudSettingsInfo()
        {
        }
    }
}
