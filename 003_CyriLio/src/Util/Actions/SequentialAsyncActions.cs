/*
 * Serialises async actions so that each one starts only after every previously enqueued one has
 * finished, in enqueue order. The core EnqueueAndRunAsync keeps the last queued step in a shared
 * tail task and chains each new action onto it under a lock. Every other overload wraps its
 * arguments, plus a captured result variable for the result-returning forms, into a parameterless
 * Func<Task> and routes it through that core method. The task returned to a caller completes when
 * that caller's own action completes.
 */
using System;
using System.Threading.Tasks;
using Serilog;

namespace CyriLio.Util.Actions;

public class SequentialAsyncActions
{
    /// <summary>
    /// Guards reading and replacing _tail, so two concurrent enqueues cannot both chain onto the
    /// same tail and run in parallel.
    /// </summary>
    private readonly object _gate = new();
    /// <summary>
    /// Last step in the chain; it starts completed so the first action runs at once, is replaced by
    /// each enqueue and is never reset.
    /// </summary>
    private Task _tail = Task.CompletedTask;
    private static readonly global::Serilog.ILogger _logger = global::Serilog.Log.ForContext<SequentialAsyncActions>();

    public Task EnqueueAndRunAsync(Func<Task> action)
    {
        if (action == null) throw new ArgumentNullException(nameof(action));

        Task newTask;
        lock (_gate)
        {
            // ContinueWith without a status filter runs the next action whether the previous one
            // succeeded, faulted or was cancelled, so a failure does not block the queue and is
            // not carried into this step's task. CancellationToken.None means the step cannot be
            // skipped, and TaskScheduler.Default runs the action on the thread pool rather than in
            // the caller's context.
            newTask = _tail.ContinueWith(async _ =>
            {
                // Exceptions thrown here, whether synchronously or from the awaited task, fault
                // only this step's task.
                var t = action();
                if (t == null) throw new InvalidOperationException("The queued action returned null.");
                await t.ConfigureAwait(false);
            }, CancellationToken.None,
               TaskContinuationOptions.RunContinuationsAsynchronously,
               TaskScheduler.Default).Unwrap();

            // An action that enqueues on the same instance and awaits that result never finishes,
            // because the new step is chained behind the one doing the waiting.
            _tail = newTask;
        }
        return newTask;
    }

    #region パラメータなし（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<TResult>(Func<Task<TResult>> action)
    {
        // result is written inside the queued step and read only after that step completes; if the
        // action fails the await rethrows, so the default! placeholder is never returned.
        TResult result = default!;
        // This lambda is a Func<Task>, so it binds to the non-generic core overload.
        await EnqueueAndRunAsync(async () => { result = await action(); });
        return result;
    }

    #endregion

    #region パラメータ1つ（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<T, TResult>(Func<T, Task<TResult>> action, T param)
    {
        TResult result = default!;
        // Same pattern as the parameterless form; the remaining result-returning overloads differ
        // only in how many arguments are captured.
        await EnqueueAndRunAsync(async () => result = await action(param));
        return result;
    }

    #endregion

    #region パラメータ2つ（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<T1, T2, TResult>(Func<T1, T2, Task<TResult>> action, T1 param1, T2 param2)
    {
        TResult result = default!;
        await EnqueueAndRunAsync(async () => result = await action(param1, param2));
        return result;
    }

    #endregion

    #region パラメータ3つ（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<T1, T2, T3, TResult>(Func<T1, T2, T3, Task<TResult>> action, T1 param1, T2 param2, T3 param3)
    {
        TResult result = default!;
        await EnqueueAndRunAsync(async () => result = await action(param1, param2, param3));
        return result;
    }

    #endregion

    #region パラメータ4つ（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<T1, T2, T3, T4, TResult>(Func<T1, T2, T3, T4, Task<TResult>> action, T1 param1, T2 param2, T3 param3, T4 param4)
    {
        TResult result = default!;
        await EnqueueAndRunAsync(async () => result = await action(param1, param2, param3, param4));
        return result;
    }

    #endregion

