/*
 * Starts building a Lazy<T> value on the thread pool so later reads find it ready; factory
 * exceptions are logged as warnings, not rethrown.
 */
using Serilog;
namespace CyriLio.Util.Extensions
{
    public static class LazyExtensions
    {
        private static ILogger _logger = Log.ForContext(typeof(LazyExtensions));

        public static void StartInitialize<T>(this Lazy<T> lazy, CancellationToken cancellationToken = default)
        {
            // The token can only keep the task from starting; a build that has started runs to
            // completion.
            Task.Run(() =>
            {
                try
                {
                    _ = lazy.Value; // no bothering with cancellation, that would prolong the thread nonsensibly
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to initialize Lazy<{Type}>", typeof(T).Name);
                }
            }, cancellationToken);
        }
    }
}
