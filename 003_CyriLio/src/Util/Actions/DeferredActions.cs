/*
 * Holds synchronous delegates with their arguments in a thread-safe queue and runs them later, in
 * the order they were queued, on whichever thread calls RunAllQueued. Each Enqueue overload packs
 * its arguments into an object array so that a single DynamicInvoke call can run any arity.
 */
using System.Collections.Concurrent;

namespace CyriLio.Util.Actions;

public class DeferredActions
{
    /// <summary>
    /// Each entry pairs a delegate with its argument array; the array is null for the parameterless
    /// overload, which DynamicInvoke treats as no arguments.
    /// </summary>
    private ConcurrentQueue<Tuple<Delegate, object?[]?>> _actions = new();

    public void Enqueue(Action action)
    {
        _actions.Enqueue(new Tuple<Delegate, object?[]?>(action, null));
    }

    public void Enqueue<T>(Action<T> action, T param)
    {
        _actions.Enqueue(new Tuple<Delegate, object?[]?>(action, [param]));
    }

    public void Enqueue<T1, T2>(Action<T1, T2> action, T1 param1, T2 param2)
    {
        _actions.Enqueue(new Tuple<Delegate, object?[]?>(action, [param1, param2]));
    }

    public void Enqueue<T1, T2, T3>(Action<T1, T2, T3> action, T1 param1, T2 param2, T3 param3)
    {
        _actions.Enqueue(new Tuple<Delegate, object?[]?>(action, [param1, param2, param3]));
    }

    public void Enqueue<T1, T2, T3, T4>(Action<T1, T2, T3, T4> action, T1 param1, T2 param2, T3 param3, T4 param4)
    {
        _actions.Enqueue(new Tuple<Delegate, object?[]?>(action, [param1, param2, param3, param4]));
    }

    public void Enqueue<T1, T2, T3, T4, T5>(Action<T1, T2, T3, T4, T5> action, T1 param1, T2 param2, T3 param3,
        T4 param4, T5 param5)
    {
        _actions.Enqueue(new Tuple<Delegate, object?[]?>(action, [param1, param2, param3, param4, param5]));
    }

    public void RunAllQueued()
    {
        // Dequeues until the queue is empty, so actions queued during the run, including by the
        // actions themselves, also run in this call. If an action throws, DynamicInvoke wraps the
        // exception in a TargetInvocationException and the drain stops, leaving the remaining
        // entries queued for the next call.
        while (_actions.TryDequeue(out var dA))
        {
            // ReSharper disable once PossibleNullReferenceException
            dA.Item1.DynamicInvoke(dA.Item2);
        }
    }
}
