/*
 * Reply with an optional refresh token plus a user name and user id.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;

using System;

internal class LinkComputerReturnInfo
{
    public string? RefreshToken { get; set; }
    public string UserName { get; set; }
    public Guid UserId { get; set; }
}
