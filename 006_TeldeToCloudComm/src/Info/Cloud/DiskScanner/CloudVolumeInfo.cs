/*
 * Declares the cloud-side record carrying a VolumeDataInfo, marked for automatic one-way
 * synchronization to the cloud, with a five-minute change throttle, or two seconds when seen on
 * the web.
 */
namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner;

using DataInfo.DiskScanner;

using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

/// <summary>
/// Represents synchronization status info for VolumeInfo.
/// </summary>
[CloudSynchronizationRule(
	SynchronizationDirection = ClientLibrary.Service.StoreSynchronization.SynchronizationDirections.OneWayToCloud,
	SynchronizationType = ClientLibrary.Service.StoreSynchronization.SynchronizationTypes.Auto,
	ChangeThrottleText = "00:05:00",
	ChangeThrottleWhenSeenOnWebText = "00:00:02")]
public class CloudVolumeInfo : CloudInfoOfDataInfo<VolumeDataInfo>
{
	public CloudVolumeInfo() { }
	/// <summary>
	/// The as cast passes null to the base constructor when parent is not a CloudInfo.
	/// </summary>
	public CloudVolumeInfo(IStorable parent) : base(parent as CloudInfo) { }
}
