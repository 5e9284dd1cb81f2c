using System;
using System.Threading.Tasks;

namespace TeldeTo.Cloud.ClientLibrary.Extensions;

public static class TaskFactoryExtensions
{
    /// <summary>
    /// Runs the work on the factory and returns its result. Work cancelled by a timeout (the
    /// HttpClient timeout cancels with a TimeoutException inside) ends as a TimeoutException, so
    /// callers can catch it; a cancellation by the caller stays a cancellation.
    /// </summary>
    public static async Task<T> FromParallelAsync<T>(this TaskFactory factory, Func<Task<T>> func)
    {
        try
        {
            return await factory.StartNew(func).Unwrap();
        }
        catch (OperationCanceledException ex) when (ex.InnerException is TimeoutException)
        {
            throw new TimeoutException(ex.Message, ex);
        }
    }
}
