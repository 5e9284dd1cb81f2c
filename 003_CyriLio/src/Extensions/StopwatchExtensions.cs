using System.Diagnostics;

namespace CyriLio.Extensions;

public static class StopwatchExtensions
{
    /// <summary>
    /// Hold a stopwatch timestamp.
    /// </summary>
    public struct StopwatchInterval
    {
        /// <summary>
        /// Zero marks "not yet started"; the first ElapsedAndRestart call replaces it.
        /// </summary>
        internal long Stamp;
    }

    /// <summary>
    /// Get the <see cref="TimeSpan"/> elapsed since the last time this method was called.<br />
    /// Returns <see cref="TimeSpan.Zero"/> if this is the first call to check time elapsed.
    /// </summary>
    public static TimeSpan ElapsedAndRestart(this ref StopwatchInterval lastTimestamp)
    {
        var now = Stopwatch.GetTimestamp();

        // The compare-exchange lets exactly one caller install the first timestamp. That caller
        // gets TimeSpan.Zero.
        if (Interlocked.CompareExchange(ref lastTimestamp.Stamp, now, 0L) == 0L) return TimeSpan.Zero;

        // Exchange swaps in now and returns the previous stamp atomically, so concurrent callers
        // each measure a separate interval.
        var previous = Interlocked.Exchange(ref lastTimestamp.Stamp, now);
        return Stopwatch.GetElapsedTime(previous, now);
    }
}
