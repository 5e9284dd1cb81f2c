using System.Collections.Generic;
using TeldeTo.Cloud.TroubleshootCommands.Api.Plumbing;
using Serilog;

namespace TeldeTo.Cloud.TroubleshootCommands.Api;

/// <summary>
/// Wraps the troubleshoot endpoints, used to get the upload target for a submission.
/// </summary>
internal class Troubleshoot : ApiBase
{
    private const string ApiBasePath = "/OAuth2/v1/Troubleshoot";

    private static readonly ILogger _logger = Log.ForContext<Troubleshoot>();

    #region Entities

    /// <summary>
    /// The server returns an Id with the target URL and the form fields that must go with the
    /// upload.
    /// </summary>
    public class GetSubmissionUrlReturnInfo
    {
        public required string Id { get; init; }

        /// <summary>
        /// Gets the URL endpoint for uploading the submission.
        /// </summary>
        public required string Url { get; init; }

        /// <summary>
        /// Gets the form fields that must be included in the upload request for the specified endpoint.
        /// </summary>
        public required Dictionary<string, string> Fields { get; init; }
    }

    public class GetSubmissionUrlInfo
    {
        /// <summary>
        /// Optional; when left null the request carries no existing submission Id.
        /// </summary>
        public string? Id { get; init; }

        /// <summary>
        /// Gets the name of the user associated with the request.
        /// </summary>
        public required string Name { get; init; }

        /// <summary>
        /// Gets the name of the device associated with the current operation.
        /// </summary>
        public required string DeviceName { get; init; }
    }

    #endregion

    #region Requests

    // /OAuth2/v1/Troubleshoot/SubmissionUrl
    public System.Threading.Tasks.Task<GetSubmissionUrlReturnInfo?> GetSubmissionUrlAsync(
        GetSubmissionUrlInfo info,
        System.Threading.CancellationToken cancellationToken = default
    )
    {
        // Returns the task unawaited, so failures come out when the caller awaits it; a JSON null
        // body gives a null result.
        return InvokeApiAsync<GetSubmissionUrlInfo, GetSubmissionUrlReturnInfo?>(
            "POST",
            $"{ApiBasePath}/SubmissionUrl",
            info,
            cancellationToken
        );
    }

    #endregion
}
