/*
 * Runs an action while holding a named system mutex derived from a caller's key, so that across
 * processes only one caller with the same key runs it at a time. The key is hashed into the mutex
 * name. On Windows the name gets the Global prefix so that it is shared across sessions. The mutex
 * is released only if it was acquired, and is always disposed.
 */
using Serilog;
using Serilog.Core;
using System;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace CyriLio.Extensions;
public static class ThreadingExtensions
{
    private static readonly ILogger _logger = Log.ForContext(typeof(ThreadingExtensions));

    /// <summary>
    /// Synchronizes access to section of code using a <see cref="Mutex"/>.
    /// </summary>
    /// <param name="action"></param>
    /// <param name="uniqueKey"></param>
    /// <exception cref="ArgumentNullException"></exception>
    /// <exception cref="ArgumentException"></exception>
    public static void RunMutuallyExclusive(this Action action, string uniqueKey)
    {
        if (action is null)
        {
            throw new ArgumentNullException(nameof(action));
        }
        if (string.IsNullOrEmpty(uniqueKey))
        {
            throw new ArgumentException("The unique key must not be null or empty.", nameof(uniqueKey));
        }
        // Hashing turns a key of any length or characters into a fixed 64-character hex name.
        using (var sha256 = SHA256.Create())
        {
            var keyBytes = Encoding.UTF8.GetBytes(uniqueKey);
            var hashBytes = sha256.ComputeHash(keyBytes);
            uniqueKey = Convert.ToHexString(hashBytes);
        }
        var mutexName = OperatingSystem.IsWindows() ? @"Global\" + uniqueKey : uniqueKey;
        Mutex? mutex = null;
        var mutexAcquired = false;
        try
        {
            mutex = new Mutex(false, mutexName);
            try
            {
                // Waits without a timeout until the mutex is owned.
                _ = mutex.WaitOne();
            }
            catch (AbandonedMutexException)
            {
                // An abandoned mutex is still granted to this thread, so execution continues as
                // acquired.
                _logger.Warning("An abandoned mutex was detected.");
            }
            mutexAcquired = true;
            action();
        }
        finally
        {
            if (mutex is not null)
            {
                // The release also runs when the action throws, but is skipped if construction or
                // waiting failed first.
                if (mutexAcquired)
                {
                    mutex.ReleaseMutex();
                }
                mutex.Dispose();
            }
        }
    }
}
