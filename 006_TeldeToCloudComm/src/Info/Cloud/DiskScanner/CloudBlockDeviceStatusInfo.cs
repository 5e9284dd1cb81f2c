/*
 * Cloud record keyed by BlockDeviceStatusDataInfo's declared property names and synchronized one
 * way to the cloud. A parent that is not a CloudInfo becomes null through the 'as' cast, so no
 * ParentCloudObjectId entry is written.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;
using BelviRo.OmniStore;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud, ChangeThrottleText = "00:05:00", ChangeThrottleWhenSeenOnWebText = "00:00:02")]
    public class CloudBlockDeviceStatusInfo : CloudInfoOfDataInfo<BlockDeviceStatusDataInfo>
    {
        public CloudBlockDeviceStatusInfo()
        {
        }

        public CloudBlockDeviceStatusInfo(IStorable parent) : base(parent as CloudInfo)
        {
        }
    }
}
