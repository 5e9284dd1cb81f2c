/*
 * Immutable record of one collection failure, with an optional platform error code.
 */
namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

internal record DiagnosticCollectionErrorInfo(
    string Section,
    string ExceptionType,
    int? PlatformErrorCode);
