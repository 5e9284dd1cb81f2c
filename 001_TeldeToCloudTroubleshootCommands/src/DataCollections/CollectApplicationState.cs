/*
 * Puts the service's state folder into the zip under "ServiceState" and, on Linux and macOS, adds
 * a JSON report on the local RPC connection. The connection info from the account lookup goes to
 * the report builder. If building the full report throws, a partial report is made from the same
 * info and the exception, so the bundle still holds a report. Only cancellation requested through
 * this run's token stops the collection.
 */
using System.IO.Compression;
using System.Text.Json;
using System.Text.Json.Serialization;
using Serilog;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Info;
using TeldeTo.Cloud.TroubleshootCommands.Services;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

/// <summary>
/// The service's state folder and, on Linux and macOS, the local RPC diagnostics report.
/// </summary>
internal class CollectApplicationState : DataCollectionBase, IDataCollection
{
    private static readonly ILogger _logger = Log.ForContext<CollectApplicationState>();

    /// <summary>
    /// May be null; it is passed unchanged to both CollectAsync and CreateIncomplete.
    /// </summary>
    private readonly LocalRpcConnectionInfo? _localRpcConnection;

    public CollectApplicationState(Temp temp, LocalRpcConnectionInfo? localRpcConnection)
        : base(temp)
    {
        _localRpcConnection = localRpcConnection;
    }

    public override DataCollectionDescription CurrentDescription => Description;

    public static DataCollectionDescription Description => new(
        DataCollectionTypes.ApplicationState,
        "Application State",
        "Collects the TeldeTo Cloud Service state and the local service connection diagnostics.",
        [
            "TeldeTo Cloud Service state files",
            "Local service connection diagnostics"
        ]);

    Task IDataCollection.CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
        => CollectWorkAsync(zip, cancellationToken);

    protected override async Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
    {
        await AddDirectoryAsync(zip, new DirectoryInfo(Directories.ServiceStatePath), "ServiceState", cancellationToken: cancellationToken);

        if (OperatingSystem.IsLinux() || OperatingSystem.IsMacOS())
        {
            LocalRpcDiagnosticsDocument document;
            try
            {
                document = await UnixLocalRpcDiagnostics.CollectAsync(_localRpcConnection, cancellationToken);
            }
            catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested)
            {
                // Only an OperationCanceledException raised while this run's token is cancelled
                // ends the collection. Any other failure, including cancellation from another
                // source, falls through to the partial report.
                throw;
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Local RPC diagnostics could not be collected.");
                document = UnixLocalRpcDiagnostics.CreateIncomplete(_localRpcConnection, ex);
            }

            // Enums are written as their names rather than numbers, and the output is indented so
            // the report reads by eye.
            await AddTextAsync(zip, "LocalRpcDiagnostics.json", JsonSerializer.Serialize(document, new JsonSerializerOptions
            {
                WriteIndented = true,
                Converters = { new JsonStringEnumConverter() }
            }), cancellationToken: cancellationToken);
        }
    }
}
