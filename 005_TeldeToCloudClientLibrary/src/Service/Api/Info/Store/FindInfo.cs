/*
 * Abstract base that holds optional type, key and parent key strings for store requests.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

internal abstract class FindInfo
{
    public string? Type { get; set; }
    public string? Key { get; set; }
    public string? ParentKey { get; set; }
}
