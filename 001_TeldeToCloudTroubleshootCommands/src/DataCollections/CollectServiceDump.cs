using System.Diagnostics;
using System.IO.Compression;
using Microsoft.Diagnostics.NETCore.Client;
using Serilog;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Info.Options;
using TeldeTo.Cloud.TroubleshootCommands.Services;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

/// <summary>
/// A dump of the local service's process, the one at the other end of the RpcService's socket:
/// Full puts the whole memory in the bundle, AnalysisOnly a dump of the stacks, threads and modules only.
/// </summary>
internal class CollectServiceDump : DataCollectionBase, IDataCollection
{
    private static readonly ILogger _logger = Log.ForContext<CollectServiceDump>();

    private readonly SubmitOptionsInfo _options;
    private readonly RpcService _rpcService;

    public CollectServiceDump(SubmitOptionsInfo options, RpcService rpcService, Temp temp)
        : base(temp)
    {
        _options = options;
        _rpcService = rpcService;
    }

    public override DataCollectionDescription CurrentDescription => Description;

    public static DataCollectionDescription Description => new(
        DataCollectionTypes.ServiceDump,
        "Service Dump",
        "Collects a memory dump of the TeldeTo Cloud Service process (None, AnalysisOnly or Full).",
        [
            "Memory dump of the TeldeTo Cloud Service process (Full)",
            "Thread stacks and modules of the TeldeTo Cloud Service process, without its memory (AnalysisOnly)"
        ]);

    Task IDataCollection.CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
        => CollectWorkAsync(zip, cancellationToken);

    protected override async Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
    {
        var processId = await _rpcService.GetServiceProcessIdAsync(cancellationToken);
        _logger.Information("Writing a dump of the service process {ProcessId} ({Level})...", processId, _options.ServiceDump);

        // The service writes the dump itself, as its own user, so into a folder of that user's.
        var dumpPath = Path.Join(Temp.CreateDirectoryFor(GetUserId(processId)), "Service.dmp");
        var dumpType = _options.ServiceDump == SubmitOptionsInfo.ServiceDumpOptions.Full ? DumpType.Full : DumpType.Normal;
        await new DiagnosticsClient(processId).WriteDumpAsync(dumpType, dumpPath, logDumpGeneration: false, cancellationToken);
        try
        {
            await AddFileAsync(zip, new FileInfo(dumpPath), "Service.dmp", cancellationToken);
        }
        finally
        {
            File.Delete(dumpPath);
        }
    }

    /// <summary>
    /// The user a process runs as (its effective uid): from /proc on Linux, from ps on macOS.
    /// </summary>
    private static uint GetUserId(int processId)
    {
        if (OperatingSystem.IsLinux())
            return uint.Parse(File.ReadLines($"/proc/{processId}/status").First(line => line.StartsWith("Uid:")).Split('\t')[2]);
        using var ps = Process.Start(new ProcessStartInfo("/bin/ps", ["-o", "uid=", "-p", processId.ToString()]) { RedirectStandardOutput = true })!;
        return uint.Parse(ps.StandardOutput.ReadToEnd().Trim());
    }
}
