using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using TeldeTo.Cloud.Comm.Extensions;
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges;

/// <summary>
/// This structure represents a range of bytes on a block device.
/// </summary>
[JsonObject(MemberSerialization.OptIn)]
[DebuggerDisplay("{ToString()}")]
public class BlockDeviceRange : IEquatable<BlockDeviceRange>, ICloneable
{
    /// <summary>
    /// The scanning states 3 to 5 mark work in progress. The other states record results.
    /// </summary>
    public enum Conditions
    {
        NeverChecked = 0, // This range was never checked
        Readable = 1, // This range is readable
        ToScan = 2, // This range should be scanned
        CurrentlyScanningToScan = 3, // We're working on this range (ToScan => Scanning)
        CurrentlyScanningNonCoalesced = 4, // Equivalent to 3 but the range is smaller than coalescing block size
        CurrentlyScanningScanned = 5, // Equivalent to 4 but we already checked the range in its non-coalesced form
        Unreadable = 6, // This range is unreadable (bad sectors, bad clusters, etc.)
        Recovered = 7 // This range was unreadable, but we managed to recover it
    }

    [JsonProperty]
    public Conditions Condition { get; init; }
    [JsonProperty]
    public long Offset { get; init; }
    [JsonProperty]
    public long Length { get; init; }
    [JsonProperty]
    public int ReadRetryCount { get; init; } = 0;
    /// <summary>
    /// Ranges whose CheckedDate values are more than one hour apart, or where either date is null,
    /// are never merged.
    /// </summary>
    const int CheckedDateMaxDiffOnCombinationH = 1; // Max diff in hours between CheckedDate when combining adjacent ranges
    [JsonProperty]
    public DateTime? CheckedDate { get; init; } 
    /// <summary>
    /// This is serialized for display only. It has no setter and is not a constructor parameter, so
    /// it is ignored when deserializing.
    /// </summary>
    [JsonProperty]
    public string? CheckedDateText => CheckedDate?.ToLocalStringWithTzUtc();
    /// <summary>
    /// This is an inclusive end. A range with offset 100 and length 10 ends at 109, and a
    /// zero-length range ends before its offset.
    /// </summary>
    public long OffsetEnd => Offset + Length - 1;

