using System.Collections.Concurrent;
using System.Runtime.ExceptionServices;

namespace CyriLio.Extensions;

/// <summary>
/// Provides extension methods for asynchronous iteration over collections with controlled parallelism.
/// </summary>
public static class ForEachAsyncExtension
{
    /// <summary>
    /// Wraps an <see cref="IEnumerable{T}"/> so the source is enumerated on a background task,
    /// placing at most <paramref name="bufferSize"/> items into an internal <see cref="BlockingCollection{T}"/>
    /// ahead of the consumer. The returned enumerable's consuming enumeration blocks on the queue,
    /// so the caller perceives a synchronous stream.
    /// </summary>
    /// <remarks>
    /// Use when the source is spindle-bound or otherwise capable of producing items faster than the consumer
    /// pays its per-item cost. While the consumer processes item N, the producer thread can be enumerating N+1.
    /// The pipeline is single-producer/single-consumer.
    ///
    /// The source is enumerated on the background producer thread. If the source is not thread-safe
    /// (e.g. shares <c>IDisposable</c> state with other consumers), wrapping forfeits that safety.
    /// </remarks>
    /// <param name="source">The source sequence to prefetch.</param>
    /// <param name="bufferSize">Maximum number of items to buffer ahead of the consumer. Must be &gt;= 1.</param>
    /// <param name="cancellationToken">
    /// Cancels the producer task and the consuming enumeration of the returned sequence.
    /// </param>
    /// <returns>An enumerable that pulls from the bounded producer queue.</returns>
    public static IEnumerable<T> PreBuffer<T>(this IEnumerable<T> source, int bufferSize,
        CancellationToken cancellationToken = default)
    {
        // The collection is bounded, so Add blocks once bufferSize items are waiting, which
        // throttles the producer. A bufferSize below 1 makes the BlockingCollection constructor
        // throw.
        var queue = new BlockingCollection<T>(bufferSize);
        var producerCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
        Exception? producerError = null;

        var producer = Task.Run(() =>
        {
            try
            {
                foreach (var item in source)
                {
                    // If the token is cancelled while Add is blocked on a full queue, Add throws
                    // OperationCanceledException; the finally block still completes the queue.
                    queue.Add(item, producerCts.Token);
                    if (producerCts.Token.IsCancellationRequested) break;
                }
            }
            catch (Exception ex)
            {
                producerError = ex;
            }
            finally
            {
                // Without CompleteAdding, the consumer would block forever after the last item or
                // after the source throws.
                queue.CompleteAdding();
            }
        }, cancellationToken);

        // The consuming enumeration is lazy. Cancelling the token makes it throw
        // OperationCanceledException instead of returning the remaining items.
        return ConsumeBuffered(queue, producer, producerCts, () => producerError, cancellationToken);
    }

    private static IEnumerable<T> ConsumeBuffered<T>(BlockingCollection<T> queue, Task producer,
        CancellationTokenSource producerCts, Func<Exception?> producerError, CancellationToken cancellationToken)
    {
        try
        {
            foreach (var item in queue.GetConsumingEnumerable(cancellationToken))
                yield return item;
            var error = producerError();
            if (error != null) ExceptionDispatchInfo.Capture(error).Throw();
        }
        finally
        {
            producerCts.Cancel();
            producer.ContinueWith(_ =>
            {
                queue.Dispose();
                producerCts.Dispose();
            }, TaskScheduler.Default);
        }
    }

    /// <summary>
    ///     Executes an asynchronous action for each item in a collection, with a limit on the number of concurrent tasks.
    /// </summary>
    /// <typeparam name="T">The type of items in the collection.</typeparam>
    /// <param name="items">The collection of items to process.</param>
    /// <param name="action">The asynchronous action to execute for each item.</param>
    /// <param name="maximumParallelization">
    ///     The maximum number of tasks that can run in parallel. Default is 100. Integer.MaxValue or -1 for unlimited.
    /// </param>
    /// <param name="cancellationToken">The token to monitor for cancellation requests.</param>
    /// <returns>A task that represents the completion of all asynchronous actions.</returns>
    /// <exception cref="OperationCanceledException">The task has been canceled.</exception>
    /// <exception cref="Exception">An exception thrown by a parallelized task is rethrown.</exception>
    public static async Task ForEachAsync<T>(this IEnumerable<T> items,
        Func<T, Task> action,
        int maximumParallelization = 100,
        CancellationToken cancellationToken = default)
    {
        var tasks = new HashSet<Task>();

        foreach (var item in items)
        {
            // The action runs synchronously on the loop thread up to its first await, so work
            // starts before the limit is checked.
            var task = action(item);
            bool shouldWait;
            lock (tasks)
            {
                tasks.Add(task);
                // The limit is tested for equality. The count is at least 1 here, so -1 or any
                // value of zero or below never matches, which means unlimited. For example, with a
                // limit of 3, the third task forces a wait before the fourth item is taken.
                shouldWait = tasks.Count == maximumParallelization;
            }

            if (shouldWait)
            {
                // Only one finished task is removed per wait, so the set holds limit - 1 tasks
                // before the next item is started.
                task = await Task.WhenAny(tasks);
                lock (tasks)
                {
                    tasks.Remove(task);
                }

                if (task.IsCanceled)
                    throw new OperationCanceledException();
                // When this throws, the other in-flight tasks are no longer awaited by this
                // method.
                if (task.IsFaulted)
                {
                    // Surface the original exception type to callers so they can distinguish
                    // e.g. transient I/O from cancellation/other failures.
                    throw task.Exception?.InnerException
                          ?? task.Exception
                          ?? new Exception("Parallel task faulted.");
                }
            }

            // Cancellation is checked only between items. Tasks that are already running are not
            // cancelled here.
            cancellationToken.ThrowIfCancellationRequested();
        }

        // If any remaining task faulted or was cancelled, WhenAll rethrows for it.
        await Task.WhenAll(tasks);
    }

