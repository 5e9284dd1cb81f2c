/*
 * Request carrying a single Name string.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
internal class ThrottleInfo
{
    public string Name { get; set; }
}
