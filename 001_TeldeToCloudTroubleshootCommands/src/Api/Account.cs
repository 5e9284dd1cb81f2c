/*
 * Wraps the account user-info endpoint. GetUserInfoAsync sends an authenticated GET through
 * ApiBase and deserializes the JSON reply into UserInfoReturn.
 */
using TeldeTo.Cloud.TroubleshootCommands.Api.Plumbing;
using Serilog;

namespace TeldeTo.Cloud.TroubleshootCommands.Api;

internal class Account : ApiBase
{
    private const string ApiBasePath = "/OAuth2/v1/Account";

    private static readonly ILogger _logger = Log.ForContext<Account>();
    
    #region Entities

    public class UserInfoReturn
    {
        public string Id { get; set; }
        public string UserName { get; set; }
    }

    #endregion

    #region Requests

    // /OAuth2/v1/Account/UserInfo
    public System.Threading.Tasks.Task<UserInfoReturn> GetUserInfoAsync(
        System.Threading.CancellationToken cancellationToken = default
    )
    {
        // A non-success status throws inside ApiBase, so callers get a result, null for a JSON
        // null body, or an exception.
        return InvokeApiAsync<UserInfoReturn>(
            "GET",
            $"{ApiBasePath}/UserInfo",
            cancellationToken
        );
    }

    #endregion
}
