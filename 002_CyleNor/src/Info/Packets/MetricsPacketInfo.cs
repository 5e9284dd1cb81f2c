/*
 * Carries a batch of metric readings for one cloud object id and serializes them after the base
 * packet header. The order is revision, id, timestamp, a 16-bit count, then each metric's flags,
 * category, type byte, value and optional data block, and finally a report id. CreateMetrics
 * splits a large set into several such packets by summing each Metric's Size against a 1200-byte
 * budget, and it stamps each packet with a fresh report id. TryParse reads fields in the order
 * ToBytes writes them, so the two must change together.
 */
using Newtonsoft.Json;
using CyleNor.Extensions;

namespace CyleNor.Info.Packets
{
    public class MetricsPacketInfo : PacketInfo
    {
        /// <summary>
        /// Written into every packet and required by TryParse, which rejects any other revision;
        /// raising it makes packets from senders still on the old value fail to parse.
        /// </summary>
        const ushort CurrentRevision = 3;
        /// <summary>
        /// Budget for the summed Metric.Size values in one packet built by CreateMetrics. Header
        /// fields such as revision, ids, timestamp and count are not counted against it.
        /// </summary>
        const Int32 MaximumMetricsPacketSize = 1200;

        /// <summary>
        /// Parsing stores the received value before comparing it with CurrentRevision, so after a
        /// failed parse it can hold a different revision.
        /// </summary>
        public ushort Revision
        {
            get;
            private set;
        }

        public Guid CloudObjectId
        {
            get;
            set;
        }

        /// <summary>
        /// Null when no report id was received or the wire held Guid.Empty. ToBytes writes
        /// Guid.Empty for null, so the two map onto each other.
        /// </summary>
        public Guid? ReportId
        {
            get;
            set;
        }

        /// <summary>
        /// Holds whatever sequence was passed in when building; after parsing it is a read-only
        /// list.
        /// </summary>
        public IEnumerable<Metric> Metrics
        {
            get;
            private set;
        }

        public DateTime TimestampUtc
        {
            get;
            private set;
        }

        /// <summary>
        /// Only called by CreateMetrics, whose initializer then overwrites the Revision and the
        /// UtcNow timestamp set here with the caller's values. A reliable packet requests
        /// acknowledgement; otherwise Flags keeps the base default.
        /// </summary>
        private MetricsPacketInfo(IEnumerable<Metric> metrics, Boolean reliable = false)
        {
            PacketType = PacketTypes.Metrics;
            if (reliable)
                Flags = PacketFlags.RequestAcknowledge;
            Revision = CurrentRevision;

            Metrics = metrics;
            TimestampUtc = DateTime.UtcNow;
        }

        /// <summary>
        /// Returns a lazy sequence: the input is copied to an array only when enumeration starts,
        /// and each enumeration builds new packets with new report ids. Metrics are packed greedily
        /// in order, and a packet stops before the metric whose Size would push the sum past 1200.
        /// For sizes 700, 600 and 100 the packets hold [700] and [600, 100]. A single metric larger
        /// than the budget is still sent alone, and an empty input yields no packets.
        /// </summary>
        public static IEnumerable<MetricsPacketInfo> CreateMetrics(Guid cloudObjectId, DateTime timestampUtc, IEnumerable<Metric> metrics, Boolean reliable = false)
        {
            Metric[] metricsA = metrics.ToArray();

            Int32 skip = 0;
            while (true)
            {
                // Copies the not-yet-sent tail on each pass.
                var metricsRefA = metricsA.Skip(skip).ToArray();
                if (!metricsRefA.Any())
                    break;

                Int32 currentPacketSize = 0;
                Int32 i;
                // i counts the metrics taken; on overflow it backs off by one so the metric that
                // crossed the budget goes into the next packet.
                for (i = 1; i <= metricsRefA.Length; i++)
                {
                    currentPacketSize += metricsRefA[i - 1].Size;

                    if (currentPacketSize > MaximumMetricsPacketSize)
                    {
                        i--;
                        break;
                    }
                }
                // The first metric alone exceeded the budget. Sending it anyway keeps skip
                // advancing instead of yielding empty packets forever.
                if (i == 0)
                    i = 1;

                // If every remaining metric fit, i ends one past their count. Take clamps to what
                // is left, and the next Skip yields nothing, which ends the loop.
                skip += i;

                yield return new MetricsPacketInfo(metricsRefA.Take(i), reliable)
                {
                    Revision = CurrentRevision,
                    CloudObjectId = cloudObjectId,
                    TimestampUtc = timestampUtc,
                    ReportId = Guid.NewGuid()
                };
            }
        }

