namespace TeldeTo.Cloud.Comm.Info.DiskScanner;

/// <summary>
/// Represents information about a disk controller; (f.e., SATA, NVMe, SCSI, etc.).
/// </summary>
public class ControllerInfo : StorableParentInfo
{
    /// <inheritdoc />
    public required string Id { get; init; }

    /// <summary>
    /// Gets or sets the name of the controller.
    /// </summary>
    public required string Name { get; init; }

    /// <summary>
    /// Gets a value indicating whether the controller is currently measuring performance.
    /// </summary>
    public bool IsMeasuringPerformance => false;

    /// <inheritdoc />
    protected override string PersistentKey => Id;
}
