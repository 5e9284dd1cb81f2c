/*
 * Reply carrying a single DelayS value as a double.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
internal class ThrottleReturnInfo
{
    public double DelayS { get; set; }
}
