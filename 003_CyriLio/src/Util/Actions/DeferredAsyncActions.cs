/*
 * Queues Task-returning delegates with their arguments, then runs a snapshot of them either one
 * after another or all started together. Enqueue and RunAllQueuedAsync share _lock. The run swaps
 * in a fresh queue under that lock, so anything queued during a run waits for the next call.
 * Arguments are boxed into an object array and passed to DynamicInvoke, whose result is cast back
 * to Task.
 */
using System.Collections.Concurrent;

namespace CyriLio.Util.Actions;

public class DeferredAsyncActions
{
    /// <summary>
    /// InOrder awaits each task before invoking the next delegate; Concurrently invokes every
    /// delegate first and then awaits them all together.
    /// </summary>
    public enum RunConcurrency
    {
        InOrder,
        Concurrently,
    }

    /// <summary>
    /// Not readonly because RunAllQueuedAsync replaces it with an empty queue on each run.
    /// </summary>
    private ConcurrentQueue<Tuple<Delegate, object?[]?>> _actions = new();
    private readonly object _lock = new();

    // Taken under the lock that RunAllQueuedAsync swaps the queue under, so no item lands in a
    // queue that is already being run.
    private void Enqueue(Delegate func, object?[]? parameters)
    {
        lock (_lock) _actions.Enqueue(new Tuple<Delegate, object?[]?>(func, parameters));
    }

    public void Enqueue(Func<Task> func)
    {
        Enqueue(func, null);
    }

    public void Enqueue<T>(Func<T, Task> func, T param)
    {
        Enqueue(func, [param]);
    }

    public void Enqueue<T1, T2>(Func<T1, T2, Task> func, T1 param1, T2 param2)
    {
        Enqueue(func, [param1, param2]);
    }

    public void Enqueue<T1, T2, T3>(Func<T1, T2, T3, Task> func, T1 param1, T2 param2, T3 param3)
    {
        Enqueue(func, [param1, param2, param3]);
    }

    public void Enqueue<T1, T2, T3, T4>(Func<T1, T2, T3, T4, Task> func, T1 param1, T2 param2, T3 param3, T4 param4)
    {
        Enqueue(func, [param1, param2, param3, param4]);
    }

    public void Enqueue<T1, T2, T3, T4, T5>(Func<T1, T2, T3, T4, T5, Task> func, T1 param1, T2 param2, T3 param3,
        T4 param4, T5 param5)
    {
        Enqueue(func, [param1, param2, param3, param4, param5]);
    }

    public async Task RunAllQueuedAsync(RunConcurrency concurrency = RunConcurrency.InOrder)
    {
        IEnumerable<Tuple<Delegate, object?[]?>> toRun;

        lock (_lock)
        {
            toRun = _actions;
            _actions = new ConcurrentQueue<Tuple<Delegate, object?[]?>>();
        }

        switch (concurrency)
        {
            case RunConcurrency.Concurrently:
                // WhenAll enumerates the Select, so every delegate is invoked in queue order
                // before any task is awaited. The combined task faults if any of them faults.
                await Task.WhenAll(toRun.Select(t => (Task)t.Item1.DynamicInvoke(t.Item2)!));
                break;
            case RunConcurrency.InOrder:
                foreach (var t in toRun)
                {
                    // A delegate that throws synchronously has its exception wrapped by
                    // DynamicInvoke in a TargetInvocationException.
                    var rT = (Task?)t.Item1.DynamicInvoke(t.Item2);

                    if (rT is null)
                    {
                        throw new InvalidOperationException("The deferred action returned a null Task.");
                    }

                    // A faulting task ends the run here; the rest of this snapshot is not invoked
                    // and is no longer held in _actions.
                    await rT;
                }

                break;
        }
    }
}