        public MetricsPacketInfo(ArraySegment<byte> data)
            : base(data)
        {
        }

        /// <summary>
        /// Reads the layout ToBytes writes, starting where the base header ended. index is relative
        /// to the segment, so each raw read adds data.Offset. Returns false on a short buffer, a
        /// wrong revision or a bad data length, but throws on an unknown value type byte.
        /// </summary>
        protected override bool TryParse(ArraySegment<byte> data, ref Int32 index)
        {
            if (!base.TryParse(data, ref index))
                return false;

            // 26 covers revision, id and timestamp (2 + 16 + 8). The count's two bytes are
            // checked separately below.
            if (data.Count - index < 26)
                return false;

            // Read in the platform byte order through BitConverter, matching ToBytes.
            Revision = BitConverter.ToUInt16(data.Array!, data.Offset + index);
            index += 2;

            if (Revision != CurrentRevision)
                return false;

            CloudObjectId = data.ToGuid(index);
            index += 16;

            Int64 timestampUtcLong = BitConverter.ToInt64(data.Array!, data.Offset + index);
            index += sizeof(Int64);
            // The value is DateTime.ToBinary output, which keeps the Kind alongside the ticks.
            TimestampUtc = DateTime.FromBinary(timestampUtcLong);

            if (data.Count - index < 2)
                return false;

            UInt16 metricsCount = BitConverter.ToUInt16(data.Array!, data.Offset + index);
            index += 2;
            // Each metric takes at least 6 bytes (flags, category, type), so a count that cannot
            // fit is rejected before the list capacity is taken from it. For 3 metrics, 18 bytes
            // must remain.
            if (metricsCount * 6 > data.Count - index)
                return false;

            List<Metric> metrics = new List<Metric>(metricsCount);
            for (Int32 i = 0; i < metricsCount; i++)
            {
                if (data.Count - index < 6)
                    return false;

                // Flags come straight from the byte. The Metric constructor keeps only RealTime,
                // and the Data bit decides below whether a data block follows.
                Metric.MetricFlags flags = (Metric.MetricFlags)data.Array![data.Offset + index];
                index += 1;

                Int32 category = BitConverter.ToInt32(data.Array!, data.Offset + index);
                index += sizeof(Int32);

                MetricValueTypes valueType = (MetricValueTypes)data.Array![data.Offset + index];
                index += 1;

                Object? value;
                // Each case checks the remaining length before reading its fixed-size value; Null
                // carries no value bytes.
                switch(valueType)
                {
                    case MetricValueTypes.Null:
                        value = null;
                        break;
                    case MetricValueTypes.Bool:
                        if (data.Count - index < 1)
                            return false;
                        value = data.Array![data.Offset + index] != 0;
                        index += 1;
                        break;
                    case MetricValueTypes.Int32:
                        if (data.Count - index < 4)
                            return false;
                        value = BitConverter.ToInt32(data.Array!, data.Offset + index);
                        index += 4;
                        break;
                    case MetricValueTypes.UInt32:
                        if (data.Count - index < 4)
                            return false;
                        value = BitConverter.ToUInt32(data.Array!, data.Offset + index);
                        index += 4;
                        break;
                    case MetricValueTypes.Int64:
                        if (data.Count - index < sizeof(Int64))
                            return false;
                        value = BitConverter.ToInt64(data.Array!, data.Offset + index);
                        index += sizeof(Int64);
                        break;
                    case MetricValueTypes.UInt64:
                        if (data.Count - index < sizeof(UInt64))
                            return false;
                        value = BitConverter.ToUInt64(data.Array!, data.Offset + index);
                        index += sizeof(UInt64);
                        break;
                    case MetricValueTypes.Single:
                        if (data.Count - index < sizeof(Single))
                            return false;
                        value = BitConverter.ToSingle(data.Array!, data.Offset + index);
                        index += sizeof(Single);
                        break;
                    case MetricValueTypes.Double:
                        if (data.Count - index < sizeof(Double))
                            return false;
                        value = BitConverter.ToDouble(data.Array!, data.Offset + index);
                        index += sizeof(Double);
                        break;
                    default:
                        // An unknown type byte throws rather than returning false, so callers see
                        // an exception for this malformed input.
                        throw new Exception($"Metric type ({valueType}) unknown.");
                }

                // Length-prefixed block: a 4-byte signed size, then that many bytes.
                Byte[]? dataBson = null;
                if (flags.HasFlag(Metric.MetricFlags.Data))
                {
                    if (data.Count - index < sizeof(Int32))
                        return false;

                    Int32 dataSize = BitConverter.ToInt32(data.Array!, data.Offset + index);
                    index += sizeof(Int32);

                    // A negative size, or one running past the segment, fails the parse before any
                    // allocation.
                    if (dataSize < 0 || dataSize > data.Count - index)
                        return false;

                    dataBson = new byte[dataSize];
                    Buffer.BlockCopy(data.Array!, data.Offset + index, dataBson, 0, dataSize);
                    index += dataSize;
                }

                metrics.Add(new Metric(flags, category, valueType, value, dataBson));
            }
            Metrics = metrics.AsReadOnly();

            // The trailing report id is optional: with fewer than 16 bytes left, the parse still
            // succeeds and ReportId keeps its prior value.
            if (data.Count - index < 16)
                return true;

            Guid reportId = data.ToGuid(index);
            // Guid.Empty is what ToBytes writes for a null ReportId, so it maps back to no id.
            if (reportId != Guid.Empty)
                ReportId = reportId;
            index += 16;

            return true;
        }
    
