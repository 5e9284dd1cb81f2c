using Serilog;
namespace CyriLio.Util.Scopes
{
    /// <summary>
    /// Represents a scope which is enabled based on a dynamically evaluated condition, ensuring that the scope's lifetime
    /// corresponds to the dynamic condition's result.
    /// </summary>
    public sealed class ConditionalScope : IDisposable
    {
        private static readonly ILogger _logger = Log.ForContext<ConditionalScope>();

        /// <summary>
        /// Indicates when relative to the evaluation cycle the scope evaluation takes place.
        /// </summary>
        public enum EvaluationOrigin
        {
            Initial,
            Deferred,
            External
        }

        #region Fields and Properties

        /// <summary>
        /// Holds the scope open while the condition is true and disposes it once it turns false,
        /// checking again on each timer tick.
        /// </summary>
        private readonly Func<bool> _conditionFunc;
        private readonly Func<EvaluationOrigin, IDisposable> _scopeCreateFunc;
        private readonly Timer _timer;
        private IDisposable? _scope;
        private readonly object _lock = new object();

        #endregion

        #region Constructor and Methods

        private bool _disposed;

        /// <summary>
        /// Initializes and evaluates a conditional scope depending on a dynamic condition.
        /// </summary>
        /// <param name="conditionFunc">
        /// Decides, based on information at the time of evaluation, whether the created scope should exist.<br />
        /// <b>Restriction:</b> This method should never throw.<br />
        /// <b>Guarantee:</b> Mutually exclusive execution.<br />
        /// </param>
        /// <param name="scopeCreateFunc">
        /// Creates a scope in which targeted objects can be created or configured.<br />
        /// If <paramref name="deferInitial" /> is not <c>true</c> it can generally be expected that it is executed on the calling thread.<br />
        /// <b>Restriction:</b> If the returned disposable is expected to be non-null it should not throw.<br />
        /// <b>Guarantee:</b> Mutually exclusive execution.<br />
        /// </param>
        /// <param name="conditionEvaluationPeriodicity">
        /// Duration of time between (starting) condition evaluations.
        /// </param>
        /// <param name="deferInitial">
        /// Whether the initial condition evaluation is deferred (executed after the construction).
        /// </param>
        /// <exception cref="ArgumentNullException">
        /// If <paramref name="conditionFunc">scopeConditionFunc</paramref> or <paramref name="scopeCreateFunc">scopeCreateFunc</paramref> is <c>null</c>.
        /// </exception>
        public ConditionalScope(
            Func<bool> conditionFunc,
            Func<EvaluationOrigin, IDisposable> scopeCreateFunc,
            TimeSpan conditionEvaluationPeriodicity,
            bool deferInitial = false)
        {
            _conditionFunc = conditionFunc ?? throw new ArgumentNullException(nameof(conditionFunc));
            _scopeCreateFunc = scopeCreateFunc ?? throw new ArgumentNullException(nameof(scopeCreateFunc));

            if (conditionEvaluationPeriodicity <= TimeSpan.Zero)
                throw new ArgumentOutOfRangeException(
                    nameof(conditionEvaluationPeriodicity),
                    conditionEvaluationPeriodicity,
                    "The evaluation periodicity must be greater than zero.");

            // We perform an initial evaluation instead of allowing the timer to naturally do so some time after the constructor finished.
            if (!deferInitial)
            {
                // Evaluated before the timer exists, so the first creation runs on the calling
                // thread, and the timer's first tick comes one full period later.
                EvaluateCondition(EvaluationOrigin.Initial);
                _timer = new Timer(
                    _ => EvaluateCondition(EvaluationOrigin.Deferred),
                    null,
                    conditionEvaluationPeriodicity,
                    conditionEvaluationPeriodicity);
            }
            else
                _timer = new Timer(
                    _ => EvaluateCondition(EvaluationOrigin.Deferred),
                    null,
                    TimeSpan.Zero,
                    conditionEvaluationPeriodicity);
        }

        /// <summary>
        /// Schedules the re-evaluation of a <see cref="ConditionalScope">ConditionalScope</see><br />
        /// This can be used to accelerate condition updates, which does not discard that the condition will be evaluated anyway on the regular periodicity.
        /// </summary>
        /// <param name="defer">
        /// Whether to execute the evaluation in a deferred manner.
        /// </param>
        public void ReEvaluate(bool defer = false)
        {
            // A deferred re-check is tagged Deferred like timer ticks; only synchronous calls are
            // tagged External.
            if (defer)
                // Fire-and-forget: the caller does not wait for the evaluation or inspect its success.
                _ = Task.Run(() => EvaluateCondition(EvaluationOrigin.Deferred));
            else
                EvaluateCondition(EvaluationOrigin.External);
        }

        private void EvaluateCondition(EvaluationOrigin origin)
        {
            // One lock serialises timer ticks, ReEvaluate and Dispose, which gives the condition
            // and create delegates mutually exclusive execution.
            lock (_lock)
            {
                if (_disposed)
                    return;

                bool isMatch;
                try
                {
                    isMatch = _conditionFunc();
                }
                catch (Exception e)
                {
                    // The thread-sensitive context of this function and its call sequence leave little room for sensible action beyond logging.
                    _logger.Warning(e, "Exception occurred while evaluating the condition; leaving the scope unchanged.");
                    // A throwing condition leaves an existing scope open and does not create a
                    // missing one.
                    return;
                }

                // Scopes are created only on a change from no scope to a match, so a steady true
                // result never creates a second one.
                if (isMatch && _scope == null)
                {
                    try
                    {
                        _scope = _scopeCreateFunc(origin);
                    }
                    catch (Exception e)
                    {
                        // If creation throws, _scope stays null and the next evaluation tries
                        // again.
                        _logger.Warning(e, "Exception occurred while creating the underlying scope.");
                    }
                }
                else if (!isMatch && _scope != null)
                    DisposeScope();
            }
        }

        private void DisposeScope()
        {
            try
            {
                _scope?.Dispose();
            }
            catch (Exception e)
            {
                _logger.Warning(e, "Exception occurred while disposing the underlying scope.");
            }
            finally
            {
                // Cleared even when Dispose throws, so a failing scope is not disposed again and a
                // later match can create a fresh one.
                _scope = null;
            }
        }

        /// <summary>
        /// Disposes the potentially created <see cref="IDisposable">scope</see> and stops the timer which determines the condition evaluation cycle.
        /// </summary>
        public void Dispose()
        {
            lock (_lock)
            {
                if (_disposed)
                    return;
                // Set inside the lock before stopping the timer, so a tick that is already queued
                // sees it and returns without creating a scope.
                _disposed = true;

                _timer.Dispose();
                DisposeScope();
            }
        }

        #endregion
    }
}
