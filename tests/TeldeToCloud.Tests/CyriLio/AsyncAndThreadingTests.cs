/*
 * Exercises the asynchronous and threading helpers: bounded parallel loops, repeating and
 * minute-scheduled jobs, serial action queues, per-thread state, conditional scopes and optimistic
 * retry. Timing-dependent checks poll with short delays up to a cap instead of sleeping for a
 * fixed time. Concurrency is measured with a shared running counter and a compare-and-swap
 * maximum. ScheduledFuncAsync is driven by a ManualClock, so the test can jump the clock forward
 * to imitate a machine that slept.
 */
using System.Collections.Concurrent;
using CyriLio.Extensions;
using CyriLio.Util.Actions;
using CyriLio.Util.Scopes;
using CyriLio.Util.Threading;
using CyriLio.Util.Transactions;

namespace TeldeToCloud.Tests.CyriLio;

public class AsyncAndThreadingTests
{
    [Fact]
    public async Task ForEachAsync_LimitsParallelismAndReportsResults()
    {
        int running = 0, peak = 0;
        // Each item raises the running count and records the highest value it has seen, so a peak
        // above 3 would show that the limit failed.
        await Enumerable.Range(0, 20).ForEachAsync(async _ =>
        {
            var now = Interlocked.Increment(ref running);
            InterlockedMax(ref peak, now);
            await Task.Delay(5);
            Interlocked.Decrement(ref running);
        }, maximumParallelization: 3);
        Assert.InRange(peak, 1, 3);

        // This overload checks every result against a predicate. It returns true when all pass and
        // false when any fails; here the value 3 fails r != 3.
        Assert.True(await Enumerable.Range(0, 5).ForEachAsync(i => Task.FromResult(i), r => r < 5, 2));
        Assert.False(await Enumerable.Range(0, 5).ForEachAsync(i => Task.FromResult(i), r => r != 3, 2));
        // An exception thrown by one item surfaces from the awaited ForEachAsync call.
        await Assert.ThrowsAsync<InvalidDataException>(() =>
            Enumerable.Range(0, 5).ForEachAsync(async i => { await Task.Yield(); if (i == 1) throw new InvalidDataException(); }, 2));
    }

    [Fact]
    public async Task LoopFuncAsync_RepeatsUntilDisposed()
    {
        int runs = 0;
        var loop = new LoopFuncAsync(TimeSpan.FromMilliseconds(10));
        loop.Start(_ => { Interlocked.Increment(ref runs); return Task.CompletedTask; });
        // A loop can be started only once, and the interval rejects negative values.
        Assert.Throws<InvalidOperationException>(() => loop.Start(_ => Task.CompletedTask));
        Assert.Throws<ArgumentOutOfRangeException>(() => loop.Interval = TimeSpan.FromSeconds(-1));

        // Polls for up to 200 × 10 ms until at least three runs have been counted.
        for (int i = 0; i < 200 && Volatile.Read(ref runs) < 3; i++)
            await Task.Delay(10);
        await loop.DisposeAsync();
        var afterDispose = Volatile.Read(ref runs);
        Assert.True(afterDispose >= 3);
        // If any run happened after DisposeAsync, the count would grow during this 50 ms wait.
        await Task.Delay(50);
        Assert.Equal(afterDispose, Volatile.Read(ref runs));
        Assert.Throws<ObjectDisposedException>(() => loop.Interval = TimeSpan.FromSeconds(1));
    }

    [Theory]
    [InlineData(false, null, new[] { 10 })]
    [InlineData(true, null, new[] { 10, 11, 12 })]
    [InlineData(true, 1, new[] { 10, 11 })]
    public async Task ScheduledFuncAsync_RunsAtTheMinuteMarksAndCatchesUp(bool catchUp, int? maximum, int[] expectedHours)
    {
        // The clock starts 100 ms before 10:15, so the first minute-15 mark is reached almost at
        // once.
        var clock = new ManualClock(new DateTimeOffset(2026, 1, 5, 10, 14, 59, 900, TimeSpan.Zero));
        var ran = new List<DateTimeOffset>();
        using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(10));

