/*
 * Immutable records holding a local RPC connection diagnosis per stage, transport, TLS and gRPC,
 * each with its own state. The account lookup record pairs an optional reply with optional
 * diagnostics and an optional exception.
 */
namespace TeldeTo.Cloud.TroubleshootCommands.Info;

internal record LocalRpcTlsInfo(
    DiagnosticStageState State,
    IReadOnlyList<string> PolicyErrors,
    bool? CertificateThumbprintMatched,
    string? ExceptionType);

internal record LocalRpcGrpcInfo(
    DiagnosticStageState State,
    long? ElapsedMilliseconds,
    string? StatusCode,
    bool? ServiceReportedLinked,
    string? ExceptionType);

internal record LocalRpcConnectionInfo(
    string Endpoint,
    LocalRpcTransportInfo Transport,
    LocalRpcTlsInfo Tls,
    LocalRpcGrpcInfo Grpc);

internal record LocalRpcAccountLookupInfo(
    Comm.Rpc.GetConnectedReply? Response,
    LocalRpcConnectionInfo? Diagnostics,
    Exception? Exception);