        /// <summary>
        /// Writes the fields in the order TryParse reads them, using BitConverter's platform byte
        /// order throughout.
        /// </summary>
        public override byte[] ToBytes(PacketKeyInfo keyInfo)
        {
            MemoryStream stream = new MemoryStream();

            stream.Write(base.ToBytes(keyInfo));
            stream.Write(BitConverter.GetBytes(Revision));
            stream.Write(CloudObjectId.ToByteArray());
            stream.Write(BitConverter.GetBytes(TimestampUtc.ToBinary()));

            Int32 metricsCount = Metrics.Count();
            // The count is sent as 16 bits, so more than 65535 metrics cannot be encoded.
            // CreateMetrics output stays far below this, at most 200, since each metric costs at
            // least 6 of the 1200 budget bytes.
            if (metricsCount > ushort.MaxValue)
                throw new OverflowException("Too many metrics.");
            stream.Write(BitConverter.GetBytes((UInt16)metricsCount));
            foreach (var metric in Metrics)
            {
                stream.WriteByte((Byte)metric.Flags);
                stream.Write(BitConverter.GetBytes(metric.Category));
                stream.WriteByte((Byte)metric.MetricValueType);
                // The typed getters unbox Value, so a Metric whose Value is not boxed as the type
                // named by MetricValueType throws here.
                switch (metric.MetricValueType)
                {
                    case MetricValueTypes.Bool:
                        stream.WriteByte((Byte)(metric.ValueBool ? 1 : 0));
                        break;
                    case MetricValueTypes.Int32:
                        stream.Write(BitConverter.GetBytes(metric.ValueInt32));
                        break;
                    case MetricValueTypes.UInt32:
                        stream.Write(BitConverter.GetBytes(metric.ValueUInt32));
                        break;
                    case MetricValueTypes.Int64:
                        stream.Write(BitConverter.GetBytes(metric.ValueInt64));
                        break;
                    case MetricValueTypes.UInt64:
                        stream.Write(BitConverter.GetBytes(metric.ValueUInt64));
                        break;
                    case MetricValueTypes.Single:
                        stream.Write(BitConverter.GetBytes(metric.ValueSingle));
                        break;
                    case MetricValueTypes.Double:
                        stream.Write(BitConverter.GetBytes(metric.ValueDouble));
                        break;
                    case MetricValueTypes.Null:
                        break;
                    default:
                        throw new Exception($"Metric type ({metric.MetricValueType}) unknown.");
                }

                // Flags sets Data only when DataBson is non-null, which is why DataBson can be
                // dereferenced here.
                if (metric.Flags.HasFlag(Metric.MetricFlags.Data))
                {
                    stream.Write(BitConverter.GetBytes(metric.DataBson!.Length));
                    stream.Write(metric.DataBson);
                }
            }

            // Always written, as Guid.Empty when null, so packets from ToBytes always carry the
            // optional trailing id.
            stream.Write((ReportId ?? Guid.Empty).ToByteArray());

            return stream.ToArray();
        }
        

