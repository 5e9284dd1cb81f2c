/*
 * Cloud record keyed by BlockDeviceDataInfo's declared property names. It is synchronized one way
 * to the cloud with the same throttle text as CloudBlockDeviceDetailsInfo.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud, ChangeThrottleText = "00:05:00", ChangeThrottleWhenSeenOnWebText = "00:00:02")]
    public class CloudBlockDeviceInfo : CloudInfoOfDataInfo<BlockDeviceDataInfo>
    {
        public CloudBlockDeviceInfo()
        {
        }
    }
}
