/*
 * Request and reply pair: the request sends an optional id and a required name, and the reply
 * returns a required id, a URL and a dictionary of string fields. Troubleshoot.GetSubmissionUrl
 * posts the request and throws when no reply comes back.
 */
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Diagnostics.CodeAnalysis;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Troubleshoot;

internal class GetSubmissionUrlInfo
{
    public string? Id { get; init; }
    public required string Name { get; init; }
}

internal class GetSubmissionUrlReturnInfo
{
    public required string Id { get; init; }
    public required string Url { get; init; }
    /// <summary>
    /// Because it is required, every initializer must supply this dictionary, although it may be
    /// empty.
    /// </summary>
    public required Dictionary<string, string> Fields { get; init; }
}
