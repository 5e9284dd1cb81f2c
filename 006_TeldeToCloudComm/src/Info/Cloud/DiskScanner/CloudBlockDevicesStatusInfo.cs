/*
 * Cloud record keyed by BlockDevicesStatusDataInfo's declared property names. Among the
 * block-device records, it alone sets ChangeThrottleText to "00:01:00" instead of "00:05:00".
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud, ChangeThrottleText = "00:01:00", ChangeThrottleWhenSeenOnWebText = "00:00:02")]
    public class CloudBlockDevicesStatusInfo : CloudInfoOfDataInfo<BlockDevicesStatusDataInfo>
    {
        public CloudBlockDevicesStatusInfo()
        {
        }
    }
}
