/*
 * Keeps a shared per-T switch on while any entered BinaryScope<T> instance is alive: the first
 * entry calls EnableScope and the last disposal calls DisableScope. A derived constructor receives
 * an enter action through the out parameter and must invoke it to count the instance. Entry,
 * disposal and finalization all serialize on one lock per closed type T, and the finalizer
 * disposes instances that were never disposed explicitly.
 */
using Serilog;
namespace CyriLio.Util.Scopes
{
    /// <summary>
    /// Represents a generic C#-like scope block which can be nested, but remains active until all instances are disposed.
    /// </summary>
    /// <remarks>
    /// This class ensures that an associated scope-enabling mechanism remains activated while any nested instances exist,
    /// and is properly deactivated once all instances are disposed. A common use-case is enabling or disabling features
    /// based on whether a scope is present.
    /// </remarks>
    public abstract class BinaryScope
    {
        protected abstract void DisableScope();

        protected abstract void EnableScope();
    }

    public abstract class BinaryScope<T> : BinaryScope, IDisposable
    {
        /// <summary>
        /// Static fields exist once per closed generic type, so every subclass using the same T
        /// shares this count and lock. Example: enter A (1, EnableScope), enter B (2), dispose A
        /// (1), dispose B (0, DisableScope).
        /// </summary>
        private static int _counter;
        private static readonly ILogger _logger = Log.ForContext(typeof(BinaryScope<T>));
        private static readonly object _lock = new();

        private bool _disposed;
        private bool _entered;

        protected BinaryScope(out Action enterScopeAction)
        {
            enterScopeAction = () =>
            {
                lock (_lock)
                {
                    if (_disposed)
                        throw new ObjectDisposedException($"Cannot enter scope of type {typeof(T).FullName} after it has been disposed.");
                    if (_entered)
                        throw new InvalidOperationException("Scope has already been entered.");

                    _entered = true;
                    _counter++;

                    if (_counter == 1)
                        EnableScope();
                }
            };
        }

        ~BinaryScope()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            lock (_lock)
            {
                if (_disposed) return;
                _disposed = true;

                if (!disposing)
                {
                    _logger.Warning("BinaryScope of type {ScopeType} was not disposed properly; finalizer called.", typeof(T).FullName);
                }

                // Disposing an instance that was never entered throws, but _disposed is already
                // set, so a repeated Dispose returns quietly; the throw also skips
                // GC.SuppressFinalize, and the later finalizer returns at the _disposed check.
                if (!_entered)
                {
                    if (disposing)
                        throw new InvalidOperationException($"Attempted to dispose a scope of type {typeof(T).FullName} that was never entered.");
                    else
                    {
                        _logger.Warning("Attempted to finalize a scope of type {ScopeType} that was never entered.", typeof(T).FullName);
                        return;
                    }
                }

                _counter--;

                // A negative count is logged and reset to 0 without calling DisableScope.
                if (_counter < 0)
                {
                    _logger.Warning("Scope counter for type {ScopeType} went negative ({Counter}); resetting to 0.", typeof(T).FullName, _counter);
                    _counter = 0;
                }
                else if (_counter == 0)
                {
                    // DisableScope failures are logged so that disposal, which may be running on
                    // the finalizer thread, does not throw.
                    try
                    {
                        DisableScope();
                    }
                    catch (Exception ex)
                    {
                        _logger.Warning(ex, "Exception occurred while disabling scope of type {ScopeType}.", typeof(T).FullName);
                    }
                }
            }
        }
    }
}
