/*
 * Immutable record of one diagnostic finding, compared by value like any record.
 */
namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections;

internal record DiagnosticFindingInfo(
    string Code,
    string Severity,
    string Summary);