        await Assert.ThrowsAnyAsync<OperationCanceledException>(() => ScheduledFuncAsync.RunMinutelyAsync([15], (at, _) =>
        {
            ran.Add(at);
            if (ran.Count == expectedHours.Length)
                cts.CancelAfter(200); // time enough for any surplus run to show
            // Jumping to 12:20 skips the 11:15 and 12:15 marks. Without catch-up only 10:15 runs.
            // With catch-up both missed marks run, and a maximum of 1 keeps only 11:15, as the
            // theory data expects.
            clock.Now = new DateTimeOffset(2026, 1, 5, 12, 20, 0, TimeSpan.Zero); // the machine slept
            return Task.CompletedTask;
        }, cts.Token, new ScheduledFuncAsync.RunOptions(new ScheduledFuncAsync.CatchupOptions(catchUp, maximum), clock)));

        Assert.Equal(expectedHours, ran.Select(t => t.Hour));
        // The callback gets the scheduled time of each run, not the current clock, so even
        // catch-up runs report minute 15.
        Assert.All(ran, t => Assert.Equal(15, t.Minute));
    }

    [Fact]
    public async Task ScheduledFuncAsync_RejectsBadMinutesAndReportsErrors()
    {
        // A minute of 60 is outside 0–59, and an empty minute list is rejected as well.
        await Assert.ThrowsAsync<ArgumentOutOfRangeException>(() => ScheduledFuncAsync.RunMinutelyAsync([60], (_, _) => Task.CompletedTask, default));
        await Assert.ThrowsAsync<ArgumentOutOfRangeException>(() => ScheduledFuncAsync.RunMinutelyAsync([], (_, _) => Task.CompletedTask, default));

        var clock = new ManualClock(new DateTimeOffset(2026, 1, 5, 10, 29, 59, 950, TimeSpan.Zero));
        Exception? reported = null;
        using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(10));
        // The job's exception goes to ErrorHandler rather than ending the loop. The handler then
        // cancels, which ends the loop with OperationCanceledException.
        await Assert.ThrowsAnyAsync<OperationCanceledException>(() => ScheduledFuncAsync.RunMinutelyAsync([30], (_, _) => throw new TimeoutException(),
            cts.Token, new ScheduledFuncAsync.RunOptions(ErrorHandler: e => { reported = e; cts.Cancel(); return Task.CompletedTask; }, TimeProvider: clock)));
        Assert.IsType<TimeoutException>(reported);
    }

    [Fact]
    public async Task SequentialAsyncActions_RunOneAtATimeInOrderDespiteFailures()
    {
        var actions = new SequentialAsyncActions();
        var order = new ConcurrentQueue<int>();
        int running = 0, peak = 0;
        async Task Step(int i)
        {
            // InterlockedMax keeps the highest number of steps running at once, which must stay 1
            // for a serial queue.
            InterlockedMax(ref peak, Interlocked.Increment(ref running));
            await Task.Delay(3);
            order.Enqueue(i);
            Interlocked.Decrement(ref running);
            if (i == 2) throw new InvalidOperationException();
        }

        var tasks = Enumerable.Range(0, 5).Select(i => actions.EnqueueAndRunAsync(Step, i)).ToArray();
        // Step 2 faults only its own task. Steps 3 and 4 still run afterwards, in order.
        await Assert.ThrowsAsync<InvalidOperationException>(() => tasks[2]);
        await Task.WhenAll(tasks.Where((_, i) => i != 2));
        Assert.Equal([0, 1, 2, 3, 4], order);
        Assert.Equal(1, peak);
        // The two-argument overload passes both values through and returns the function's result.
        Assert.Equal(7, await actions.EnqueueAndRunAsync((a, b) => Task.FromResult(a + b), 3, 4));
    }

    [Fact]
    public async Task DeferredActions_RunQueuedInOrderOnce()
    {
        var log = new List<string>();
        var deferred = new DeferredActions();
        deferred.Enqueue(s => log.Add(s), "a");
        deferred.Enqueue((s, n) => log.Add(s + n), "b", 2);
        deferred.RunAllQueued();
        // The second call finds the queue empty because the first one drained it, so "a" and "b2"
        // are each logged once.
        deferred.RunAllQueued();
        Assert.Equal(["a", "b2"], log);

        var deferredAsync = new DeferredAsyncActions();
        deferredAsync.Enqueue(async s => { await Task.Delay(5); log.Add(s); }, "c");
        // "c" is logged before "d" even though it is delayed, which shows the queued async actions
        // are awaited one after another.
        deferredAsync.Enqueue(s => { log.Add(s); return Task.CompletedTask; }, "d");
        await deferredAsync.RunAllQueuedAsync();
        Assert.Equal(["a", "b2", "c", "d"], log);
        // An action that returns a null task makes RunAllQueuedAsync throw
        // InvalidOperationException.
        deferredAsync.Enqueue(() => null!);
        await Assert.ThrowsAsync<InvalidOperationException>(() => deferredAsync.RunAllQueuedAsync());
    }

    [Fact]
    public void ThreadSafeStates_AndThreadState_TrackTransitionsAndScopes()
    {
        var states = new ThreadSafeStatesDefault();
        Assert.True(states.CheckIsInState(DefaultThreadSafeStates.Active));
        // Entering the state the object is already in returns false.
        Assert.False(states.TryEnterState(DefaultThreadSafeStates.Active));
        Assert.True(states.TryEnterState(DefaultThreadSafeStates.Disposed, out var previous));
        Assert.Equal(DefaultThreadSafeStates.Active, previous);
        // Once the object is disposed, this call throws instead of returning false.
        Assert.Throws<ObjectDisposedException>(() => states.TryEnterState(DefaultThreadSafeStates.Active, DefaultThreadSafeStates.Disposed));

        var threadState = new ThreadState<string> { RecursionBehavior = ThreadState<string>.RecursionBehaviors.FirstValueWins };
        using (threadState.UsingState("outer"))
        {
            // With FirstValueWins a nested scope of equal priority does not replace the outer
            // value, but the higher-priority scope below does.
            using (threadState.UsingState("inner"))
                Assert.Equal("outer", threadState.GetThreadState());
            using (threadState.UsingState("urgent", priority: 5))
                Assert.Equal("urgent", threadState.GetThreadState());
            // The value is per thread, so a thread-pool task sees null even while the scopes are
            // open.
            Assert.Null(Task.Run(threadState.GetThreadState).Result); // other threads see nothing
        }
        Assert.Null(threadState.GetThreadState());
    }

    [Fact]
    public async Task Scopes_FollowTheConditionAndDeferCreation()
    {
        bool condition = false;
        int created = 0, disposed = 0;
        // The factory counts creations, and the scope it returns counts disposals.
        using (var scope = new ConditionalScope(() => condition, _ => { created++; return new DisposeCallback(() => disposed++); }, TimeSpan.FromHours(1)))
        {
            Assert.Equal(0, created);
            condition = true;
            scope.ReEvaluate();
            // A second evaluation while the condition is still true does not create the scope
            // again.
            scope.ReEvaluate();
            Assert.Equal(1, created);
            condition = false;
            scope.ReEvaluate();
            Assert.Equal(1, disposed);
            condition = true;
            // The condition is true again, so a second scope is created. Disposing the
            // ConditionalScope then disposes it, which brings disposed to 2.
            scope.ReEvaluate();
        }
        Assert.Equal(2, disposed);
        Assert.Throws<ArgumentOutOfRangeException>(() => new ConditionalScope(() => true, _ => new DisposeCallback(() => { }), TimeSpan.Zero));

        int deferredDisposed = 0;
        var deferred = new DeferredScope(() => new DisposeCallback(() => deferredDisposed++));
        // DeferredScope builds its scope in the background, so the test polls for up to 100 × 5
        // ms.
        for (int i = 0; i < 100 && deferred.Scope == null; i++)
            await Task.Delay(5);
        Assert.NotNull(deferred.Scope);
        deferred.Dispose();
        // Disposing twice disposes the inner scope only once.
        deferred.Dispose();
        Assert.Equal(1, deferredDisposed);
    }

    [Fact]
    public async Task RetryableTransaction_RetriesWhileTheStateMoves()
    {
        int version = 0, attempts = 0;
        // The first delegate takes a snapshot of the state, and EnsureSameState compares it
        // against a fresh one. Attempts 1 and 2 change version, so they retry, and attempt 3
        // returns 3.
        var result = RetryableTransaction.Run(() => version.ToString(), ctx =>
        {
            attempts++;
            if (attempts < 3) version++; // someone else changed the state meanwhile
            ctx.EnsureSameState();
            return attempts;
        });
        Assert.Equal(3, result);

        attempts = 0;
        var asyncResult = await RetryableTransaction.RunAsync(() => Task.FromResult<string?>(version.ToString()), async (ctx, _) =>
        {
            if (++attempts == 1) version++;
            await ctx.EnsureSameStateAsync();
            return "done";
        });
        Assert.Equal("done", asyncResult);
        Assert.Equal(2, attempts);
        // Exceptions other than a changed state are not retried; they reach the caller.
        Assert.Throws<FormatException>(() => RetryableTransaction.Run(() => "s", _ => throw new FormatException()));
    }

    [Fact]
    public void ManualResetEventSlim_WaitAll_AndStopwatchInterval()
    {
        var events = new[] { new ManualResetEventSlim(true), new ManualResetEventSlim(false) };
        // One event is still unset, so the 30 ms wait fails.
        Assert.False(events.WaitAll(TimeSpan.FromMilliseconds(30)));
        Task.Delay(20).ContinueWith(_ => events[1].Set());
        Assert.True(events.WaitAll(TimeSpan.FromSeconds(5)));
        // -2 ms is negative but is not the infinite timeout of -1 ms, so it is rejected.
        Assert.Throws<ArgumentOutOfRangeException>(() => events.WaitAll(TimeSpan.FromMilliseconds(-2)));
        events[1].Reset();
        Assert.Throws<OperationCanceledException>(() => events.WaitAll(Timeout.InfiniteTimeSpan, new CancellationToken(true)));

        var interval = new StopwatchExtensions.StopwatchInterval();
        // The first call returns zero, and each call restarts the measurement for the next one.
        Assert.Equal(TimeSpan.Zero, interval.ElapsedAndRestart());
        Thread.Sleep(15);
        Assert.True(interval.ElapsedAndRestart() >= TimeSpan.FromMilliseconds(10));
    }

    private static void InterlockedMax(ref int target, int value)
    {
        int current;
        // The loop ends either when value is no longer greater than the stored maximum or when the
        // compare-and-swap succeeds. A lost race rereads the value and tries again.
        while (value > (current = Volatile.Read(ref target)) && Interlocked.CompareExchange(ref target, value, current) != current) { }
    }

    private sealed class DisposeCallback(Action onDispose) : IDisposable
    {
        public void Dispose() => onDispose();
    }

    /// <summary>
    /// Only GetUtcNow is overridden, so tests control the time the scheduler reads by setting Now.
    /// </summary>
    private sealed class ManualClock(DateTimeOffset now) : TimeProvider
    {
        public DateTimeOffset Now { get; set; } = now;
        public override DateTimeOffset GetUtcNow() => Now;
    }
}
