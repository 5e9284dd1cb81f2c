using System.Diagnostics;

namespace TeldeTo.Cloud.Troubleshoot;

internal static class RunningMutex
{
    #region Vars

    private static readonly Serilog.ILogger _logger = Serilog.Log.ForContext(typeof(RunningMutex));

    #endregion

    #region Methods

    internal static bool GetNoMutex(System.CommandLine.ParseResult parseResult)
    {
        // --no-mutex is honoured only when the parse had no errors, so a malformed command line
        // still takes the mutex.
        return parseResult.Errors.Count == 0 && parseResult.RootCommandResult.GetValue<bool>("--no-mutex");
    }

    /// <summary>
    /// Runs a function in a mutually exclusive way using a named mutex.
    /// </summary>
    /// <param name="cliParseResult"></param>
    /// <param name="funcAsync"></param>
    /// <returns>True on success, false if another process is already running.</returns>
    internal static async Task<bool> RunMutuallyExclusiveAsync(
        System.CommandLine.ParseResult cliParseResult,
        Func<CancellationToken, Task> funcAsync,
        CancellationToken cancellationToken = default)
    {
        if (GetNoMutex(cliParseResult))
        {
            _logger.Information("Running without mutual exclusion.");
            await funcAsync(cancellationToken);
            return true;
        }

        return await RunMutuallyExclusiveMutexAsync(funcAsync, cancellationToken);
    }

    /// <summary>
    /// Runs a function in a mutually exclusive way using a named mutex.
    /// </summary>
    /// <param name="funcAsync"></param>
    /// <returns>True on success, false if another process is already running.</returns>
    private static async Task<bool> RunMutuallyExclusiveMutexAsync(
        Func<CancellationToken, Task> funcAsync,
        CancellationToken cancellationToken = default)
    {
        var mutexName = GetMutexName();

        System.Threading.Mutex? mutex = null;
        var ownsMutex = false;
        // The timeout is read once per run and bounds the whole wait below.
        var waitTimeout = Settings.GetWaitForAlreadyRunningTimeoutWithVariance();

        try
        {
            // Create a named mutex that is not initially owned.
            mutex = new Mutex(false, mutexName, new NamedWaitHandleOptions()
            {
                // Share the mutex across all users and sessions.
                CurrentUserOnly = false,
                CurrentSessionOnly = false,
            });

            // Try to take control of the mutex.
            try
            {
                if (!mutex.WaitOne(0))
                {
                    // This loop sets out to accomplish two things:
                    // 1. Wait up to X time for the mutex to be released (while watching for CTRL+C/cancellation)
                    // 2. How often we check for cancellation (500ms)
                    _logger.Warning("Unable to obtain mutex. Another instance is already running. Waiting {waitTimeout}...", waitTimeout);
                    var stopwatch = Stopwatch.StartNew();

                    // The timeout is checked only between 500 ms waits, so a 30 s timeout can run
                    // to about 30.5 s; cancellation is also noticed only at that pace.
                    while (!mutex.WaitOne(500))
                    {
                        if (stopwatch.Elapsed >= waitTimeout)
                        {
                            _logger.Warning("Unable to obtain mutex within timeout ({waitTimeout}). Another instance is still running.", waitTimeout);
                            // The mutex is not owned here, so the finally block only disposes it.
                            return false;
                        }

                        cancellationToken.ThrowIfCancellationRequested();
                    }

                    _logger.Information("Mutex obtained after waiting {elapsed}. Continuing.", stopwatch.Elapsed);
                }
            }
            catch (AbandonedMutexException)
            {
                // The other instance of the app may have crashed.
                _logger.Warning("An abandoned mutex was detected.");
            }

            // Set only after acquisition so the finally block releases only an owned mutex; the
            // function is then run synchronously because a mutex must be released by the thread
            // that acquired it.
            ownsMutex = true;

            // Run the requested function while we own the mutex.
            funcAsync(cancellationToken).GetAwaiter().GetResult();

            // If we get here, we successfully ran the function and next we need to release the mutex.
            return true;
        }
        finally
        {
            if (mutex != null)
            {
                if (ownsMutex)
                    mutex.ReleaseMutex();

                mutex.Dispose();
            }
        }
    }

    #endregion

    #region Helper Methods

    private static string GetMutexName()
    {
        // Every instance must build the same name, or instances stop excluding each other.
        return @"Global\TeldeTo.Cloud.Troubleshoot-279793B2-B080-477E-A71A-A2A744E72CBC";
    }

    #endregion
}
