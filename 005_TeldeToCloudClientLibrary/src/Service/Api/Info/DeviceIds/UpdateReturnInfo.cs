/*
 * Reply carrying a single Updated flag, which defaults to false.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.DeviceIds;

internal class UpdateReturnInfo
{
    public bool Updated { get; set; }
}
