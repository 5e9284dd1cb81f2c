/*
 * Request pairing an installation id with a refresh token string.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;

using System;

internal class GetAccessTokenInfo
{
    public Guid InstallationId { get; set; }
    public string RefreshToken { get; set; }
}
