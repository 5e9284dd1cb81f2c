/*
 * Cloud record whose entries start as nulls named after ServiceDataInfo's declared properties. It
 * is marked for one-way synchronization to the cloud, with no throttle settings given.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeTo.Cloud.Comm.DataInfo;

namespace TeldeTo.Cloud.Comm.Info.Cloud
{
    [CloudSynchronizationRule(SynchronizationDirection = SynchronizationDirections.OneWayToCloud)]
    public class CloudServiceInfo : CloudInfoOfDataInfo<ServiceDataInfo>
    {
        public CloudServiceInfo()
        {
        }
    }
}
