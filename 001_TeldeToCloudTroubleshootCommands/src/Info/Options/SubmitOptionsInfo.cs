/*
 * Defines the command-line options for submitting troubleshooting data, registers them on a
 * command, and later reads their values from a parse result to choose which data collections to
 * run. AddOptions has to put these static Option objects on the command before parsing, because
 * each property looks up its value in the parse result by the same Option instance.
 * GetEnabledCollections always includes the account information collection and adds each other
 * collection only when its option enables it.
 */
namespace TeldeTo.Cloud.TroubleshootCommands.Info.Options;

using TeldeTo.Cloud.TroubleshootCommands.DataCollections;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Services;
using System.Collections.Generic;
using System.CommandLine;

internal class SubmitOptionsInfo
{
    /// <summary>
    /// In this file only None versus any other value matters, since AnalysisOnly and Full both add
    /// the service dump collection. The instance itself is passed to the factory.
    /// </summary>
    public enum ServiceDumpOptions
    {
        None,
        AnalysisOnly,
        Full
    }

    private static readonly Option<bool> LocalOption = new("--local", "-l")
    {
        Description = "Save the data to submit locally. Do not upload it to the cloud."
    };

    private static readonly Option<bool> AcceptTermsOfServiceOption = new("--accept-terms", "-tos")
    {
        Description = "Accept the Terms of Service and privacy policy."
    };

    private static readonly Option<bool> AcceptAllOption = new("--accept-all", "-y")
    {
        Description = "Automatically accept all confirmation prompts (not including the Terms of Service and Privacy Policy)."
    };

    /// <summary>
    /// The default of true means this collection runs unless the user turns it off explicitly, for
    /// example with "--application-state false".
    /// </summary>
    private static readonly Option<bool> ApplicationStateOption = new("--application-state")
    {
        Description = CollectApplicationState.Description.Description,
        DefaultValueFactory = _ => true
    };

    private static readonly Option<bool> ApplicationLogsOption = new("--application-logs")
    {
        Description = CollectApplicationLogs.Description.Description,
        DefaultValueFactory = _ => true
    };

    /// <summary>
    /// Worked case: on macOS with no flag given, ServiceDump reads None, so GetEnabledCollections
    /// skips the service dump.
    /// </summary>
    private static readonly Option<ServiceDumpOptions> ServiceDumpOption = new("--service-dump")
    {
        Description = CollectServiceDump.Description.Description,
        DefaultValueFactory = _ => OperatingSystem.IsMacOS() ? ServiceDumpOptions.None : ServiceDumpOptions.Full // Service dump is not supported on macOS - always diable it
    };

    private static readonly Option<bool> CollectSystemInfoOption = new("--system-info")
    {
        Description = CollectSystemInfo.Description.Description,
        DefaultValueFactory = _ => true,
    };

    public static void AddOptions(Command command)
    {
        foreach (var option in _options)
        {
            command.Add(option);
        }
    }

    /// <summary>
    /// Being expression-bodied, this builds a new array on each access, and its order is the order
    /// in which the options are added to the command.
    /// </summary>
    private static Option[] _options => [LocalOption, AcceptTermsOfServiceOption, AcceptAllOption, ApplicationStateOption,
        ApplicationLogsOption, ServiceDumpOption, CollectSystemInfoOption];

    private ParseResult _parseResult;

    /// <summary>
    /// When an option is absent, GetValue yields its default factory's result, or false for the
    /// options that have none.
    /// </summary>
    public bool Local => _parseResult.GetValue(LocalOption);

    public bool AcceptAll => _parseResult.GetValue(AcceptAllOption);
    public bool AcceptTermsOfService => _parseResult.GetValue(AcceptTermsOfServiceOption);

    public bool ApplicationState => _parseResult.GetValue(ApplicationStateOption);
    public bool ApplicationLogs => _parseResult.GetValue(ApplicationLogsOption);
    public ServiceDumpOptions ServiceDump => _parseResult.GetValue(ServiceDumpOption);
    public bool SystemInfo => _parseResult.GetValue(CollectSystemInfoOption);

    public SubmitOptionsInfo(ParseResult parseResult)
    {
        _parseResult = parseResult;
    }

    /// <summary>
    /// Worked case with all defaults on Windows: five collections in the order AccountInfo,
    /// ApplicationState, ApplicationLogs, ServiceDump, SystemInfo. On macOS there are four. The
    /// accept and local flags do not change the list, and every factory call receives the same
    /// arguments apart from the collection type.
    /// </summary>
    public IReadOnlyList<DataCollectionBase> GetEnabledCollections(Temp temp, RpcService rpcService,
        TeldeTo.Cloud.TroubleshootCommands.Info.AccountInfo accountInfo, TeldeTo.Cloud.TroubleshootCommands.Info.LocalRpcConnectionInfo? localRpcConnection)
    {
        // Account information is always added first, whatever the options say.
        var collections = new List<DataCollectionBase>
        {
            Factory.Create(DataCollectionBase.DataCollectionTypes.AccountInfo, temp, this, rpcService, accountInfo, localRpcConnection),
        };

        if (ApplicationState)
        {
            collections.Add(Factory.Create(DataCollectionBase.DataCollectionTypes.ApplicationState, temp, this, rpcService, accountInfo, localRpcConnection));
        }

        if (ApplicationLogs)
        {
            collections.Add(Factory.Create(DataCollectionBase.DataCollectionTypes.ApplicationLogs, temp, this, rpcService, accountInfo, localRpcConnection));
        }

        if (ServiceDump != ServiceDumpOptions.None)
        {
            collections.Add(Factory.Create(DataCollectionBase.DataCollectionTypes.ServiceDump, temp, this, rpcService, accountInfo, localRpcConnection));
        }

        if (SystemInfo)
        {
            collections.Add(Factory.Create(DataCollectionBase.DataCollectionTypes.SystemInfo, temp, this, rpcService, accountInfo, localRpcConnection));
        }

        // AsReadOnly wraps the list, so callers cannot add or remove collections through the
        // returned reference.
        return collections.AsReadOnly();
    }
}
