/*
 * Cloud record keyed by BlockDevicesDataInfo's declared property names and synchronized one way to
 * the cloud. The explicit base() call is the same default chaining the other records get
 * implicitly.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud, ChangeThrottleText = "00:05:00", ChangeThrottleWhenSeenOnWebText = "00:00:02")]
    public class CloudBlockDevicesInfo : CloudInfoOfDataInfo<BlockDevicesDataInfo>
    {
        public CloudBlockDevicesInfo() : base()
        {
        }
    }
}