    /// <summary>
    ///     Executes an asynchronous function that returns a boolean for each item in a collection, with a limit on the number
    ///     of concurrent tasks
    ///     and returns a boolean indicating if all tasks completed successfully.
    /// </summary>
    /// <typeparam name="T">The type of items in the collection.</typeparam>
    /// <param name="items">The collection of items to process.</param>
    /// <param name="func">
    ///     The asynchronous function to execute for each item. This function should return a boolean.
    /// </param>
    /// <param name="maximumParallelization">
    ///     The maximum number of tasks that can run in parallel. Default is 100. Integer.MaxValue or -1 for unlimited.
    /// </param>
    /// <param name="cancellationToken">The token to monitor for cancellation requests.</param>
    /// <returns>
    ///     A task that represents the asynchronous operation. The task result is a boolean that is true if all tasks succeeded,
    ///     otherwise false.
    /// </returns>
    /// <exception cref="OperationCanceledException">The task has been canceled.</exception>
    public static async Task<bool> ForEachAsync<T>(this IEnumerable<T> items,
        Func<T, Task<bool>> func,
        int maximumParallelization = 100,
        CancellationToken cancellationToken = default)
    {
        // The identity selector makes the first false result stop the run and return false.
        return await items.ForEachAsync(func, r => r, maximumParallelization, cancellationToken);
    }

    /// <summary>
    ///     Executes an asynchronous function that returns a boolean for each item in a collection, with a limit on the number
    ///     of concurrent tasks
    ///     and returns a boolean indicating if all tasks completed successfully.
    /// </summary>
    /// <typeparam name="T">The type of items in the collection.</typeparam>
    /// <typeparam name="TResult">The type of the task's result.</typeparam>
    /// <param name="items">The collection of items to process.</param>
    /// <param name="func">
    ///     The asynchronous function to execute for each item. This function should return a boolean.
    /// </param>
    /// <param name="processResult">Handle the result of each task. Default is null.</param>
    /// <param name="maximumParallelization">
    ///     The maximum number of tasks that can run in parallel. Default is 100.
    ///     Integer.MaxValue or -1 for unlimited.
    /// </param>
    /// <param name="cancellationToken">The token to monitor for cancellation requests.</param>
    /// <returns>
    ///     A task that represents the asynchronous operation. The task result is a boolean that is true if all tasks succeeded,
    ///     otherwise false.
    /// </returns>
    /// <exception cref="OperationCanceledException">One or more tasks have been canceled.</exception>
    public static async Task<bool> ForEachAsync<T, TResult>(this IEnumerable<T> items,
        Func<T, Task<TResult>> func,
        Func<TResult, bool>? processResult = null,
        int maximumParallelization = 100,
        CancellationToken cancellationToken = default)
    {
        // Same limit rule as the non-generic overload; an equality test means -1 is unlimited.
        var tasks = new HashSet<Task<TResult>>();
        foreach (var item in items)
        {
            var task = func(item);
            tasks.Add(task);

            if (tasks.Count == maximumParallelization)
            {
                task = await Task.WhenAny(tasks);
                tasks.Remove(task);

                if (task.IsCanceled)
                    throw new OperationCanceledException();
                if (task.IsFaulted)
                {
                    // Surface the original exception type to callers so they can distinguish
                    // e.g. transient I/O from cancellation/other failures.
                    throw task.Exception?.InnerException
                          ?? task.Exception
                          ?? new Exception("Parallel task faulted.");
                }
                var result = task.Result;
                // Returning false early leaves the other started tasks running without awaiting
                // them.
                if (processResult != null && !processResult(result))
                    return false;
            }

            cancellationToken.ThrowIfCancellationRequested();
        }

        // Results follow the set's enumeration order, which is not guaranteed to match the order
        // of the items.
        foreach (var result in await Task.WhenAll(tasks))
        {
            if (processResult != null && !processResult(result))
                return false;
            cancellationToken.ThrowIfCancellationRequested();
        }

        return true;
    }
}
