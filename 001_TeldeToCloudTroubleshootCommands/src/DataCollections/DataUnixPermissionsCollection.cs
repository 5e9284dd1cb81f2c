/*
 * Immutable positional records that carry collected Unix path metadata, CLI-mode socket access
 * checks and service manager properties, with value equality from the record type.
 */
using System.Collections.Generic;
using System.IO;
using System.Security.Principal;
using System.Text.Json;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

internal record UnixPathInfo(
    string Role,
    string Path,
    bool MetadataComplete,
    bool Exists,
    string? ObjectType,
    uint? OwnerUserId,
    uint? OwnerGroupId,
    string? ModeOctal,
    bool? SetUserId,
    bool? SetGroupId,
    bool IsSymbolicLink)
{
}

/// <summary>
/// Pairs a predicted identity with a list of socket directory traversal checks and one socket write
/// check; CanConnect is nullable, so it may be left unset.
/// </summary>
internal record CliModeAccessInfo(
    string Basis,
    PredictedExecutionIdentityInfo PredictedIdentity,
    IReadOnlyList<PathAccessCheckInfo> SocketDirectoryTraversal,
    PathAccessCheckInfo SocketWrite,
    bool? CanConnect)
{
}

/// <summary>
/// Allowed is nullable, so a check can carry a Reason without a verdict.
/// </summary>
internal record PathAccessCheckInfo(
    string Path,
    string RequiredPermission,
    bool? Allowed,
    string Reason)
{
}

internal record UnixServiceManagerInfo(
    string Manager,
    string Layout,
    IReadOnlyList<ServiceManagerPropertyInfo> Properties)
{
}

internal record ServiceManagerPropertyInfo(string Unit, string Name, string Value)
{
}
