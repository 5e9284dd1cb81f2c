/*
 * Runs an async callback at fixed minute marks of every UTC hour until the token is cancelled.
 * RunMinutelyAsync checks the marks and options, then loops: it waits for the slot computed by
 * NextInstant and runs the callback. It then picks the following slot, either by walking through
 * every missed slot (catch-up) or by jumping to the first slot after the current time. Clock reads
 * and delays both go through the options' TimeProvider. Callback failures are logged and handed to
 * the optional error handler without stopping the loop.
 */
using Serilog;
using System.Runtime.CompilerServices;

namespace CyriLio.Util.Actions;


/// <summary>
/// 指定した分(minute)に単発+あとは毎回同じ分(上書き準拠)。
/// 1時間境界は「その時刻の分」から再開。
/// 返却値はTaskで、非同期に継続する。
/// </summary>
public static class ScheduledFuncAsync
{
    private static readonly global::Serilog.ILogger Logger = global::Serilog.Log.ForContext(typeof(ScheduledFuncAsync));

    /// <summary>
    /// minutes に指定された分（整数）に従って work を繰り返し実行する。
    /// 例）minutes = {15, 45} なら各時）xx:15 xx:45 に実行。
    /// CatchUpMissedTicks.Enabled=true なら「複数回まとめて呼び出し」（時刻は各 scheduled -> now まで進める）。
    /// false なら「最新のみ1回呼び出し」。
    /// </summary>
    public static async Task RunMinutelyAsync(
        IEnumerable<int> minutes,
        Func<DateTimeOffset,CancellationToken, Task> work,
        CancellationToken ct,
        RunOptions? options = null)
    {
        if (minutes is null) throw new ArgumentNullException(nameof(minutes));
        if (work is null) throw new ArgumentNullException(nameof(work));

        // When CatchUpMissedTicks is missing it is filled in on the options object itself, so a
        // caller-supplied RunOptions instance is modified; the null-forgiving access in the loop
        // relies on this.
        options ??= new RunOptions();
        options.CatchUpMissedTicks ??= new CatchupOptions();

        if (options.CatchUpMissedTicks is { MaximumCatchupCount: < 0 })
        {
            throw new ArgumentOutOfRangeException(nameof(CatchupOptions.MaximumCatchupCount), "Maximum catch-up count must be non-negative.");
        }
        // NextInstant returns the first mark later than a given time, so it needs the marks sorted
        // ascending; {45, 15, 45} becomes {15, 45}.
        var mins = minutes.Distinct().Order().ToArray();
        if (mins.Length == 0 || mins.Any(m => m < 0 || m > 59))
            throw new ArgumentOutOfRangeException(nameof(minutes), "Minutes must be in [0,59] and non-empty.");

        var timeProvider = options.TimeProvider ?? TimeProvider.System;
        var now = timeProvider.GetUtcNow();

        // 最初の対象時刻（同分のうち now より後のもの、なければ次時に最初の分）
        DateTimeOffset next = NextInstant(now, mins);
        // Read once before the loop; null means catch-up keeps going until the next slot lies in
        // the future.
        var catchUpLimit = options.CatchUpMissedTicks?.MaximumCatchupCount;

        // The loop has no normal exit, so the method only ends by throwing, usually the
        // cancellation exception from a token check or from Task.Delay.
        while (true)
        {
            // 1) next まで待つ（既に過ぎていれば即実行）
            ct.ThrowIfCancellationRequested();
            var delay = next - now;
            if (delay > TimeSpan.Zero)
            {
                // Delaying through the TimeProvider lets a fake provider advance time without real
                // waiting.
                await Task.Delay(delay, timeProvider, ct).ConfigureAwait(false);
            }

            // 2) 実行
            int catchUpCount = 0;

            // Example with marks {15, 45} and no limit: next is 10:15 but the clock reads 11:20.
            // Work runs for 10:15, 10:45 and 11:15 in turn, each call getting its own scheduled
            // time, and the inner loop stops once next becomes 11:45, which is later than now.
            if (options.CatchUpMissedTicks!.Enabled)
            {
                // 遅延していれば、到着した順に「複数回呼び出し」。時刻は各 scheduled -> now。
                // 走っている最中に遅延が発生する可能性があるので、都度計算。
                while (true)
                {
                    ct.ThrowIfCancellationRequested();
                    try
                    {
                        var lateness = timeProvider.GetUtcNow() - next;
                        Logger.Debug("Running scheduled work at {NextTime} (lateness: {Lateness})", next, lateness);
                        // 複数回: each call with time = that scheduled instant
                        await work(next, ct).ConfigureAwait(false);
                    }
                    catch (OperationCanceledException) when (ct.IsCancellationRequested)
                    {
                        // Rethrown only when this token is cancelled; an
                        // OperationCanceledException from any other source falls through to the
                        // general handler below.
                        throw;
                    }
                    catch (Exception ex)
                    {
                        Logger.Warning(ex, "Error executing scheduled work at {NextTime}", next);
                        if (options.ErrorHandler != null)
                        {
                            // A failing error handler is only logged, so the loop carries on to
                            // the next slot.
                            try { await options.ErrorHandler(ex).ConfigureAwait(false); }
                            catch (Exception handlerEx) 
                            { 
                                Logger.Warning(handlerEx, "Error in error handler for scheduled work at {NextTime}", next);
                            }
                        }
                    }

                    // 次を前に進める

                    next = NextInstant(next, mins);

                    // 更新後の時刻で「まだ遅延しているか」をチェック
                    now = timeProvider.GetUtcNow();
                    // With a limit of N, up to N + 1 calls run per catch-up pass. With limit 1 in
                    // the 11:20 example, 10:15 and 10:45 run, 11:15 is skipped, and the loop
                    // resumes at 11:45, the first slot after now.
                    if(catchUpLimit is { } catchUpLimitValue && catchUpCount >= catchUpLimit)
                    {
                        Logger.Information("Reached maximum catch-up count of {CatchUpLimit}. Stopping further catch-up.", catchUpLimit);
                        next = NextInstant(now, mins);
                        // 再ループに戻る前に遅延チェックをループ再突入で行う
                        break;
                    }
                    catchUpCount++;
                    if (next > now) break; // 追いつけた
                }
            }
            else
            {
                // 最新1回のみ実行し、以降は現在時刻から見た次スロットを対象にする。
                try
                {
                    var lateness = timeProvider.GetUtcNow() - next;
                    Logger.Debug("Running scheduled work at {NextTime} (lateness: {Lateness})", next, lateness);
                    await work(next, ct).ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    Logger.Warning(ex, "Error executing scheduled work at {NextTime}", next);
                    if (options.ErrorHandler != null) 
                    {
                        try 
                        { 
                            await options.ErrorHandler(ex).ConfigureAwait(false); 
                        } 
                        catch (OperationCanceledException) when (ct.IsCancellationRequested)
                        { 
                            throw; 
                        }
                        catch (Exception handlerEx) 
                        { 
                            Logger.Warning(handlerEx, "Error in error handler for scheduled work at {NextTime}", next);
                        }
                    }
                }

                // 実行時に now が大きく進んでいる可能性があるので、次を再計算
                now = timeProvider.GetUtcNow();
                // Slots that passed while work ran are dropped: with marks {15, 45}, a run for
                // 10:15 that ends at 10:50 is followed directly by 11:15.
                next = NextInstant(now, mins);
            }
        }
    }
    /// <summary>
    /// Returns the first mark strictly later than time within the same hour, or else the first mark
    /// of the following hour, always at second zero. Date and hour fields are taken from time as
    /// given and the result gets a zero offset, which matches the UTC values passed in here. Marks
    /// must be sorted ascending and non-empty. With {15, 45}, 10:44:30 gives 10:45 and 10:45:00
    /// exactly gives 11:15. 23:50 gives 00:15 of the next day, because AddHours carries the date
    /// forward.
    /// </summary>
    internal static DateTimeOffset NextInstant(DateTimeOffset time, int[] marks)
    {
        foreach (var minute in marks)
        {
            var candidate = new DateTimeOffset(time.Year, time.Month, time.Day, time.Hour, minute, 0, TimeSpan.Zero);
            if(candidate > time)
            {
                return candidate;
            }
        }
        var resetHour = time.AddHours(1);
        return new DateTimeOffset(resetHour.Year, resetHour.Month, resetHour.Day, resetHour.Hour, marks[0], 0, TimeSpan.Zero);
    }

