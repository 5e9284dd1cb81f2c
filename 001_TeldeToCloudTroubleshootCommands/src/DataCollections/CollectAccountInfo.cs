/*
 * Serializes the account information given at construction into indented JSON and writes it to the
 * zip archive as "AccountInfo.json", using the base class's AddTextAsync. The explicit
 * IDataCollection implementation forwards to the protected override, so calling through the
 * interface or through the base class runs the same work. Description is static so other code can
 * read it without an instance.
 */
namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

using Serilog;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Services;
using System.IO.Compression;
using System.Text.Json;
using System.Text.Json.Serialization;

internal class CollectAccountInfo : DataCollectionBase, IDataCollection
{
    private static readonly ILogger _logger = Log.ForContext<CollectAccountInfo>();

    private Info.AccountInfo _accountInfo;

    public CollectAccountInfo(
        Info.AccountInfo accountInfo,
        Temp temp)
        : base(temp)
    {
        _accountInfo = accountInfo;
    }

    public override DataCollectionDescription CurrentDescription => Description;

    /// <summary>
    /// A new description object is built on every access, and CurrentDescription returns that same
    /// value.
    /// </summary>
    public static DataCollectionDescription Description => new(
        DataCollectionTypes.AccountInfo,
        "Account Information",
        "Collects the current TeldeTo Cloud account information.",
        [
            "User name",
            "User ID",
            "Device name",
            "Account information source"
        ]);

    Task IDataCollection.CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
    {
        return CollectWorkAsync(zip, cancellationToken);
    }

    protected override async Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
    {
        // JsonStringEnumConverter writes enum members by name rather than as numbers.
        var json = JsonSerializer.Serialize(_accountInfo,
            new JsonSerializerOptions
            {
                WriteIndented = true,
                Converters = { new JsonStringEnumConverter() }
            });

        await AddTextAsync(zip, "AccountInfo.json", json, cancellationToken: cancellationToken);
    }
}
