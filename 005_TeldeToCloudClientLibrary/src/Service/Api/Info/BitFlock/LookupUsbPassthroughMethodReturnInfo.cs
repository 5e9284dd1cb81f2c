/*
 * Reply with a required Method string, an optional message, and a RetryAfter span that reads zero
 * when unset.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.BitFlock;

using System;

internal class LookupUsbPassthroughMethodReturnInfo
{
    public required string Method { get; init; }
    public string? ReturnMessage { get; init; }
    public TimeSpan RetryAfter { get; init; }
}
