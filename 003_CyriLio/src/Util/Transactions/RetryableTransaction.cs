/*
 * Runs an action until it finishes without the watched state changing. Each attempt first takes a
 * state string from computeState. When the action calls EnsureSameState, the context recomputes
 * that string and throws RetryableTransactionRetryException if it differs. Run catches that
 * exception, logs it at debug level and starts a new attempt. There is no retry limit, so the loop
 * ends only on success or on any other exception. The static helpers build a fresh instance for
 * each call, and the async helpers hand off to RetryableTransactionAsync.
 */
using Serilog;

namespace CyriLio.Util.Transactions;

public class RetryableTransaction
{
    public class RetryableTransactionRetryException : Exception
    {
        /// <summary>
        /// The internal constructor means only code in this assembly can raise this exception.
        /// </summary>
        internal RetryableTransactionRetryException(
            string? initialState,
            string? currentState)
        {
            InitialState = initialState;
            CurrentState = currentState;
        }

        public string? InitialState { get; }
        public string? CurrentState { get; }

        public override string Message => $"The transaction state has changed. (InitialState={InitialState}, CurrentState={CurrentState})";
    }

    public interface IRetryableTransactionContext
    {
        void EnsureSameState();
    }

    private class RetryableTransactionContext(
        RetryableTransaction parent,
        string? initialState)
        : IRetryableTransactionContext
    {
        private readonly RetryableTransaction _parent = parent;
        private readonly string? _initialState = initialState;

        public void EnsureSameState()
        {
            string? currentState = _parent._computeState();
            // String equality is ordinal and treats two nulls as equal, so a state that stays null
            // never forces a retry.
            if (currentState != _initialState)
            {
                throw new RetryableTransactionRetryException(_initialState, currentState);
            }
        }
    }

    private static readonly ILogger Logger = Log.ForContext(typeof(RetryableTransaction));

    /// <summary>
    /// Each context keeps its own copy of the snapshot, so EnsureSameState compares against the
    /// attempt that created it.
    /// </summary>
    private string? _initialState = null;
    private readonly Func<string?> _computeState;

    public RetryableTransaction(Func<string?> computeState)
    {
        _computeState = computeState;
    }

    public static T Run<T>(
        Func<string?> computeState,
        Func<IRetryableTransactionContext, T> action)
    {
        RetryableTransaction txn = new(computeState);
        return txn.Run(action);
    }

    public static void Run(
        Func<string?> computeState,
        Action<IRetryableTransactionContext> action)
    {
        RetryableTransaction txn = new(computeState);
        txn.Run(action);
    }

    public static Task<T> RunAsync<T>(
        Func<Task<string?>> computeState,
        Func<RetryableTransactionAsync.IRetryableTransactionContextAsync, CancellationToken, Task<T>> action,
        CancellationToken cancellationToken = default)
    {
        RetryableTransactionAsync txn = new(computeState, cancellationToken);
        return txn.RunAsync(action);
    }

    public static Task RunAsync(
        Func<Task<string?>> computeState,
        Func<RetryableTransactionAsync.IRetryableTransactionContextAsync, CancellationToken, Task> action,
        CancellationToken cancellationToken = default)
    {
        RetryableTransactionAsync txn = new(computeState, cancellationToken);
        return txn.RunAsync(action);
    }

    public T Run<T>(Func<IRetryableTransactionContext, T> action)
    {
        while (true)
        {
            try
            {
                // computeState runs inside the try, so a retry exception thrown by it also leads
                // to a new attempt.
                _initialState = _computeState();
                var ctx = new RetryableTransactionContext(this, _initialState);
                T result = action(ctx);

                return result;
            }
            catch (RetryableTransactionRetryException ex)
            {
                // Only the retry exception is caught here; any other exception from computeState
                // or the action ends Run.
                Logger.Debug(ex, "Detected state change. Retrying transaction.");
            }
        }
    }

    /// <summary>
    /// Wraps the action in a function that returns a dummy true, so the same retry loop serves both
    /// forms.
    /// </summary>
    public void Run(Action<IRetryableTransactionContext> action)
        => Run(ctx =>
        {
            action(ctx);
            return true;
        });
}