        /// <summary>
        /// Value is boxed and paired with MetricValueType. The typed getters and ToBytes rely on
        /// the boxed type matching it. The typed constructors ensure the match; the constructors
        /// taking an object leave it to the caller.
        /// </summary>
        public class Metric
        {
            /// <summary>
            /// Encoded byte count of this metric in ToBytes: the value bytes, plus 4 length bytes
            /// and the blob when DataBson is set, plus 6 for flags, category and type. A Double
            /// with a 10-byte blob is 8 + 14 + 6 = 28.
            /// </summary>
            internal int Size => MetricValueType switch
            {
                MetricValueTypes.Null => 0,
                MetricValueTypes.Bool => 1,
                MetricValueTypes.Int32 or MetricValueTypes.UInt32 or MetricValueTypes.Single => 4,
                MetricValueTypes.Int64 or MetricValueTypes.UInt64 or MetricValueTypes.Double => 8,
                _ => throw new Exception("Unknown MetricValueType.")
            }
            + (DataBson != null ? (4 + DataBson.Length) : 0)
            + 6;

            public Int32 Category { get; }


            /// <summary>
            /// Bit values are sent as the metric's first byte.
            /// </summary>
            [Flags]
            internal enum MetricFlags : byte
            {
                None = 0b00000000,
                RealTime = 0b00000001,
                Data = 0b00000010
            }

            /// <summary>
            /// Derived rather than stored, so Data is set exactly when DataBson is non-null.
            /// </summary>
            internal MetricFlags Flags
            { 
                get
                {
                    MetricFlags flags = MetricFlags.None;
                    
                    if (RealTime)
                        flags |= MetricFlags.RealTime;

                    if (DataBson != null)
                        flags |= MetricFlags.Data;

                    return flags;
                }
            }

            public Boolean RealTime { get; }

            public MetricValueTypes MetricValueType { get; }
            public Object? Value { get; }
            /// <summary>
            /// Direct unboxing: these throw if Value is null or boxed as another type.
            /// </summary>
            public Boolean ValueBool { get => (Boolean)Value!; }
            public Int32 ValueInt32 { get => (Int32)Value!; }
            public UInt32 ValueUInt32 { get => (UInt32)Value!; }
            public Int64 ValueInt64 { get => (Int64)Value!; }
            public UInt64 ValueUInt64 { get => (UInt64)Value!; }
            public Single ValueSingle { get => (Single)Value!; }
            public Double ValueDouble { get => (Double)Value!; }

            /// <summary>
            /// These return null for the Null type; otherwise they unbox as the named type and
            /// throw if Value holds a different one.
            /// </summary>
            public Boolean? ValueNullableBool { get => MetricValueType != MetricValueTypes.Null ? (Boolean?)Value : null; }
            public Int32? ValueNullableInt32 { get => MetricValueType != MetricValueTypes.Null ? (Int32?)Value : null; }
            public UInt32? ValueNullableUInt32 { get => MetricValueType != MetricValueTypes.Null ? (UInt32?)Value : null; }
            public Int64? ValueNullableInt64 { get => MetricValueType != MetricValueTypes.Null ? (Int64?)Value : null; }
            public UInt64? ValueNullableUInt64 { get => MetricValueType != MetricValueTypes.Null ? (UInt64?)Value : null; }
            public Single? ValueNullableSingle { get => MetricValueType != MetricValueTypes.Null ? (Single?)Value : null; }
            public Double? ValueNullableDouble { get => MetricValueType != MetricValueTypes.Null ? (Double?)Value : null; }

            public byte[]? DataBson { get; }

            /// <summary>
            /// Used by TryParse: RealTime is taken from the wire flags. The Data bit is not stored
            /// because Flags recomputes it from dataBson.
            /// </summary>
            internal Metric(MetricFlags flags, Int32 category, MetricValueTypes valueType, Object? value, Byte[]? dataBson)
            {
                if (flags.HasFlag(MetricFlags.RealTime))
                    RealTime = true;

                Category = category;
                MetricValueType = valueType;
                Value = value;
                DataBson = dataBson;
            }

