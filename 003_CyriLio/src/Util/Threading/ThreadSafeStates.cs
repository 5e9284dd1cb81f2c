/*
 * Keeps one enum state behind a lock so that threads can test and switch it as an atomic step.
 * TryEnterState moves to a new state and returns true only when the current state was different.
 * Overloads that take a disposed state throw ObjectDisposedException while the object is in that
 * state. The out overloads read the previous or current value under the same lock as the check.
 */
namespace CyriLio.Util.Threading;

public class ThreadSafeStates<TStates>
    where TStates : Enum
{
    /// <summary>
    /// Monitor locks are re-entrant, so public methods can hold this lock and still call Check or
    /// CheckSet, which take it again.
    /// </summary>
    private object _lock = new();
    private TStates _state;

    public ThreadSafeStates(TStates initialState = default!)
    {
        _state = initialState;
    }

    /// <summary>
    /// Already being in newState returns false and leaves the state alone. For example, Active to
    /// Stopped returns true, and a second Stopped request returns false.
    /// </summary>
    public bool TryEnterState(TStates newState)
    {
        return CheckSet(
            s => !EqualityComparer<TStates>.Default.Equals(s, newState),
            (s, r) => r,
            newState);
    }

    public bool TryEnterState(
        TStates newState,
        out TStates previousState)
    {
        // Holding the lock across the read and the CheckSet call means no other thread can change
        // the state between them, so previousState is the value that was tested.
        lock (_lock)
        {
            previousState = _state;

            return CheckSet(
                s => !EqualityComparer<TStates>.Default.Equals(s, newState),
                (s, r) => r,
                newState);
        }
    }

    public bool TryEnterState(
        TStates newState,
        TStates disposedState)
    {
        lock (_lock)
        {
            // The disposed check sits inside the same lock as the switch, so the state cannot
            // become disposed between the two steps.
            if (CheckIsInState(disposedState))
            {
                throw new ObjectDisposedException($"Cannot enter '{newState}' state. The object has been disposed.");
            }

            return CheckSet(
                s => !EqualityComparer<TStates>.Default.Equals(s, newState),
                (s, r) => r,
                newState);
        }
    }

    public bool TryEnterState(
        TStates newState,
        TStates disposedState,
        out TStates previousState)
    {
        lock (_lock)
        {
            if (CheckIsInState(disposedState))
            {
                throw new ObjectDisposedException($"Cannot enter '{newState}' state. The object has been disposed.");
            }

            previousState = _state;

            return CheckSet(
                s => !EqualityComparer<TStates>.Default.Equals(s, newState),
                (s, r) => r,
                newState);
        }
    }

    public bool CheckIsInState(TStates state)
    {
        return Check(
            s => EqualityComparer<TStates>.Default.Equals(s, state));
    }

    public bool CheckIsInState(
        TStates state,
        out TStates currentState)
    {
        lock (_lock)
        {
            currentState = _state;

            return Check(
                s => EqualityComparer<TStates>.Default.Equals(s, state));
        }
    }

    public bool CheckIsNotInStates(params TStates[] states)
    {
        // A null list counts as empty, so the check then returns true.
        states ??= [];

        return Check(
            s => !states.Contains(s));
    }

    public bool CheckIsNotInStates(IEnumerable<TStates> states)
    {
        states ??= Enumerable.Empty<TStates>();

        return Check(
            s => !states.Contains(s));
    }

    public void CheckIsDisposed(TStates disposedState)
    {
        if (CheckIsInState(disposedState))
        {
            throw new ObjectDisposedException($"The object has been disposed.");
        }
    }

    private bool Check(Func<TStates, bool> isSet)
    {
        lock (_lock)
        {
            return isSet(_state);
        }
    }

    /// <summary>
    /// wasSet gives the result from the current state, and shouldSet decides from that state and
    /// result whether to store newState. Every caller shown passes (s, r) =&gt; r, so a write
    /// happens only when the result is true.
    /// </summary>
    private bool CheckSet(
        Func<TStates, bool> wasSet,
        Func<TStates, bool, bool> shouldSet,
        TStates newState)
    {
        lock (_lock)
        {
            var result = wasSet(_state);

            if (shouldSet(_state, result))
            {
                _state = newState;
            }

            return result;
        }
    }
}
