/*
 * Repeatedly runs a caller-supplied async function on a fixed-rate schedule, measured against one
 * Stopwatch started when the loop begins, so run times are planned as multiples of the interval
 * rather than drifting by how long the function takes. Start launches LoopAsync once. The Interval
 * setter can change the period at any time and cancels _ctsSetInterval to wake the current wait,
 * which then recomputes its target. When a run overruns, ComputeNextTargetInterval snaps the next
 * target to an interval boundary, and MissedIntervalBehavior decides whether the function runs
 * again at once. DisposeAsync cancels the linked token and waits up to DisposeTimeout for the loop
 * to signal _loopExited.
 */
using System.Diagnostics;
using CyriLio.Util.Threading;
using Serilog;

namespace CyriLio.Util.Actions;

public class LoopFuncAsync
    : IAsyncDisposable
{
    private enum States
    {
        NotStarted,
        Started,
        Disposed
    }

    public enum MissedIntervalBehaviors
    {
        RunImmediately,
        RunOnNextInterval
    }

    public enum NextTargetIntervalTimingResults
    {
        MissedInterval,
        FutureInterval
    }

    private readonly object _lockState = new();
    private readonly object _lockInterval = new();
    /// <summary>
    /// Completed in LoopAsync's finally block; DisposeAsync awaits it to learn that the loop has
    /// ended.
    /// </summary>
    private readonly TaskCompletionSource _loopExited = new();

    private ThreadSafeStates<States> _states = new(States.NotStarted);

    /// <summary>
    /// Linked to the caller's token and to _ctsDispose, so either of them stops the loop; its token
    /// is also the one passed to the function.
    /// </summary>
    private CancellationTokenSource _ctsMain;
    private CancellationTokenSource _ctsDispose = new();
    /// <summary>
    /// Replaced under _lockInterval each time the loop snapshots the interval. SetInterval cancels
    /// it to cut short an in-progress Task.Delay.
    /// </summary>
    private CancellationTokenSource _ctsSetInterval = new();

    private Func<CancellationToken, Task> _func;
    private TimeSpan _interval;

    private ILogger _logger = Log.ForContext<LoopFuncAsync>();

    public bool TraceDebug { get; set; } = false;

    /// <summary>
    /// Consulted only when an interval was missed: the snapped target is never closer than this,
    /// and it is capped at the interval.
    /// </summary>
    public TimeSpan? MinimumDelay { get; set; }

    public MissedIntervalBehaviors MissedIntervalBehavior { get; set; } = MissedIntervalBehaviors.RunImmediately;

    public TimeSpan DisposeTimeout { get; set; } = TimeSpan.FromSeconds(10);

    private CancellationToken CancellationToken => _ctsMain.Token;

    public LoopFuncAsync(TimeSpan initialInterval, CancellationToken cancellationToken = default)
    {
        _ctsMain = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, _ctsDispose.Token);
        _interval = initialInterval;
    }

    /// <summary>
    /// Throws if the state change to Started is refused. The loop task is discarded, but LoopAsync
    /// catches every exception itself.
    /// </summary>
    public void Start(Func<CancellationToken, Task> func)
    {
        if (!_states.TryEnterState(States.Started, States.Disposed))
        {
            throw new InvalidOperationException("Already started.");
        }

        _func = func;

        // Run LoopAsync in a separate task.
        _ = LoopAsync();
    }

    public TimeSpan Interval
    {
        get
        {
            lock (_lockInterval)
            {
                return _interval;
            }
        }

        set => SetInterval(value);
    }

    /// <summary>
    /// Zero is allowed and makes every wait end at once. The interval is changed only if it
    /// differs, so setting the same value does not wake the loop.
    /// </summary>
    private void SetInterval(TimeSpan interval)
    {
        if (interval < TimeSpan.Zero)
        {
            throw new ArgumentOutOfRangeException(nameof(interval), interval,
                "Interval must be greater than or equal to zero.");
        }

        if (_states.CheckIsInState(States.Disposed))
        {
            throw new ObjectDisposedException(nameof(LoopFuncAsync));
        }

        var changed = false;

        lock (_lockInterval)
        {
            if (_interval != interval)
            {
                changed = true;
                _interval = interval;
                _ctsSetInterval.Cancel();
            }
        }

        if (changed && TraceDebug)
        {
            _logger.Debug("[Set Interval] Interval: {Interval}", interval);
        }
    }

    /// <summary>
    /// The function runs immediately on entry, with no initial wait. Its exceptions are logged and
    /// the loop continues unless cancellation has been requested.
    /// </summary>
    private async Task LoopAsync()
    {
        try
        {
            do
            {
                var t1 = Stopwatch.StartNew();
                // Elapsed time at which the next run is due; it starts at zero, so the first wait
                // targets one interval after the start.
                var targetInterval = TimeSpan.Zero;

                while (!CancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        await _func(CancellationToken);
                    }
                    catch (Exception e)
                    {
                        // An exception thrown while cancellation is pending is treated as shutdown
                        // and not logged.
                        if (CancellationToken.IsCancellationRequested)
                        {
                            break;
                        }

                        _logger.Warning(e, "Error running function.");
                    }

                    if (CancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    TimeSpan interval;
                    CancellationTokenSource ctsSetInterval;

                    // Installs a fresh set-interval source together with the interval snapshot, so
                    // a cancellation from an earlier SetInterval does not end this wait early.
                    // SetInterval cancels only under the same lock, so it never cancels the
                    // disposed source.
                    lock (_lockInterval)
                    {
                        var oldCtsSetInterval = _ctsSetInterval;
                        interval = _interval;
                        _ctsSetInterval = ctsSetInterval = new CancellationTokenSource();
                        oldCtsSetInterval?.Dispose();
                    }

                    var elapsed = t1.Elapsed;

                    // Remembers the target that this wait was planned from, so that a later
                    // interval change is reapplied from the same base.
                    var waitStartedTargetInterval = targetInterval;

                    if (TraceDebug)
                    {
                        _logger.Debug(
                            "[Wait Started] Elapsed: {Elapsed}, Interval: {Interval}, Target Interval: {TargetInterval}",
                            elapsed, interval, targetInterval);
                    }

                    // Example with interval 1 s, previous target 1 s and elapsed 2.3 s: the new
                    // target of 2 s has already passed, so this counts as missed and the target is
                    // snapped to 3 s. RunImmediately then skips the wait and runs the function
                    // again at once.
                    switch (ComputeNextTargetInterval(ref waitStartedTargetInterval, out targetInterval, elapsed,
                                interval, true))
                    {
                        case NextTargetIntervalTimingResults.MissedInterval
                            when MissedIntervalBehavior == MissedIntervalBehaviors.RunImmediately:
                        {
                            if (TraceDebug)
                            {
                                _logger.Debug("[Missed Interval] Run Immediately");
                            }

                            continue;
                        }
                    }

                    // A loop and not a single delay, because the wait can be woken early by an
                    // interval change and must then wait out the rest.
                    while (elapsed < targetInterval)
                    {
                        var toDelay = targetInterval - elapsed;

                        if (toDelay > TimeSpan.Zero)
                        {
                            // Remaining waits shorter than one millisecond are raised to one
                            // millisecond.
                            if (toDelay.TotalSeconds < 0.001)
                            {
                                toDelay = TimeSpan.FromSeconds(0.001);
                            }

                            if (TraceDebug)
                            {
                                _logger.Debug("[Delay] To Delay: {ToDelay}", toDelay);
                            }

                            try
                            {
                                using var cts =
                                    CancellationTokenSource.CreateLinkedTokenSource(ctsSetInterval.Token,
                                        CancellationToken);

                                // Cancellation here means either an interval change or shutdown;
                                // both are swallowed and told apart by the checks below.
                                await Task.Delay(toDelay, cts.Token);
                            }
                            catch (OperationCanceledException)
                            {
                            }
                        }
                        else
                        {
                            break;
                        }

                        if (CancellationToken.IsCancellationRequested)
                        {
                            break;
                        }

                        // After every wake the interval is read again and the source is replaced,
                        // as before the wait.
                        var intervalChanged = false;

                        lock (_lockInterval)
                        {
                            if (interval != _interval)
                            {
                                intervalChanged = true;
                            }

                            var oldCtsSetInterval = _ctsSetInterval;
                            interval = _interval;
                            _ctsSetInterval = ctsSetInterval = new CancellationTokenSource();
                            oldCtsSetInterval?.Dispose();
                        }

                        elapsed = t1.Elapsed;

                        // Recomputes from the original base without snapping. Example: base 2 s,
                        // with the interval changed from 1 s to 0.5 s at 2.3 s, gives a new target
                        // of 2.5 s, so the loop waits 0.2 s more. The same change at 2.6 s gives a
                        // target that has already passed, so the loop exits and the function runs
                        // at once.
                        if (intervalChanged)
                        {
                            ComputeNextTargetInterval(ref waitStartedTargetInterval, out targetInterval,
                                elapsed,
                                interval, false);
                        }
                    }

                    if (CancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    if (TraceDebug)
                    {
                        _logger.Debug(
                            "[Loop] Elapsed: {Elapsed}, Interval: {Interval}, Target Interval: {TargetInterval}",
                            elapsed,
                            interval, targetInterval);
                    }
                }
            } while (false);
        }
        catch (Exception e)
        {
            _logger.Warning(e, "Error in loop.");
        }
        finally
        {
            // TrySetResult cannot throw if the result is already set, so this finally block always
            // completes.
            _loopExited.TrySetResult();
        }
    }

    private NextTargetIntervalTimingResults ComputeNextTargetInterval(
        ref TimeSpan waitStartedTargetInterval,
        out TimeSpan targetInterval,
        TimeSpan currentElapsed,
        TimeSpan interval,
        bool computeMissed)
    {
        // By default, compute as if the interval will be met.
        targetInterval = waitStartedTargetInterval + interval;

        if (TraceDebug)
        {
            _logger.Debug(
                "[Compute Next Target Interval] Wait Started Target Interval: {WaitStartedTargetInterval}, New Target Interval: {TargetInterval}, Current Elapsed: {CurrentElapsed}, Interval: {Interval}, Compute Missed: {ComputeMissed}",
                waitStartedTargetInterval,
                targetInterval,
                currentElapsed,
                interval,
                computeMissed);
        }

        // A zero interval is never treated as missed, which also keeps the modulo below from
        // dividing by zero.
        if (computeMissed && interval > TimeSpan.Zero && currentElapsed > targetInterval)
        {
            // We have an interval that we didn't meet.
            // Compute the next target interval based on the current elapsed time and the interval.
            // Computed interval won't be any less than the minimum delay.
            var minimumDelay = MinimumDelay ?? TimeSpan.Zero;

            if (minimumDelay > interval)
            {
                _logger.Warning(
                    "Minimum delay is greater than interval. Setting minimum delay to interval.");

                minimumDelay = interval;
            }

            // Time left until the next multiple of the interval. Example: interval 1 s and elapsed
            // 2.3 s give 1 s minus 0.3 s, which is 0.7 s, so the target becomes 3.0 s.
            var untilNextInterval =
                TimeSpan.FromTicks(interval.Ticks - currentElapsed.Ticks % interval.Ticks);

            // An elapsed time that falls exactly on a boundary gives a remainder of zero, so the
            // target is now and not a full interval later.
            if (untilNextInterval == interval)
            {
                untilNextInterval = TimeSpan.Zero;
            }

            // A boundary closer than the minimum delay is pushed one interval further. Example:
            // interval 1 s, elapsed 2.95 s and MinimumDelay 0.2 s give 0.05 s, which becomes 1.05
            // s, so the target is 4.0 s.
            if (untilNextInterval < minimumDelay)
            {
                untilNextInterval += interval;
            }

            targetInterval = currentElapsed + untilNextInterval;

            // Set this waitStartedTargetInterval so the next time around, this won't cause
            // another recalculation.
            waitStartedTargetInterval = targetInterval - interval;

            if (TraceDebug)
            {
                _logger.Debug(
                    "[Compute Next Target Interval - Missed Interval] Until Next Interval: {UntilNextInterval}, New Target Interval: {TargetInterval}, Minimum Delay: {MinimumDelay}",
                    untilNextInterval,
                    targetInterval,
                    minimumDelay);
            }

            return NextTargetIntervalTimingResults.MissedInterval;
        }

        return NextTargetIntervalTimingResults.FutureInterval;
    }

    /// <summary>
    /// Does nothing if the state change to Disposed is refused. Only a started loop is waited for.
    /// </summary>
    public async ValueTask DisposeAsync()
    {
        bool wasStarted = false;

        if (!_states.TryEnterState(States.Disposed, out var previousState))
        {
            return;
        }

        wasStarted = previousState == States.Started;

        // _ctsDispose is linked into _ctsMain, so this cancels the token the loop and the function
        // observe.
        await _ctsDispose.CancelAsync();

        if (wasStarted)
        {
            lock (_lockInterval)
            {
                // Zeroing the interval and cancelling the set-interval source also wakes any wait
                // that is in progress.
                _interval = TimeSpan.Zero;
                _ctsSetInterval.Cancel();
            }

            try
            {
                // After a timeout this method returns anyway, and the loop may still be running.
                await _loopExited.Task.WaitAsync(DisposeTimeout);
            }
            catch (TimeoutException)
            {
                _logger.Warning("Timeout waiting for loop to exit.");
            }
        }
    }
}
