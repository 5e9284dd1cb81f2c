/*
 * Declares cloud-side records carrying NVMe and SMART health data, each marked for one-way
 * synchronization to the cloud with the same five-minute and two-second change throttles; unlike
 * the volume record, neither sets a synchronization type.
 */
namespace TeldeTo.Cloud.Comm.Info.Cloud.DiskScanner.OnDeviceHealth;

using DataInfo.DiskScanner.OnDeviceHealth;

using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

[CloudSynchronizationRule(
	SynchronizationDirection = ClientLibrary.Service.StoreSynchronization.SynchronizationDirections.OneWayToCloud,
	ChangeThrottleText = "00:05:00",
	ChangeThrottleWhenSeenOnWebText = "00:00:02")]
public class CloudNvmeHealthInfo : CloudInfoOfDataInfo<NvmeHealthDataInfo>
{
	public CloudNvmeHealthInfo() { }
	/// <summary>
	/// As in the SMART record below, a parent that is not a CloudInfo reaches the base constructor
	/// as null.
	/// </summary>
	public CloudNvmeHealthInfo(IStorable parent) : base(parent as CloudInfo) { }
}

[CloudSynchronizationRule(
	SynchronizationDirection = ClientLibrary.Service.StoreSynchronization.SynchronizationDirections.OneWayToCloud,
	ChangeThrottleText = "00:05:00",
	ChangeThrottleWhenSeenOnWebText = "00:00:02")]
public class CloudSmartHealthInfo : CloudInfoOfDataInfo<SmartHealthDataInfo>
{
	public CloudSmartHealthInfo() { }
	public CloudSmartHealthInfo(IStorable parent) : base(parent as CloudInfo) { }
}
