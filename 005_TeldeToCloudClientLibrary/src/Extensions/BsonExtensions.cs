/*
 * Serializes objects to and from BSON with Newtonsoft.Json, using settings built from
 * JsonNodeStore.JsonSettings plus two converters for unsigned integers and for enums backed by
 * uint or ulong. BSON stores only signed 32- and 64-bit integers, so the converters write values
 * that fit as int or long and write a ulong above long.MaxValue as a decimal string; reading
 * accepts either an integer or a string. The byte-array methods own their MemoryStream, while the
 * stream methods wrap the caller's stream in KeepOpenStream before passing it to the BSON reader
 * or writer. Every call creates a new JsonSerializer from the one shared settings object.
 */
using CyriLio.IO;
using BelviRo.OmniStore.NodeStores;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using System;
using System.Globalization;
using System.IO;
using System.Linq;

namespace TeldeTo.Cloud.ClientLibrary.Extensions;

public static class BsonExtensions
{
    static BsonExtensions()
    {
        // The converters below are added after the base settings are taken, so every serializer
        // built from _serializerSettings uses them along with whatever JsonNodeStore.JsonSettings
        // already configures.
        _serializerSettings = new(JsonNodeStore.JsonSettings);

        // The two converters never claim the same type, because one accepts only uint and ulong
        // and the other only enums, so their order does not matter.
        _serializerSettings.Converters.Add(new UnsignedIntegerSmartBsonConverter());
        _serializerSettings.Converters.Add(new UnsignedEnumSmartBsonConverter());
    }

    public static byte[] ToBsonBytes(this object o)
    {
        using MemoryStream ms = new();
        using BsonDataWriter bsonWriter = new(ms);
        var serializer = JsonSerializer.Create(_serializerSettings);
        serializer.Serialize(bsonWriter, o);
        // Flush before ToArray so that all bytes the writer has produced are in the MemoryStream
        // when the array is copied out.
        bsonWriter.Flush();

        return ms.ToArray();
    }
    /// <summary>
    /// Writes at the stream's current position and leaves that stream for the caller to manage.
    /// </summary>
    public static void WriteToStreamAsBson(this object o, Stream s)
    {
        using BsonDataWriter bsonWriter = new(new KeepOpenStream(s));
        var serializer = JsonSerializer.Create(_serializerSettings);
        serializer.Serialize(bsonWriter, o);
        bsonWriter.Flush();
    }

    public static T? FromBson<T>(this byte[] bytes)
    {
        using MemoryStream ms = new(bytes);
        using BsonDataReader bsonReader = new(ms);
        var serializer = JsonSerializer.Create(_serializerSettings);

        return serializer.Deserialize<T>(bsonReader);
    }
    /// <summary>
    /// Reads one BSON document starting at the stream's current position.
    /// </summary>
    public static T? FromBson<T>(this Stream stream)
    {
        using BsonDataReader bsonReader = new(new KeepOpenStream(stream));
        var serializer = JsonSerializer.Create(_serializerSettings);

        return serializer.Deserialize<T>(bsonReader);
    }

    /// <summary>
    /// Assigned once in the static constructor and then only read, by all four serialize and
    /// deserialize methods.
    /// </summary>
    private static readonly JsonSerializerSettings _serializerSettings;

    public sealed class UnsignedIntegerSmartBsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            // Nullable is unwrapped, so uint? and ulong? members also go through this converter.
            var t = Nullable.GetUnderlyingType(objectType) ?? objectType;

