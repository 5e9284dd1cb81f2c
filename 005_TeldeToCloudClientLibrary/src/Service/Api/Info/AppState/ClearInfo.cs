/*
 * Identifies a key, with an optional category, under a report id.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.AppState;

using System;

internal class ClearInfo
{
    public Guid ReportId { get; set; }

    public string Key { get; set; }
    public string? Category { get; set; }

    /// <summary>
    /// Defaults to the UTC time at which this object was constructed, unless it is overwritten.
    /// </summary>
    public DateTime TimeStampUtc { get; set; } = DateTime.UtcNow;
}
