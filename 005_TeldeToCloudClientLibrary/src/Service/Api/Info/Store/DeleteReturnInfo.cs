/*
 * Reply holding a DeleteResults value; an unset Result reads as NotFound, the enum's zero value.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

internal class DeleteReturnInfo
{
    public DeleteResults Result { get; set; }

    public enum DeleteResults
    {
        NotFound = 0,
        NotDeletedNewerExists = 1,
        NotDeletedReadOnly = 2,
        Deleted = 3
    }
}
