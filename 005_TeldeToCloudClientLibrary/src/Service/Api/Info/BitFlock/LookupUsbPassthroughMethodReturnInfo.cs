namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.BitFlock;

/// <summary>
/// Names the passthrough method to use.
/// </summary>
internal class LookupUsbPassthroughMethodReturnInfo
{
    public required string Method { get; init; }
}