            return t == typeof(uint) || t == typeof(ulong);
        }

        public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
        {
            if (value is null)
            {
                writer.WriteNull();

                return;
            }

            // A boxed uint? that has a value arrives here as a plain uint, so testing the runtime
            // type is enough to tell uint from ulong.
            if (value.GetType() == typeof(uint))
            {
                var uValue = (uint)value;

                // For example, 3000000000 is above int.MaxValue (2147483647), so it is written as
                // a 64-bit long; every uint fits in a long.
                if (uValue <= int.MaxValue)
                {
                    writer.WriteValue((int)uValue);
                }
                else
                {
                    writer.WriteValue((long)uValue);
                }

                return;
            }

            ulong uLong = (ulong)value;
            if (uLong <= long.MaxValue)
            {
                writer.WriteValue((long)uLong);

                return;
            }

            // Only a ulong above long.MaxValue reaches this line; for example ulong.MaxValue is
            // written as the string "18446744073709551615", and ReadJson parses it back.
            writer.WriteValue(uLong.ToString(CultureInfo.InvariantCulture));
        }

        public override object? ReadJson(JsonReader reader,
                                         Type objectType,
                                         object? existingValue,
                                         JsonSerializer serializer)
        {
            bool nullable = Nullable.GetUnderlyingType(objectType) != null;
            var targetType = Nullable.GetUnderlyingType(objectType) ?? objectType;

            // A null token gives null for uint? or ulong?, and the type's default of 0 for a
            // non-nullable target.
            if (reader.TokenType == JsonToken.Null)
            {
                if (nullable)
                {
                    return null!;
                }

                return Activator.CreateInstance(targetType);
            }

            if (targetType == typeof(uint))
            {
                if (reader.TokenType == JsonToken.Integer)
                {
                    // Convert.ToUInt32 throws OverflowException for a negative value or one above
                    // uint.MaxValue.
                    return Convert.ToUInt32(reader.Value, CultureInfo.InvariantCulture);
                }

                if (reader.TokenType == JsonToken.String)
                {
                    return uint.Parse((string)reader.Value!, CultureInfo.InvariantCulture);
                }
            }
            else
            {
                if (reader.TokenType == JsonToken.Integer)
                {
                    return Convert.ToUInt64(reader.Value, CultureInfo.InvariantCulture);
                }

                if (reader.TokenType == JsonToken.String)
                {
                    return ulong.Parse((string)reader.Value!, CultureInfo.InvariantCulture);
                }
            }

            // Any other token, such as a float or a boolean, is rejected.
            throw new JsonSerializationException($"Expected integer or string for {targetType.Name}.");
        }
    }

    public sealed class UnsignedEnumSmartBsonConverter : JsonConverter
    {
        /// <summary>
        /// Accepts only enums whose underlying type is uint or ulong, nullable or not; enums with
        /// signed underlying types keep the default handling.
        /// </summary>
        public override bool CanConvert(Type objectType)
        {
            var t = Nullable.GetUnderlyingType(objectType) ?? objectType;
            if (!t.IsEnum)
            {
                return false;
            }

            var underlying = Enum.GetUnderlyingType(t);

            return underlying == typeof(uint) || underlying == typeof(ulong);
        }

        public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
        {
            if (value is null)
            {
                writer.WriteNull();

                return;
            }

            var t = Enum.GetUnderlyingType(value.GetType());
            // The enum value is widened to ulong first, so one set of range checks covers both
            // underlying types.
            ulong u = Convert.ToUInt64(value, CultureInfo.InvariantCulture);

            // A uint-backed enum is written as int when it fits and as long otherwise, in the same
            // way as plain uint values.
            if (t == typeof(uint))
            {
                if (u <= int.MaxValue)
                {
                    writer.WriteValue((int)u);
                }
                else
                {
                    writer.WriteValue((long)u);
                }

                return;
            }

            if (u <= long.MaxValue)
            {
                writer.WriteValue((long)u);

                return;
            }

            writer.WriteValue(u.ToString(CultureInfo.InvariantCulture));
        }

        public override object? ReadJson(JsonReader reader,
                                         Type objectType,
                                         object? existingValue,
                                         JsonSerializer serializer)
        {
            bool nullable = Nullable.GetUnderlyingType(objectType) != null;
            var targetType = Nullable.GetUnderlyingType(objectType) ?? objectType;

            if (reader.TokenType == JsonToken.Null)
            {
                if (nullable)
                {
                    return null!;
                }

                return Activator.CreateInstance(targetType);
            }

            // An integer or a numeric string is read into one ulong, and any other token throws.
            ulong raw = reader.TokenType switch
            {
                JsonToken.Integer => Convert.ToUInt64(reader.Value, CultureInfo.InvariantCulture),
                JsonToken.String => ulong.Parse((string)reader.Value!, CultureInfo.InvariantCulture),
                _ => throw new JsonSerializationException($"Expected integer or string for {targetType.Name}."),
            };

            // Enum.ToObject accepts any number, so a value with no named member still produces an
            // enum value instead of an error.
            return Enum.ToObject(targetType, raw);
        }
    }
}
