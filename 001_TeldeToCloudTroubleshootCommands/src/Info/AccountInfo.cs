namespace TeldeTo.Cloud.TroubleshootCommands.Info;

internal record AccountInfo(
    string UserName,
    string UserId,
    string DeviceName,
    AccountInfoSource Source);

/// <summary>
/// AccountInfo is null when no account was found; LocalRpcConnection holds the local service's diagnostics.
/// </summary>
internal record AccountLookupInfo(
    AccountInfo? AccountInfo,
    LocalRpcConnectionInfo? LocalRpcConnection);

/// <summary>
/// The socket stage; SocketError and NativeErrorCode are null unless a socket error was met.
/// </summary>
internal record LocalRpcTransportInfo(
    DiagnosticStageState State,
    string? SocketError,
    int? NativeErrorCode,
    string? ExceptionType);
