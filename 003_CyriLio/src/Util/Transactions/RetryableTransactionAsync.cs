/*
 * Async counterpart of RetryableTransaction. It awaits the state function before each attempt and
 * passes the constructor's cancellation token to the action. It retries when the shared
 * RetryableTransactionRetryException is thrown, whether by EnsureSameStateAsync or by the action.
 */
using Serilog;

namespace CyriLio.Util.Transactions;

public class RetryableTransactionAsync
{
    public interface IRetryableTransactionContextAsync
    {
        Task EnsureSameStateAsync();
    }

    private class RetryableTransactionContext(
        RetryableTransactionAsync parent,
        string? initialState)
        : IRetryableTransactionContextAsync
    {
        private readonly RetryableTransactionAsync _parent = parent;
        private readonly string? _initialState = initialState;

        public async Task EnsureSameStateAsync()
        {
            string? currentState = await _parent._computeStateAsync();
            if (currentState != _initialState)
            {
                throw new RetryableTransaction.RetryableTransactionRetryException(_initialState, currentState);
            }
        }
    }

    private static readonly ILogger Logger = Log.ForContext(typeof(RetryableTransactionAsync));

    private string? _initialState = null;
    private readonly Func<Task<string?>> _computeStateAsync;
    /// <summary>
    /// Set once at construction and passed unchanged to every attempt. The loop itself never checks
    /// it, so cancellation takes effect only through the action.
    /// </summary>
    private CancellationToken _cancellationToken;

    public RetryableTransactionAsync(
        Func<Task<string?>> computeStateAsync,
        CancellationToken cancellationToken = default)
    {
        _computeStateAsync = computeStateAsync;
        _cancellationToken = cancellationToken;
    }

    public async Task<T> RunAsync<T>(Func<IRetryableTransactionContextAsync, CancellationToken, Task<T>> action)
    {
        while (true)
        {
            // Unlike the sync version, the state is computed outside the try, so any exception it
            // throws ends RunAsync instead of retrying.
            _initialState = await _computeStateAsync();
            var ctx = new RetryableTransactionContext(this, _initialState);

            try
            {
                T result = await action(ctx, _cancellationToken);

                return result;
            }
            catch (RetryableTransaction.RetryableTransactionRetryException rtex)
            {
                Logger.Debug(rtex, "Detected state change. Retrying async transaction.");
            }
        }
    }

    /// <summary>
    /// Adapts a void-returning action to the generic loop by returning a dummy true.
    /// </summary>
    public async Task RunAsync(Func<IRetryableTransactionContextAsync, CancellationToken, Task> action)
        => await RunAsync(async (ctx, ct) =>
        {
            await action(ctx, ct);
            return true;
        });
}