    #region パラメータ5つ（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<T1, T2, T3, T4, T5, TResult>(Func<T1, T2, T3, T4, T5, Task<TResult>> action,
        T1 param1, T2 param2, T3 param3, T4 param4, T5 param5)
    {
        TResult result = default!;
        await EnqueueAndRunAsync(async () => result = await action(param1, param2, param3, param4, param5));
        return result;
    }

    #endregion

    #region パラメータ6つ（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<T1, T2, T3, T4, T5, T6, TResult>(Func<T1, T2, T3, T4, T5, T6, Task<TResult>> action,
        T1 param1, T2 param2, T3 param3, T4 param4, T5 param5, T6 param6)
    {
        TResult result = default!;
        await EnqueueAndRunAsync(async () => result = await action(param1, param2, param3, param4, param5, param6));
        return result;
    }

    #endregion

    #region パラメータ7つ（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<T1, T2, T3, T4, T5, T6, T7, TResult>(Func<T1, T2, T3, T4, T5, T6, T7, Task<TResult>> action,
        T1 param1, T2 param2, T3 param3, T4 param4, T5 param5, T6 param6, T7 param7)
    {
        TResult result = default!;
        await EnqueueAndRunAsync(async () => result = await action(param1, param2, param3, param4, param5, param6, param7));
        return result;
    }

    #endregion

    #region パラメータ8つ（戻り値あり）

    public async Task<TResult> EnqueueAndRunAsync<T1, T2, T3, T4, T5, T6, T7, T8, TResult>(Func<T1, T2, T3, T4, T5, T6, T7, T8, Task<TResult>> action,
        T1 param1, T2 param2, T3 param3, T4 param4, T5 param5, T6 param6, T7 param7, T8 param8)
    {
        TResult result = default!;
        await EnqueueAndRunAsync(async () => result = await action(param1, param2, param3, param4, param5, param6, param7, param8));
        return result;
    }

    #endregion

    #region パラメータ1つ（戻り値なし）

    public Task EnqueueAndRunAsync<T>(Func<T, Task> action, T param)
    {
        // Argument values are captured when this call is made, not when the action eventually
        // runs.
        return EnqueueAndRunAsync(() => action(param));
    }

    #endregion

    #region パラメータ2つ（戻り値なし）

    public Task EnqueueAndRunAsync<T1, T2>(Func<T1, T2, Task> action, T1 param1, T2 param2)
    {
        return EnqueueAndRunAsync(() => action(param1, param2));
    }

    #endregion

    #region パラメータ3つ（戻り値なし）

    public Task EnqueueAndRunAsync<T1, T2, T3>(Func<T1, T2, T3, Task> action, T1 param1, T2 param2, T3 param3)
    {
        return EnqueueAndRunAsync(() => action(param1, param2, param3));
    }

    #endregion

    #region パラメータ4つ（戻り値なし）

    public Task EnqueueAndRunAsync<T1, T2, T3, T4>(Func<T1, T2, T3, T4, Task> action, T1 param1, T2 param2, T3 param3, T4 param4)
    {
        return EnqueueAndRunAsync(() => action(param1, param2, param3, param4));
    }

    #endregion

    #region パラメータ5つ（戻り値なし）

    public Task EnqueueAndRunAsync<T1, T2, T3, T4, T5>(Func<T1, T2, T3, T4, T5, Task> action,
        T1 param1, T2 param2, T3 param3, T4 param4, T5 param5)
    {
        return EnqueueAndRunAsync(() => action(param1, param2, param3, param4, param5));
    }

    #endregion

    #region パラメータ6つ（戻り値なし）

    public Task EnqueueAndRunAsync<T1, T2, T3, T4, T5, T6>(Func<T1, T2, T3, T4, T5, T6, Task> action,
        T1 param1, T2 param2, T3 param3, T4 param4, T5 param5, T6 param6)
    {
        return EnqueueAndRunAsync(() => action(param1, param2, param3, param4, param5, param6));
    }

    #endregion

    #region パラメータ7つ（戻り値なし）

    public Task EnqueueAndRunAsync<T1, T2, T3, T4, T5, T6, T7>(Func<T1, T2, T3, T4, T5, T6, T7, Task> action,
        T1 param1, T2 param2, T3 param3, T4 param4, T5 param5, T6 param6, T7 param7)
    {
        return EnqueueAndRunAsync(() => action(param1, param2, param3, param4, param5, param6, param7));
    }

    #endregion

    #region パラメータ8つ（戻り値なし）

    public Task EnqueueAndRunAsync<T1, T2, T3, T4, T5, T6, T7, T8>(Func<T1, T2, T3, T4, T5, T6, T7, T8, Task> action,
        T1 param1, T2 param2, T3 param3, T4 param4, T5 param5, T6 param6, T7 param7, T8 param8)
    {
        return EnqueueAndRunAsync(() => action(param1, param2, param3, param4, param5, param6, param7, param8));
    }

    #endregion
}
