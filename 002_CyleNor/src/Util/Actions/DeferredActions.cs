/*
 * Collects delegates with their arguments from any thread and runs them later, in the order they
 * were queued, when RunAllQueued is called.
 */
using System.Collections.Concurrent;

namespace CyleNor.Util.Actions
{
    public class DeferredActions
    {
        ConcurrentQueue<Tuple<Delegate, object?[]?>> _actions = new();

        public void Enqueue(Action action)
        {
            // A null argument array is what DynamicInvoke takes for a delegate with no parameters.
            _actions.Enqueue(new(action, null));
        }

        public void Enqueue<T>(Action<T> action, T param)
        {
            _actions.Enqueue(new(action, new object?[] { param }));
        }

        public void Enqueue<T1, T2>(Action<T1, T2> action, T1 param1, T2 param2)
        {
            _actions.Enqueue(new(action, new object?[] { param1, param2 }));
        }

        public void Enqueue<T1, T2, T3>(Action<T1, T2, T3> action, T1 param1, T2 param2, T3 param3)
        {
            _actions.Enqueue(new(action, new object?[] { param1, param2, param3 }));
        }

        public void Enqueue<T1, T2, T3, T4>(Action<T1, T2, T3, T4> action, T1 param1, T2 param2, T3 param3, T4 param4)
        {
            _actions.Enqueue(new(action, new object?[] { param1, param2, param3, param4 }));
        }

        public void Enqueue<T1, T2, T3, T4, T5>(Action<T1, T2, T3, T4, T5> action, T1 param1, T2 param2, T3 param3, T4 param4, T5 param5)
        {
            _actions.Enqueue(new(action, new object?[] { param1, param2, param3, param4, param5 }));
        }

        public void RunAllQueued()
        {
            // Drains until the queue is empty, so actions queued during the run also run in this
            // call. DynamicInvoke wraps an action's exception in TargetInvocationException, which
            // stops the loop and leaves later actions queued for the next call.
            while (_actions.TryDequeue(out var tuple))
                tuple.Item1.DynamicInvoke(tuple.Item2);
        }
    }
}
