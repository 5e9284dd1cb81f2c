using TeldeTo.Cloud.ClientLibrary.Extensions;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner;

/// <summary>
/// The cloud-synchronized metrics record of a block device; the cloud object id of this child
/// identifies the device's metrics.
/// </summary>
public class MetricsInfo : CloudStorableChildInfo<BlockDeviceInfo>
{
    /// <inheritdoc />
    protected override string PersistentKey => GetType().GetPartialAssemblyQualifiedName()!;
}
