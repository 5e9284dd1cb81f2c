/*
 * Wraps the sequence of T results that comes back for a batch.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

using System.Collections.Generic;

internal class BatchReturnInfo<T>
{
    public IEnumerable<T> BatchResults { get; set; }
}
