/*
 * Reply with an optional new refresh token, an optional access token, and an ExpiresAfter span
 * that reads zero when unset.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;

using System;

internal class GetAccessTokenReturnInfo
{
    public string? NewRefreshToken { get; set; }
    public string? AccessToken { get; set; }
    public TimeSpan ExpiresAfter { get; set; }
}
