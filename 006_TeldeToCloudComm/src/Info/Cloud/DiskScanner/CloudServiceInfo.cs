/*
 * Like the CloudServiceInfo in the parent namespace, its entries start as nulls for
 * ServiceDataInfo's declared properties and go one way to the cloud. No throttle settings are
 * given.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner
{
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud)]
    public class CloudServiceInfo : CloudInfoOfDataInfo<ServiceDataInfo>
    {
        public CloudServiceInfo()
        {
        }
    }
}
