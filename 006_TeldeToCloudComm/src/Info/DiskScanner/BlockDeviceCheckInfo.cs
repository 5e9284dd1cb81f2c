using Newtonsoft.Json;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner;

/// <summary>
/// The check result of a block device: the condition of each LBA range, kept as a cloud-synchronized
/// child of its <see cref="BlockDeviceInfo"/>.
/// </summary>
public class BlockDeviceCheckInfo : CloudStorableChildInfo<BlockDeviceInfo>
{
    /// <summary>
    /// Serialized directly, so deserialization fills the instance the constructor listens to.
    /// </summary>
    [JsonProperty]
    private BlockDeviceRanges _ranges = new();

    /// <summary>
    /// Gets the checked ranges of the block device and their conditions.
    /// </summary>
    [JsonIgnore]
    public BlockDeviceRanges Ranges => _ranges;

    public BlockDeviceCheckInfo()
    {
        // Changes to the ranges are changes of this check info.
        BlockDeviceRanges.OnChanged.AttachListener(this, Ranges, _ => OnChanged());
    }

    /// <inheritdoc />
    protected override string PersistentKey => GetType().GetPartialAssemblyQualifiedName()!;
}
