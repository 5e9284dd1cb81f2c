using System.IO.Compression;
using System.Text;
using Microsoft.Diagnostics.NETCore.Client;
using Microsoft.Diagnostics.Runtime;
using Serilog;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Info.Options;
using TeldeTo.Cloud.TroubleshootCommands.Services;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

/// <summary>
/// A dump of the local service's process, the one at the other end of the RpcService's socket:
/// Full puts the dump in the bundle, AnalysisOnly only a text analysis of it.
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
            "Runtime, thread stacks and heap summary of the service process (AnalysisOnly)"
        ]);

    Task IDataCollection.CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
        => CollectWorkAsync(zip, cancellationToken);

    protected override async Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
    {
        var processId = await _rpcService.GetServiceProcessIdAsync(cancellationToken);
        _logger.Information("Writing a dump of the service process {ProcessId} ({Level})...", processId, _options.ServiceDump);

        var dumpPath = Temp.GetTempPath("Service.dmp");
        var full = _options.ServiceDump == SubmitOptionsInfo.ServiceDumpOptions.Full;
        // The analysis reads the managed heap, so its dump needs no more than the heap.
        await new DiagnosticsClient(processId).WriteDumpAsync(full ? DumpType.Full : DumpType.WithHeap, dumpPath, logDumpGeneration: false, cancellationToken);
        try
        {
            if (full)
                await AddFileAsync(zip, new FileInfo(dumpPath), "Service.dmp", cancellationToken);
            else
                await AddTextAsync(zip, "Service.Analysis.txt", Analyze(dumpPath, processId), cancellationToken: cancellationToken);
        }
        finally
        {
            File.Delete(dumpPath);
        }
    }

    private static string Analyze(string dumpPath, int processId)
    {
        var text = new StringBuilder();
        using var dataTarget = DataTarget.LoadDump(dumpPath);
        text.AppendLine($"Process: {processId}");
        foreach (var clrInfo in dataTarget.ClrVersions)
        {
            // The service ran on this machine, so its runtime's own DAC sits next to it here.
            var dacPath = Path.Join(Path.GetDirectoryName(clrInfo.ModuleInfo.FileName),
                OperatingSystem.IsWindows() ? "mscordaccore.dll" : OperatingSystem.IsMacOS() ? "libmscordaccore.dylib" : "libmscordaccore.so");
            using var runtime = File.Exists(dacPath) ? clrInfo.CreateRuntime(dacPath, ignoreMismatch: true) : clrInfo.CreateRuntime();
            text.AppendLine($"Runtime: {clrInfo.Flavor} {clrInfo.Version}");
            foreach (var thread in runtime.Threads.Where(thread => thread.IsAlive))
            {
                text.AppendLine().AppendLine($"Thread {thread.ManagedThreadId} (OS {thread.OSThreadId:x}){(thread.CurrentException is { } ex ? " exception " + ex.Type?.Name : "")}:");
                foreach (var frame in thread.EnumerateStackTrace().Take(200))
                    text.AppendLine($"  {frame.FrameName ?? frame.Method?.Signature ?? frame.Kind.ToString()}");
            }
            text.AppendLine().AppendLine("Heap, the 50 largest types (count, bytes, type):");
            foreach (var type in runtime.Heap.EnumerateObjects().Where(o => o.Type != null)
                .GroupBy(o => o.Type!.Name).Select(g => (Name: g.Key, Count: g.Count(), Size: g.Sum(o => (long)o.Size)))
                .OrderByDescending(t => t.Size).Take(50))
                text.AppendLine($"  {type.Count,10} {type.Size,14} {type.Name}");
        }
        return text.ToString();
    }
}
