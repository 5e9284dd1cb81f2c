/*
 * Reply describing a model's metadata: optional group name, SSD flag, limits, warranty and rate
 * figures, known firmwares, and a map from attribute id to SmartMeaning entries. Every property is
 * init-only, so a received instance cannot be changed afterwards.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.BitFlock;

using System;

using System.Collections.Generic;

public class GetSmartMeaningsReturnInfo
{
    /// <summary>
    /// Each entry requires an attribute id, a name and a format, and has optional text fields.
    /// </summary>
    public class SmartMeaning
    {
        public required int AttributeId { get; init; }
        public required string Name { get; init; }
        public required string Format { get; init; }
        public string? Description { get; init; }
        public string? Warning { get; init; }

        public string? AttributeType { get; init; }
    }

    public string? GroupName { get; init; }
    public bool? IsSsd { get; init; }
    public int? MaximumLoadUnloadCycles { get; init; }
    public int? MaximumOperatingTemperatureC { get; init; }
    public long? MtbfHours { get; init; }
    public string? MetadataWarning { get; init; }
    /// <summary>
    /// Starts as an empty dictionary, so it is non-null unless an initializer replaces it with
    /// null.
    /// </summary>
    public Dictionary<int, SmartMeaning> Meanings { get; init; } = [];

    public int? WarrantyMonths { get; init; }

    public int? CdlMonths { get; init; }
    public int? CdlGbPerDay { get; init; }

    public double? Afr { get; init; }
    public string[]? Firmwares { get; init; }
    public string? ReturnMessage { get; init; }
    /// <summary>
    /// Because TimeSpan is a value type, this reads TimeSpan.Zero when it is not set.
    /// </summary>
    public TimeSpan RetryAfter { get; init; }
}
