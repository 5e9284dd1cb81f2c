
using Serilog;

using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges;

namespace TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;

public static class BlockDeviceCheckInfoExtensions
{
    private static readonly ILogger _logger = Log.ForContext(typeof(BlockDeviceCheckInfoExtensions));

    /// <summary>
    /// Returns true if the disk has bad sectors.
    /// </summary>
    public static bool IsUnhealthy(this BlockDeviceCheckInfo info)
    {
        // Any unreadable range, even a single LBA, marks the whole device unhealthy; ranges never
        // checked do not count.
        return info.Ranges.OfCondition(BlockDeviceRange.Conditions.Unreadable).Size > 0;
    }

    /// <summary>
    /// Returns the ratio of readable LBAs to all LBAs of the device.
    /// </summary>
    public static float HealthyRatio(
        this BlockDeviceCheckInfo info,
        BlockDeviceInfo blockDeviceInfo,
        DeviceIdInfo deviceIdInfo)
    {
        // Zero sizes would give a zero or undefined total, so the device is reported fully healthy
        // rather than dividing.
        if (blockDeviceInfo.LogicalBlockSize == 0 || deviceIdInfo.Size == 0)
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has no valid logical block size or device size.", blockDeviceInfo.Id);
            return 1.0f; // Assume healthy if we don't have valid size info
        }

        // This is all in # of LBAs
        long good = info.Ranges.OfCondition(BlockDeviceRange.Conditions.Readable).Size;
        // The total rounds up, so a partial trailing block counts as one LBA; for example 1000
        // bytes over 512-byte blocks gives 2.
        double total = Math.Ceiling((double)deviceIdInfo.Size / blockDeviceInfo.LogicalBlockSize);

        // Kept as a guard; the zero checks above already make the total at least 1 unless the size
        // is negative.
        if (total <= 0)
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has no valid total sector count.", blockDeviceInfo.Id);
            return 0; // No valid sectors, treat as completely unhealthy
        }

        // Must clamp between 0.0 and 1.0 since the ranges are floored.
        var result = good / total;

        // NaN or infinity is reported as 0, the unhealthy end, unlike the size guard which reports
        // 1.
        if (!double.IsFinite(result))
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has an invalid healthy ratio: {Ratio}.", blockDeviceInfo.Id, result);
            return 0.0f;
        }

        if (result < 0)
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has an invalid healthy ratio: {Ratio}.", blockDeviceInfo.Id, result);
            return 0.0f;
        }
        else if (result > 1)
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has an invalid healthy ratio: {Ratio}.", blockDeviceInfo.Id, result);
            return 1.0f;
        }
         else
        {
            return (float)result;
        }
    }

    /// <summary>
    /// Returns the share of LBAs whose condition is anything other than NeverChecked, clamped to
    /// [0, 1]; zero sizes give 0 rather than the 1 that HealthyRatio gives.
    /// </summary>
    public static float CheckedRatio(
        this BlockDeviceCheckInfo info,
        BlockDeviceInfo blockDeviceInfo,
        DeviceIdInfo deviceIdInfo)
    {
        if (blockDeviceInfo.LogicalBlockSize == 0 || deviceIdInfo.Size == 0)
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has no valid logical block size or device size.", blockDeviceInfo.Id);
            return 0f; // Assume nothing checked if we don't have valid size info
        }

        // This is all in # of LBAs
        var checkedRanges = info.Ranges.CloneMe();
        // The clone keeps info.Ranges unchanged; removing the never-checked part leaves every
        // range that has been checked, readable or not.
        checkedRanges.Difference(checkedRanges.OfCondition(BlockDeviceRange.Conditions.NeverChecked));

        long checkedLbas = checkedRanges.Size;
        // Same rounded-up LBA total as HealthyRatio, so the two ratios share a denominator.
        double total = Math.Ceiling((double)deviceIdInfo.Size / blockDeviceInfo.LogicalBlockSize);

        if (total <= 0)
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has no valid total sector count.", blockDeviceInfo.Id);
            return 0; // No valid sectors, treat as nothing checked
        }

        // Must clamp between 0.0 and 1.0 since the ranges are floored.
        var result = checkedLbas / total;

        if (!double.IsFinite(result))
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has an invalid checked ratio: {Ratio}.", blockDeviceInfo.Id, result);
            return 0.0f;
        }
        else if (result < 0)
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has an invalid checked ratio: {Ratio}.", blockDeviceInfo.Id, result);
            return 0.0f;
        }
        else if (result > 1)
        {
            _logger.Warning("BlockDeviceCheckInfo ({Id}) has an invalid checked ratio: {Ratio}.", blockDeviceInfo.Id, result);
            return 1.0f;
        }
        else
        {
            return (float)result;
        }
    }

    /// <summary>
    /// Return the time the sector was last seen as readable.
    /// If never checked, returns <see cref="DateTime.MaxValue"/>.
    /// </summary>
    /// <param name="info"></param>
    /// <returns></returns>
    public static DateTime OldestReadableUtc(this BlockDeviceCheckInfo info)
    {
        // Only readable ranges are looked at; unreadable ones never set the oldest time.
        var readableRanges = info.Ranges.OfCondition(BlockDeviceRange.Conditions.Readable);

        if (readableRanges.Values.Length == 0) // Empty ranges imply never checked
        {
            return DateTime.MaxValue;
        }

        // Ranges without a CheckedDate count as MaxValue, so the result is MaxValue only when no
        // readable range has a date.
        return readableRanges.Values.Min(r => r.CheckedDate ?? DateTime.MaxValue);
    }
}
