/*
 * Immutable records form a local RPC diagnostics report, in which one document gathers the
 * collector's Unix identity, CLI access, optional connection and service manager details, paths,
 * findings and collection errors.
 */
using TeldeTo.Cloud.TroubleshootCommands.Info;
using System.Collections.Generic;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

internal record LocalRpcDiagnosticsDocument(
    int SchemaVersion,
    string Platform,
    string AnalysisBasis,
    UnixIdentityInfo CollectorIdentity,
    CliModeAccessInfo CliModeAccess,
    LocalRpcConnectionInfo? Connection,
    IReadOnlyList<UnixPathInfo> Paths,
    UnixServiceManagerInfo? ServiceManager,
    IReadOnlyList<DiagnosticFindingInfo> Findings,
    IReadOnlyList<DiagnosticCollectionErrorInfo> CollectionErrors);

internal record UnixIdentityInfo(
    uint RealUserId,
    uint EffectiveUserId,
    uint RealGroupId,
    uint EffectiveGroupId,
    IReadOnlyList<uint> SupplementaryGroupIds);

/// <summary>
/// Has the same fields as UnixIdentityInfo but is a separate record type, so record equality never
/// treats an instance of one as equal to the other.
/// </summary>
internal record PredictedExecutionIdentityInfo(
    uint RealUserId,
    uint EffectiveUserId,
    uint RealGroupId,
    uint EffectiveGroupId,
    IReadOnlyList<uint> SupplementaryGroupIds);