    /// <summary>
    /// キャッチアップ処理のオプションをまとめた不変レコードです。
    /// スケジューラの再登録や検証（例：<see cref="RunMinutelyAsync"/>）で新しいインスタンスを生成できるよう、プロパティは init-only にしています。
    /// </summary>
    public record CatchupOptions(bool Enabled = false, int? MaximumCatchupCount = null)
    {
        /// <summary>
        /// キャッチアップ機能を有効にするかどうか。
        /// 各スケジュール点 -> now の間で発生した「見逃された実行」を個別に呼び出します。
        /// ネットワーク隔離や長時間の停止後に取りこぼしを補う用途に有効です。
        /// </summary>
        public bool Enabled { get; init; } = Enabled;

        /// <summary>
        /// 一度のキャッチアップ処理で許可するキャッチアップ回数の最大値。
        /// nullの場合は無制限。
        /// </summary>
        public int? MaximumCatchupCount { get; init; } = MaximumCatchupCount;
    }

    /// <summary>
    /// 再実行スケジューラ（例：<see cref="RunMinutelyAsync"/>）の実行オプションをまとめた不変レコードです。
    /// デフォルトインスタンスを返却したい場合は `new RunOptions()` を使用してください（フィールド初期化で冗長な "new X()`" を避けるために利用されます）。
    /// </summary>
    public record RunOptions(CatchupOptions? CatchUpMissedTicks = null, TimeProvider? TimeProvider = null, Func<Exception, Task>? ErrorHandler = null)
    {
        /// <summary>
        /// 時間取得に使用する <see cref="TimeProvider"/>。
        /// 既定値は <see cref="TimeProvider.System"/>。テスト時に差し替え可能です。
        /// </summary>
        public TimeProvider? TimeProvider { get; init; } = TimeProvider;

        /// <summary>
        /// work 内で例外が発生した際に呼び出すハンドラ。非同期で処理可能です。
        /// </summary>
        public Func<Exception, Task>? ErrorHandler { get; init; } = ErrorHandler;

        /// <summary>
        /// <see cref="CatchupOptions"/> を参照して、下位登録時点で遅延がある場合のキャッチアップ動作を制御します。
        /// 内部で書き換えが発生する可能性があるため、初期化後にmut不可(internal set)としています。
        /// </summary>
        public CatchupOptions? CatchUpMissedTicks { get; internal set; } = CatchUpMissedTicks;
    }
}
