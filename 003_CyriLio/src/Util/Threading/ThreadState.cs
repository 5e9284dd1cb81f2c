/*
 * Keeps one value for each managed thread, keyed by thread id. UsingState sets the value for a
 * scope, GetThreadState reads it, and nested scopes on one thread are counted. Within a thread, a
 * higher priority always replaces the value; otherwise RecursionBehavior chooses whether the newer
 * or the first value stays. Leaving an inner scope does not restore the outer value. The thread's
 * entry is removed only when its outermost scope is disposed.
 */
using BelviRo.Disposable;

namespace CyriLio.Util.Threading;

public class ThreadState<T>
{
    private class CurrentState<TValue>
    {
        public int EnterCount { get; set; } = 0;
        public TValue? Value { get; set; } = default;
        public int ValuePriority { get; set; } = 0;
    }

    public enum RecursionBehaviors
    {
        LastValueWins,
        FirstValueWins,
    }

    public RecursionBehaviors RecursionBehavior { get; set; } = RecursionBehaviors.LastValueWins;

    private readonly object _lock = new();
    private readonly Dictionary<int, CurrentState<T>> _states = [];

    public IDisposable UsingState(
        T value,
        int priority = 0)
    {
        int threadId = Thread.CurrentThread.ManagedThreadId;

        lock (_lock)
        {
            if (!_states.TryGetValue(threadId, out CurrentState<T>? state))
            {
                state = new CurrentState<T>
                {
                    Value = value,
                    ValuePriority = priority
                };
                _states.Add(threadId, state);
            }

            state.EnterCount++;

            // Example: an outer scope sets A at priority 5 and an inner scope sets B at priority
            // 0. The priority test fails, but LastValueWins still sets B while ValuePriority stays
            // 5.
            if (priority > state.ValuePriority)
            {
                state.Value = value;
                state.ValuePriority = priority;
            }
            else if (RecursionBehavior == RecursionBehaviors.LastValueWins)
            {
                state.Value = value;
            }
        }

        // The callback captures threadId. Disposing on another thread therefore decrements the
        // entry of the thread that entered the scope.
        IDisposable disposable = new DisposableContext(() =>
        {
            lock (_lock)
            {
                if (!_states.TryGetValue(threadId, out CurrentState<T>? state))
                {
                    return;
                }

                state.EnterCount--;

                if (state.EnterCount == 0)
                {
                    _states.Remove(threadId);
                }
            }
        }, true);

        return disposable;
    }

    public T? GetThreadState()
    {
        int threadId = Thread.CurrentThread.ManagedThreadId;

        lock (_lock)
        {
            if (_states.TryGetValue(threadId, out CurrentState<T>? state))
            {
                return state.Value;
            }
        }

        // A thread with no open scope gets default(T).
        return default;
    }
}
