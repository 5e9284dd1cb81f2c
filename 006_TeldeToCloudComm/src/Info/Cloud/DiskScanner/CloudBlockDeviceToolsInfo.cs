/*
 * Cloud record keyed by BlockDeviceToolsDataInfo's declared property names and synchronized one
 * way to the cloud. Its parent constructor hands the storable straight to the base, which performs
 * the CloudInfo cast itself.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud, ChangeThrottleText = "00:05:00", ChangeThrottleWhenSeenOnWebText = "00:00:02")]
    public class CloudBlockDeviceToolsInfo : CloudInfoOfDataInfo<BlockDeviceToolsDataInfo>
    {
        public CloudBlockDeviceToolsInfo()
        { 
        }

        public CloudBlockDeviceToolsInfo(BelviRo.OmniStore.IStorable parent) : base(parent)
        { 
        }
    }
}
