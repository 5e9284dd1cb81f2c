/*
 * Describes one metric: a real-time flag, an integer category, a value stored as object, its value
 * type, and an optional DataBsonB64 string.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Metrics;

using CyleNor.Info.Packets;

internal class MetricInfo
{
    public enum MetricValueTypes
    {
        Null = 0,
        Bool = 1,
        Int32 = 2,
        UInt32 = 3,
        Int64 = 4,
        UInt64 = 5,
        Single = 6,
        Double = 7
    }

    public bool RealTime { get; set; }
    public int Category { get; set; }
    /// <summary>
    /// Because Value is typed object, bool and numeric values are boxed here, and ValueType records
    /// which type is stored.
    /// </summary>
    public object Value { get; set; }
    public MetricsPacketInfo.MetricValueTypes ValueType { get; set; }
    public string? DataBsonB64 { get; set; }
}
