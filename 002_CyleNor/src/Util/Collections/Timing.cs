using System.Diagnostics;

namespace CyleNor.Util.Collections
{
    // Uses Stopwatch for more accurate timing.
    internal sealed class Timing
    {
        /// <summary>
        /// Gives the Stopwatch frequency so callers can turn spans into the same units as
        /// GetTickCount64.
        /// </summary>
        internal static ulong GetTicksPerSecond()
        {
            return (ulong)Stopwatch.Frequency;
        }

        /// <summary>Gets the current tick count of the system.</summary>
        /// <returns>The current tick count of the system.</returns>
        internal static ulong GetTickCount64()
        {
            // Stopwatch timestamps are monotonic, unlike wall-clock time.
            return (ulong)Stopwatch.GetTimestamp();
        }
    }
}
