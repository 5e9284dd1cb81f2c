using System.Net.Sockets;
using Grpc.Core;
using TeldeTo.Cloud.TroubleshootCommands.Commands;
using TeldeTo.Cloud.TroubleshootCommands.Services;

namespace TeldeTo.Cloud.TroubleshootCommands.Info;

/// <summary>
/// Describes whether a diagnostic stage was successfully reached and whether it succeeded.
/// </summary>
internal enum DiagnosticStageState
{
    /// <summary>
    /// NotReached is 0, so a default value means the stage was never attempted rather than failed.
    /// </summary>
    NotReached = 0,
    Succeeded = 1,
    Failed = 2
}
