using Serilog;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Info;
using TeldeTo.Cloud.TroubleshootCommands.Services;

namespace TeldeTo.Cloud.TroubleshootCommands.Commands;

/// <summary>
/// Where the collected bundles go: a local file, or an upload to TeldeTo Cloud. All uploads of one
/// run share one submission.
/// </summary>
internal static class Cloud
{
    private static readonly ILogger _logger = Log.ForContext(typeof(Cloud));

    private static readonly HttpClient _httpClient = new();

    /// <summary>
    /// The submission the uploads of this run belong to; set by the first upload.
    /// </summary>
    public static string? SubmissionId { get; private set; }

    /// <summary>
    /// Writes the bundle to directory/fileName; a null directory is the current directory and a
    /// null name is made from the device, the collection and the time.
    /// </summary>
    public static async Task SaveLocallyAsync(
        string? directory,
        AccountInfo accountInfo,
        DataCollectionBase dataCollection,
        CancellationToken cancellationToken,
        string? fileName,
        FileMode fileMode)
    {
        directory ??= Environment.CurrentDirectory;
        fileName ??= $"TeldeTo.Cloud.Troubleshoot-{GetFileName(accountInfo, dataCollection, DateTime.UtcNow)}";
        var path = Path.GetFullPath(Path.Join(directory, fileName));

        dataCollection.DataStream.Position = 0;
        await using (var file = new FileStream(path, fileMode, FileAccess.Write, FileShare.None))
        {
            await dataCollection.DataStream.CopyToAsync(file, cancellationToken);
        }

        _logger.Information("Saved {Name} to {Path}", dataCollection.CurrentDescription.Name, path);
    }

    /// <summary>
    /// Asks TeldeTo Cloud for an upload target and posts the bundle there with the form fields it gave.
    /// </summary>
    public static async Task UploadAsync(
        DateTime timeStamp,
        RpcService rpcService,
        AccountInfo accountInfo,
        DataCollectionBase dataCollection,
        CancellationToken cancellationToken)
    {
        var target = await new Api.Troubleshoot().GetSubmissionUrlAsync(new Api.Troubleshoot.GetSubmissionUrlInfo
        {
            Id = SubmissionId,
            Name = accountInfo.UserName,
            DeviceName = accountInfo.DeviceName,
        }, cancellationToken) ?? throw new Exception("TeldeTo Cloud returned no submission URL.");
        SubmissionId = target.Id;

        using var form = new MultipartFormDataContent();
        foreach (var field in target.Fields)
        {
            form.Add(new StringContent(field.Value), field.Key);
        }
        dataCollection.DataStream.Position = 0;
        form.Add(new StreamContent(dataCollection.DataStream), "file", GetFileName(accountInfo, dataCollection, timeStamp));

        using var response = await _httpClient.PostAsync(target.Url, form, cancellationToken);
        if (!response.IsSuccessStatusCode)
        {
            _logger.Warning("Upload of {Name} failed: {StatusCode} {Response}", dataCollection.CurrentDescription.Name,
                response.StatusCode, await response.Content.ReadAsStringAsync(cancellationToken));
            response.EnsureSuccessStatusCode();
        }
    }

    private static string GetFileName(AccountInfo accountInfo, DataCollectionBase dataCollection, DateTime timeStamp)
    {
        var deviceName = string.Concat(accountInfo.DeviceName.Select(c => Path.GetInvalidFileNameChars().Contains(c) ? '_' : c));
        return $"{deviceName}-{dataCollection.CurrentDescription.DataCollectionType}-{timeStamp:yyyyMMdd-HHmmss}.zip";
    }
}