    [JsonConstructor]
    public BlockDeviceRange(long offset, long length, Conditions condition = Conditions.NeverChecked, int readRetryCount = 0, DateTime? checkedDate = null)
    {
        if (length < 0)
        {
            throw new ArgumentOutOfRangeException(nameof(length), "Length can't be less than 0.");
        }
        if (offset < 0)
        {
            throw new ArgumentOutOfRangeException(nameof(offset), "Offset can't be negative.");
        }
        // This guard keeps Offset + Length within range, so OffsetEnd and OffsetEnd + 1 cannot
        // overflow.
        if (offset > long.MaxValue - length)
        {
            throw new ArgumentOutOfRangeException(nameof(length), "Offset + length would overflow.");
        }
        
        Offset = offset;
        Length = length;
        Condition = condition;
        ReadRetryCount = readRetryCount;
        CheckedDate = checkedDate;
    }
    public bool IsAdjacent(BlockDeviceRange other)
    {
        // Both ranges are inclusive, so 0:9 is adjacent to 10:19.
        return OffsetEnd + 1 == other.Offset || other.OffsetEnd + 1 == Offset;
    }
    public bool Overlaps(BlockDeviceRange other)
    {
        return OffsetEnd >= other.Offset && other.OffsetEnd >= Offset;
    }
    /// <summary>
    /// Returns the parts of o1 not covered by o2, each keeping o1's condition, retry count and
    /// date. The result has zero, one or two ranges. For example, 0:99 minus 40:59 gives 0:39 and
    /// 60:99.
    /// </summary>
    public static IList<BlockDeviceRange> operator -(BlockDeviceRange o1, BlockDeviceRange o2)
    {
        // This function structure is intentionally stupid to simplify debugging.
        if (o1.OffsetEnd < o2.Offset || o2.OffsetEnd < o1.Offset)
        {
            // No overlap between o1 and o2.
            // [----o1----] [----o2----]
            var newRange = o1.CloneMe();
            return new List<BlockDeviceRange>() { newRange };
        }
        else if (o1.OffsetEnd >= o2.Offset && o1.OffsetEnd < o2.OffsetEnd && o1.Offset < o2.Offset)
        {
            // Overlap at the end of o1.
            // [----o1-[--o2--]-] 
            var newRange = new BlockDeviceRange(o1.Offset, o2.Offset - o1.Offset, o1.Condition, o1.ReadRetryCount, o1.CheckedDate);
            return new List<BlockDeviceRange>() { newRange };
        }
        else if (o2.OffsetEnd >= o1.Offset && o2.OffsetEnd < o1.OffsetEnd && o2.Offset < o1.Offset)
        {
            // Overlap at the beginning of o1.
            // [-[--o2--]-o1----]
            var newRange = new BlockDeviceRange(o2.OffsetEnd + 1, o1.OffsetEnd - o2.OffsetEnd, o1.Condition, o1.ReadRetryCount, o1.CheckedDate);
            return new List<BlockDeviceRange>() { newRange };
        }
        else if (o2.Offset <= o1.Offset && o2.OffsetEnd >= o1.OffsetEnd)
        {
            // o1 fully contained in o2
            // [--[---o1---]--]
            return new List<BlockDeviceRange>();
        }
        else if (o1.Offset <= o2.Offset && o1.OffsetEnd >= o2.OffsetEnd)
        {
            // o2 is a subset of o1
            // [----[--o2--]----]
            var leftLength = o2.Offset - o1.Offset;
            var rightLength = o1.OffsetEnd - o2.OffsetEnd;

            if (leftLength == 0)
            {
                var newRange = new BlockDeviceRange(o2.OffsetEnd + 1, rightLength, o1.Condition, o1.ReadRetryCount, o1.CheckedDate);
                return new List<BlockDeviceRange>() { newRange };
            }
            else if (rightLength == 0)
            {
                var newRange = new BlockDeviceRange(o1.Offset, leftLength, o1.Condition, o1.ReadRetryCount, o1.CheckedDate);
                return new List<BlockDeviceRange>() { newRange };
            }
            else
            {
                var leftRange = new BlockDeviceRange(o1.Offset, leftLength, o1.Condition, o1.ReadRetryCount, o1.CheckedDate);
                var rightRange = new BlockDeviceRange(o2.OffsetEnd + 1, rightLength, o1.Condition, o1.ReadRetryCount, o1.CheckedDate);
                return new List<BlockDeviceRange>() { leftRange, rightRange };
            }
        }

        throw new InvalidOperationException("Can't subtract 2 ranges.");
    }
    /// <summary>
    /// Merges two ranges that overlap or touch into one range that takes o1's condition and the
    /// earlier check date. Ranges that cannot be combined, or that are separated by a gap, come
    /// back as two clones.
    /// </summary>
    public static IList<BlockDeviceRange> operator +(BlockDeviceRange o1, BlockDeviceRange o2)
    {
        // Merging only happens when the condition, retry count and date window all match, so a
        // merge never mixes scan states.
        if (!CanCombine(o1, o2))
        {
            return [o1.CloneMe(), o2.CloneMe()];
        }

        // This function structure is intentionally stupid to simplify debugging.
        if (o1.OffsetEnd < o2.Offset || o2.OffsetEnd < o1.Offset)
        {
            if (o1.OffsetEnd + 1 == o2.Offset)
            {
                // o1 is directly before o2.
                var newRange = new BlockDeviceRange(o1.Offset, o1.Length + o2.Length, o1.Condition, o1.ReadRetryCount, o1.UpdateCheckDate(o2.CheckedDate));
                return new List<BlockDeviceRange>() { newRange };
            }
            else if (o2.OffsetEnd + 1 == o1.Offset)
            {
                // o2 is directly before o1.
                var newRange = new BlockDeviceRange(o2.Offset, o1.Length + o2.Length, o1.Condition, o1.ReadRetryCount, o1.UpdateCheckDate(o2.CheckedDate));
                return new List<BlockDeviceRange>() { newRange };
            }
            else
            {
                // No overlap between o1 and o2.
                // [----o1----] [----o2----]
                return new List<BlockDeviceRange>() { o1.CloneMe(), o2.CloneMe() };
            }
        }
        else if (o1.OffsetEnd >= o2.Offset && o1.OffsetEnd < o2.OffsetEnd && o1.Offset < o2.Offset)
        {
            // Overlap at the end of o1.
            // [----o1-[--o2--]-] 
            var newRange = new BlockDeviceRange(o1.Offset, o2.OffsetEnd - o1.Offset + 1, o1.Condition, o1.ReadRetryCount, o1.UpdateCheckDate(o2.CheckedDate));
            return new List<BlockDeviceRange>() { newRange };
        }
        else if (o2.OffsetEnd >= o1.Offset && o2.OffsetEnd < o1.OffsetEnd && o2.Offset < o1.Offset)
        {
            // Overlap at the beginning of o1.
            // [-[--o2--]-o1----]
            var newRange = new BlockDeviceRange(o2.Offset, o1.OffsetEnd - o2.Offset + 1, o1.Condition, o1.ReadRetryCount, o1.UpdateCheckDate(o2.CheckedDate));
            return new List<BlockDeviceRange>() { newRange };
        }
        else if (o2.Offset <= o1.Offset && o2.OffsetEnd >= o1.OffsetEnd)
        {
            // o1 fully contained in o2
            // [--[---o1---]--]
            var newRange = new BlockDeviceRange(o2.Offset, o2.Length, o1.Condition, o1.ReadRetryCount, o1.UpdateCheckDate(o2.CheckedDate));
            return new List<BlockDeviceRange>() { newRange };
        }
        else if (o1.Offset <= o2.Offset && o1.OffsetEnd >= o2.OffsetEnd)
        {
            // o2 is a subset of o1
            // [----[--o2--]----]
            var newRange = new BlockDeviceRange(o1.Offset, o1.Length, o1.Condition, o1.ReadRetryCount, o1.UpdateCheckDate(o2.CheckedDate));
            return new List<BlockDeviceRange>() { newRange };
        }

        throw new InvalidOperationException("Can't add 2 ranges.");
    }
    public static bool CanCombine(BlockDeviceRange o1, BlockDeviceRange o2)
    {
        if (o1.Condition != o2.Condition)
        {
            return false;
        }
        if (o1.ReadRetryCount != o2.ReadRetryCount)
        {
            return false;
        }
        // A null date on either side makes the difference null. It is then treated as MaxValue,
        // which blocks the merge.
        if (Math.Abs((o1.CheckedDate - o2.CheckedDate)?.TotalHours ?? double.MaxValue) > CheckedDateMaxDiffOnCombinationH)
        {
            return false;
        }
        return true;
    }
    public bool CanCombine(BlockDeviceRange other)
    {
        return CanCombine(this, other);
    }
    public override string ToString()
    {
        return $"{Offset}:{OffsetEnd} L{Length}";
    }
    /// <summary>
    /// Returns the earlier of the two dates, ignoring a null. A merged range therefore reports the
    /// oldest check it covers.
    /// </summary>
    internal DateTime? UpdateCheckDate(DateTime? newCheckedDate)
    {
        if (!newCheckedDate.HasValue)
        {
            // We have no new check date, so we keep the old one.
            return CheckedDate;
        }

        if (!CheckedDate.HasValue)
        {
            // We have no old check date, so we use the new one.
            return newCheckedDate;
        }

        if (newCheckedDate is not null && CheckedDate is not null)
        {
            if (newCheckedDate < CheckedDate)
            {
                // The new check date is older than the old one, so we use the new one.
                return newCheckedDate;
            }
        }

        // The old check date is not newer than the new one, so we keep the old one.
        return CheckedDate;
    }
    public bool Equals(BlockDeviceRange? other)
    {
        return other != null && 
            Condition == other.Condition && 
            Offset == other.Offset && 
            Length == other.Length && 
            ReadRetryCount == other.ReadRetryCount && 
            (CheckedDate is null && other.CheckedDate is null || CheckedDate == other.CheckedDate);
    }
    public override bool Equals(object? obj)
    {
        return obj is BlockDeviceRange range && Equals(range);
    }
    public override int GetHashCode()
    {
        return HashCode.Combine(Condition, Offset, Length, ReadRetryCount, CheckedDate);
    }
    // Cloning
    public object Clone()
    {
        // This is a shallow copy. It is sufficient because every field is a value type or
        // immutable.
        return MemberwiseClone();
    }
    public BlockDeviceRange CloneMe()
    {
        return (BlockDeviceRange)MemberwiseClone();
    }
    public record BlockDeviceRangeUpdate(long Offset, long Length, Conditions Condition, int ReadRetryCount, DateTime? CheckedDate)
    {
        public long Offset { get; set; } = Offset;
        public long Length { get; set; } = Length;
        public Conditions Condition { get; set; } = Condition;
        public int ReadRetryCount { get; set; } = ReadRetryCount;
        public DateTime? CheckedDate { get; set; } = CheckedDate;
    }
    /// <summary>
    /// All edits pass back through the constructor, so an invalid offset or length throws here
    /// rather than producing a bad range.
    /// </summary>
    public BlockDeviceRange CloneMeWithModifications(Action<BlockDeviceRangeUpdate> updateAction)
    {
        var trial = new BlockDeviceRangeUpdate(Offset, Length, Condition, ReadRetryCount, CheckedDate);
        updateAction(trial);
        return new BlockDeviceRange(trial.Offset, trial.Length, trial.Condition, trial.ReadRetryCount, trial.CheckedDate);
    }
}
