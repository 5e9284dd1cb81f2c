/*
 * Wraps a sequence of T items in one Batch property so they travel together.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

using System.Collections.Generic;

internal class BatchInfo<T>
{
    public IEnumerable<T> Batch { get; set; }
}
