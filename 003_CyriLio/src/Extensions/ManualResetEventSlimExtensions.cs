using System.Diagnostics;

namespace CyriLio.Extensions;

/// <summary>
/// Extension methods for <see cref="ManualResetEventSlim"/>.
/// </summary>
public static class ManualResetEventSlimExtensions
{
    /// <summary>
    /// Blocks the current thread until all events are set, or the overall timeout elapses.
    /// </summary>
    /// <param name="resetEvents">The events to wait on.</param>
    /// <param name="timeout">
    ///     The overall timeout for waiting on all events. Pass <see cref="System.Threading.Timeout.InfiniteTimeSpan"/> for
    ///     infinite.
    /// </param>
    /// <param name="cancellationToken">A token to cancel the wait.</param>
    /// <returns>True if all events were set before the timeout; otherwise, false.</returns>
    public static bool WaitAll(this IEnumerable<ManualResetEventSlim> resetEvents, TimeSpan timeout, CancellationToken cancellationToken = default)
    {
        if (resetEvents == null) throw new ArgumentNullException(nameof(resetEvents));
        // Any value below InfiniteTimeSpan (-1 ms) is rejected; -1 ms itself means wait forever.
        if (timeout < Timeout.InfiniteTimeSpan) throw new ArgumentOutOfRangeException(nameof(timeout));

        // The sequence is materialized once so that each rescan does not enumerate the source
        // again.
        var events = resetEvents as IList<ManualResetEventSlim> ?? resetEvents.ToList();
        if (events.Count == 0) return true; // Vacuous success

        // Fast path: all already set
        if (events.All(e => e.IsSet)) return true;

        var isInfinite = timeout == Timeout.InfiniteTimeSpan;
        var sw = isInfinite ? null : Stopwatch.StartNew();

        // Each pass waits on one unset event and then rescans, so an event that is set and later
        // reset by other code is waited on again.
        while (true)
        {
            cancellationToken.ThrowIfCancellationRequested();

            // Find any unset event to wait on — O(N) scan but typically stops early and N is small.
            ManualResetEventSlim? currentToWait = null;
            for (var i = 0; i < events.Count; i++)
            {
                var e = events[i];
                if (!e.IsSet)
                {
                    currentToWait = e;
                    break;
                }
            }

            // All events have been set since the last scan.
            if (currentToWait == null)
                return true;

            TimeSpan remaining;
            if (isInfinite)
            {
                remaining = Timeout.InfiniteTimeSpan;
            }
            else
            {
                // The budget shrinks across passes. For example, with a 5 s timeout, if the first
                // wait took 3 s the next wait gets 2 s.
                var elapsed = sw!.Elapsed;
                if (elapsed >= timeout) return false;
                remaining = timeout - elapsed;
            }

            // Wait throws OperationCanceledException if the token is cancelled during the wait.
            if (!currentToWait.Wait(remaining, cancellationToken))
                return false;
        }
    }
}
