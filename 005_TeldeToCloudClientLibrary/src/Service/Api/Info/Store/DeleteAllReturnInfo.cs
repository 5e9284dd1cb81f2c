/*
 * Reply reporting, as a long, how many entries were deleted.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

internal class DeleteAllReturnInfo
{
    public long DeletedCount { get; set; }
}
