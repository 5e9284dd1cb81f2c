/*
 * Cloud record keyed by ControllersDataInfo's declared property names and synchronized one way to
 * the cloud. It sets ChangeThrottleWhenSeenOnWebText to "00:00:00" where the block-device records
 * use "00:00:02".
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud, ChangeThrottleText = "00:05:00", ChangeThrottleWhenSeenOnWebText = "00:00:00")]
    public class CloudControllersInfo : CloudInfoOfDataInfo<ControllersDataInfo>
    {
        public CloudControllersInfo()
        {
        }
    }
}
