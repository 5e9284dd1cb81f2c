/*
 * Delete-all request that reuses every FindAllInfo field and adds none.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

internal class DeleteAllInfo : FindAllInfo
{
}
