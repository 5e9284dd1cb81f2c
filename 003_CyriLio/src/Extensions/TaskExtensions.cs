using Serilog.Core;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace CyriLio.Extensions;
public static class TaskExtensions
{
    /// <summary>
    /// Returns a new <see cref="CancellationToken"/> that will be canceled either after the timeout has elapsed or when the original <paramref name="cancellationToken"/> is canceled.
    /// </summary>
    /// <param name="cancellationToken"></param>
    /// <param name="timeout"></param>
    /// <returns></returns>
    public static CancellationToken WithTimeout(this CancellationToken cancellationToken, TimeSpan? timeout)
    {
        // An already canceled token, a missing timeout or one that is zero or negative returns the
        // caller's token unchanged, with no timer.
        if (cancellationToken.IsCancellationRequested || timeout is null || timeout.Value <= TimeSpan.Zero)
            return cancellationToken;
        // Both sources are disposed once the linked token is canceled, which the timer
        // guarantees.
        var timeoutSource = new CancellationTokenSource(timeout.Value);
        var timeoutLinkedSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutSource.Token);
        timeoutLinkedSource.Token.Register(() => { timeoutLinkedSource.Dispose(); timeoutSource.Dispose(); });
        return timeoutLinkedSource.Token;
    }

    /// <summary>
    /// Returns a new <see cref="CancellationToken"/> that will be canceled either after the timeout has elapsed or when the original <paramref name="cancellationToken"/> is canceled.
    /// </summary>
    /// <param name="cancellationToken"></param>
    /// <param name="timeout"></param>
    /// <param name="timeoutCancellationToken"></param>
    /// <returns></returns>
    public static CancellationToken WithTimeout(this CancellationToken cancellationToken, TimeSpan? timeout, out CancellationToken timeoutCancellationToken)
    {
        // None is reported when no timeout applies, so callers can tell a timeout from the
        // caller's own cancellation.
        timeoutCancellationToken = CancellationToken.None;
        if (cancellationToken.IsCancellationRequested || timeout is null || timeout.Value <= TimeSpan.Zero)
            return cancellationToken;
        var timeoutSource = new CancellationTokenSource(timeout.Value);
        var timeoutLinkedSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutSource.Token);
        // Only the timer token is exposed; if it is canceled, the timeout fired and not the
        // caller.
        timeoutCancellationToken = timeoutSource.Token;
        timeoutLinkedSource.Token.Register(() => { timeoutLinkedSource.Dispose(); timeoutSource.Dispose(); });
        return timeoutLinkedSource.Token;
    }

    /// <summary>
    /// Result holds the value when the work finished in time; TimedOut reports that the timeout
    /// fired.
    /// </summary>
    public readonly struct WithTimeoutResult<T>
    {
        public T? Result { get; init; }
        public bool TimedOut { get; init; }
    }
}
