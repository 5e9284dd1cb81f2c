/*
 * Groups an array of MetricInfo entries under a cloud object id and a UTC timestamp, with an
 * optional report id.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Metrics;

using System;

internal class ReportBatchInfo
{
    public Guid CloudObjectId { get; set; }
    public DateTime TimestampUtc { get; set; }

    public MetricInfo[] Metrics { get; set; }

    public Guid? ReportId { get; set; }
}
