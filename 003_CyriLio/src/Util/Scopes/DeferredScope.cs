using Serilog;
namespace CyriLio.Util.Scopes
{
    /// <summary>
    /// Represents a deferred scope which in a thread-safe manner starts generating its underlying scope after the construction.<br />
    /// The scope of the underlying scope should remain valid regardless of whether the constructed scope lived shorter or longer.
    /// </summary>
    public sealed class DeferredScope : IDisposable
    {
        private static readonly ILogger _logger = Log.ForContext<DeferredScope>();

        #region Fields and Properties

        /// <summary>
        /// Builds its inner scope on a thread-pool thread so the constructor returns at once; the
        /// inner scope is disposed only once, by whichever side finishes last.
        /// </summary>
        private IDisposable? _scope;
        private bool _disposed;

        /// <summary>
        /// Gets the underlying scope.
        /// </summary>
        public IDisposable? Scope
        {
            get
            {
                lock (_lock)
                    return _scope;
            }
        }

        private readonly object _lock = new object();

        #endregion

        #region Constructor and Methods

        /// <summary>
        /// Initializes a deferred scope to deal with exceptions coming from the underlying scope creation method.
        /// </summary>
        /// <param name="scopeCreateFunc">
        /// Should create the underlying scope in which targeted objects may be created.<br />
        /// This method is not expected to throw exceptions.<br />
        /// It is not expected that it is or will be executed on the calling thread.<br />
        /// <b>Restriction:</b> This method should never throw.<br />
        /// <b>Guarantee:</b> Mutually exclusive execution.<br />
        /// </param>
        /// <exception cref="ArgumentNullException">
        /// If <paramref name="scopeCreateFunc">scopeCreateFunc</paramref> is <c>null</c>.
        /// </exception>
        /// <remarks>
        /// Can return <c>null</c> in which case the underlying scope is <c>null</c>.
        /// </remarks>
        public DeferredScope(Func<IDisposable> scopeCreateFunc)
        {
            ArgumentNullException.ThrowIfNull(scopeCreateFunc, nameof(scopeCreateFunc));

            // Fire-and-forget: Dispose may run before the task starts, which the early _disposed
            // check covers.
            _ = Task.Run(() => CreateScope(scopeCreateFunc));
        }

        private void CreateScope(Func<IDisposable> scopeCreateFunc)
        {
            lock (_lock)
            {
                if (_disposed)
                    return;
            }

            // The factory runs outside the lock, so a slow factory does not block Dispose or the
            // Scope getter.
            IDisposable? scope;
            try
            {
                scope = scopeCreateFunc();
            }
            catch (Exception e)
            {
                _logger.Warning(e, "Exception occurred while creating the deferred scope.");
                return;
            }

            // A null result counts as no scope; there is nothing to store or dispose.
            if (scope == null)
                return;

            // Acquire the lock and finalize the decision to be disposed first, without disposing inside.
            bool disposeNow;
            lock (_lock)
            {
                // Needed in case the scope is disposed in the meantime.
                disposeNow = _disposed;
                if (!disposeNow)
                    _scope = scope;
            }

            // If the scope is disposed in the meantime, we'll have to deal with it ourselves.
            if (disposeNow)
                DisposeScope(scope);
        }

        /// <summary>
        /// Disposes the underlying scope, if not <c>null</c>.
        /// </summary>
        public void Dispose()
        {
            IDisposable? scope;

            lock (_lock)
            {
                if (_disposed)
                    return;
                _disposed = true;

                // Making sure no object will be disposed twice, because CreateScope (currently) is not interested in blocking or failing this method.
                scope = _scope;
                _scope = null;
            }

            // Disposed outside the lock, so a slow or reentrant inner Dispose cannot deadlock with
            // CreateScope.
            if (scope != null)
                DisposeScope(scope);
        }

        private static void DisposeScope(IDisposable scope)
        {
            try
            {
                scope.Dispose();
            }
            catch (Exception e)
            {
                // The thread-sensitive context of this function and its call sequence leave little room for sensible action beyond logging.
                _logger.Warning(e, "Exception occurred while disposing the deferred scope.");
            }
        }

        #endregion
    }
}
