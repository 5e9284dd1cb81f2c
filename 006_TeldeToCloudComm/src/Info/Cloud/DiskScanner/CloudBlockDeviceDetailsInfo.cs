/*
 * Cloud record keyed by BlockDeviceDetailsDataInfo's declared property names, synchronized one way
 * to the cloud with throttles given as text. Its parent constructor records a ParentCloudObjectId
 * only when the parent is a CloudInfo.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;
using BelviRo.OmniStore;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    /// <summary>
    /// Block device details info stored in the cloud.
    /// </summary>
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud, ChangeThrottleText = "00:05:00", ChangeThrottleWhenSeenOnWebText = "00:00:02")]
    public class CloudBlockDeviceDetailsInfo : CloudInfoOfDataInfo<BlockDeviceDetailsDataInfo>
    {
        public CloudBlockDeviceDetailsInfo()
        {
        }

        public CloudBlockDeviceDetailsInfo(IStorable parent) : base(parent as CloudInfo)
        {
        }
    }
}
