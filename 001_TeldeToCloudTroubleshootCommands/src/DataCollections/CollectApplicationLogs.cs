/*
 * Puts the service's logs folder into the zip under "Logs", then the installer logs folder under
 * "InstallerLogs" when Directories names one. The explicit interface member forwards to the same
 * protected override, so both ways in do the same work.
 */
using System.IO.Compression;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Services;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

/// <summary>
/// The TeldeTo Cloud logs folder (which holds this tool's logs too) and the installer logs where there are any.
/// </summary>
internal class CollectApplicationLogs : DataCollectionBase, IDataCollection
{
    public CollectApplicationLogs(Temp temp)
        : base(temp)
    {
    }

    public override DataCollectionDescription CurrentDescription => Description;

    public static DataCollectionDescription Description => new(
        DataCollectionTypes.ApplicationLogs,
        "Application Logs",
        "Collects the TeldeTo Cloud application logs.",
        [
            "TeldeTo Cloud Service and tool logs",
            "Installer logs (Windows)"
        ]);

    Task IDataCollection.CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
        => CollectWorkAsync(zip, cancellationToken);

    protected override async Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
    {
        await AddDirectoryAsync(zip, new DirectoryInfo(Directories.LogsPath), "Logs", cancellationToken: cancellationToken);

        // When InstallerLogsPath is null the second folder is skipped, so no DirectoryInfo is ever
        // built from a null path.
        if (Directories.InstallerLogsPath is { } installerLogsPath)
        {
            await AddDirectoryAsync(zip, new DirectoryInfo(installerLogsPath), "InstallerLogs", cancellationToken: cancellationToken);
        }
    }
}
