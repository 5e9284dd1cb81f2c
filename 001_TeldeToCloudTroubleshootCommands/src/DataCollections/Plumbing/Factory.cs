/*
 * Chooses the collector subclass for a collection type and passes each one only the dependencies
 * it takes.
 */
using TeldeTo.Cloud.TroubleshootCommands.Info;
using TeldeTo.Cloud.TroubleshootCommands.Info.Options;
using TeldeTo.Cloud.TroubleshootCommands.Services;
using static TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing.DataCollectionBase;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;

internal static class Factory
{
  public static DataCollectionBase Create(
    DataCollectionTypes collectionType,
    Temp temp,
    SubmitOptionsInfo? submitOptions,
    RpcService? rpcService,
    AccountInfo? accountInfo,
    LocalRpcConnectionInfo? localRpcConnection)
  {
    // Nullable arguments are forwarded with the null-forgiving operator, so the caller must supply
    // accountInfo, localRpcConnection, or submitOptions and rpcService for the types that use
    // them. A value outside the enum throws ArgumentException.
    return collectionType switch
    {
      DataCollectionTypes.AccountInfo => new CollectAccountInfo(accountInfo!, temp),
      DataCollectionTypes.ApplicationState => new CollectApplicationState(temp, localRpcConnection!),
      DataCollectionTypes.ApplicationLogs => new CollectApplicationLogs(temp),
      DataCollectionTypes.ServiceDump => new CollectServiceDump(submitOptions!, rpcService!, temp),
      DataCollectionTypes.SystemInfo => new CollectSystemInfo(temp),
      _ => throw new ArgumentException($"Unsupported collection type {collectionType}.")
    };
  }
}