            /// <summary>
            /// The caller must box value as the type named by valueType, or pass null for Null,
            /// since nothing here checks it.
            /// </summary>
            public Metric(Boolean realTime, Int32 category, MetricValueTypes valueType, Object? value, Byte[]? dataBson)
            {
                RealTime = realTime;
                Category = category;
                MetricValueType = valueType;
                Value = value;
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Boolean value, Byte[]? dataBson)
            {
                Category = category;
                MetricValueType = MetricValueTypes.Bool;
                Value = value;
                RealTime = realTime;
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Int32 value, Byte[]? dataBson)
            {
                Category = category;
                MetricValueType = MetricValueTypes.Int32;
                Value = value;
                RealTime = realTime;
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, UInt32 value, Byte[]? dataBson)
            {
                Category = category;
                MetricValueType = MetricValueTypes.UInt32;
                Value = value;
                RealTime = realTime;
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Int64 value, Byte[]? dataBson)
            {
                Category = category;
                MetricValueType = MetricValueTypes.Int64;
                Value = value;
                RealTime = realTime;
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, UInt64 value, Byte[]? dataBson)
            {
                Category = category;
                MetricValueType = MetricValueTypes.UInt64;
                Value = value;
                RealTime = realTime;
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Single value, Byte[]? dataBson)
            {
                Category = category;
                MetricValueType = MetricValueTypes.Single;
                Value = value;
                RealTime = realTime;
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Double value, Byte[]? dataBson)
            {
                Category = category;
                MetricValueType = MetricValueTypes.Double;
                Value = value;
                RealTime = realTime;
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Boolean? value, Byte[]? dataBson)
            {
                Category = category;
                RealTime = realTime;
                // A null value becomes the Null type, which carries no value bytes on the wire.
                if (value == null)
                {
                    MetricValueType = MetricValueTypes.Null;
                    Value = null;
                }
                else
                {
                    MetricValueType = MetricValueTypes.Bool;
                    Value = value;
                }
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Int32? value, Byte[]? dataBson)
            {
                Category = category;
                RealTime = realTime;
                if (value == null)
                {
                    MetricValueType = MetricValueTypes.Null;
                    Value = null;
                }
                else
                {
                    MetricValueType = MetricValueTypes.Int32;
                    Value = value;
                }
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, UInt32? value, Byte[]? dataBson)
            {
                Category = category;
                RealTime = realTime;
                if (value == null)
                {
                    MetricValueType = MetricValueTypes.Null;
                    Value = null;
                }
                else
                {
                    MetricValueType = MetricValueTypes.UInt32;
                    Value = value;
                }
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Int64? value, Byte[]? dataBson)
            {
                Category = category;
                RealTime = realTime;
                if (value == null)
                {
                    MetricValueType = MetricValueTypes.Null;
                    Value = null;
                }
                else
                {
                    MetricValueType = MetricValueTypes.Int64;
                    Value = value;
                }
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, UInt64? value, Byte[]? dataBson)
            {
                Category = category;
                RealTime = realTime;
                if (value == null)
                {
                    MetricValueType = MetricValueTypes.Null;
                    Value = null;
                }
                else
                {
                    MetricValueType = MetricValueTypes.UInt64;
                    Value = value;
                }
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Single? value, Byte[]? dataBson)
            {
                Category = category;
                RealTime = realTime;
                if (value == null)
                {
                    MetricValueType = MetricValueTypes.Null;
                    Value = null;
                }
                else
                {
                    MetricValueType = MetricValueTypes.Single;
                    Value = value;
                }
                DataBson = dataBson;
            }

            /// <param name="dataBson">Optional.</param>
            public Metric(Boolean realTime, Int32 category, Double? value, Byte[]? dataBson)
            {
                Category = category;
                RealTime = realTime;
                if (value == null)
                {
                    MetricValueType = MetricValueTypes.Null;
                    Value = null;
                }
                else
                {
                    MetricValueType = MetricValueTypes.Double;
                    Value = value;
                }
                DataBson = dataBson;
            }
        }

        /// <summary>
        /// Sent as one byte per metric. The numbering from 0 is part of the wire format, so
        /// reordering members changes what received bytes mean.
        /// </summary>
        public enum MetricValueTypes : Byte
        {
            Null = 0,
            Bool,
            Int32,
            UInt32,
            Int64,
            UInt64,
            Single,
            Double
        }
    }
}
