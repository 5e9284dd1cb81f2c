namespace TeldeTo.Cloud.ClientLibrary.Service.Api;

using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Troubleshoot;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

/// <summary>
/// Support for making make Troubleshoot related requests to the TeldeTo Cloud API.
/// </summary>
internal class Troubleshoot : TokenHttpApiBase
{
    /// <summary>
    /// Gets the API segment related to Troubleshoot.
    /// </summary>
    protected override Uri BaseUri => new("https://" + Naming.Host + "/Api/v4/Troubleshoot");

    /// <summary>
    /// Posts the request and returns the server's upload target. A null result from the request
    /// block becomes an exception, so callers never receive null.
    /// </summary>
    public async Task<GetSubmissionUrlReturnInfo> GetSubmissionUrl(GetSubmissionUrlInfo info, CancellationToken cancellationToken)
    {
        return await RequestBlockAsync<GetSubmissionUrlReturnInfo>(HttpMethod.Post, GetFullUrl("/GetSubmissionUrl"),
            async request =>
            {
                // The JSON body must be attached before the response is awaited, because both run
                // inside the same request block.
                SendJson(request, info);
                return await GetJsonResponseAsync<GetSubmissionUrlReturnInfo>(request, null, null, cancellationToken);
            }) ?? throw new Exception("Invalid response received.");
    }
}
