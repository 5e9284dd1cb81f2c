/*
 * Converts objects to and from JSON text with Newtonsoft.Json using TypeNameHandling.All, so type
 * metadata is written and then read back to choose concrete types, including for members declared
 * as interfaces. A converter writes System.Type values as "FullName, AssemblyName" without
 * version, culture or key token. On read it resolves them through several lookups, in order, until
 * one succeeds.
 */
using System;
using System.Linq;
using System.Reflection;

namespace TeldeTo.Cloud.ClientLibrary.Extensions;

public static class JsonExtensions
{
    static JsonExtensions()
    {
        _serializerSettings = new()
        {
            // We need to specify the type name handling as otherwise we can't serialize any interface objects.
            TypeNameHandling = Newtonsoft.Json.TypeNameHandling.All,
        };

        // Type values are written and read through this converter, so they carry only the simple
        // assembly name.
        _serializerSettings.Converters.Add(new TypeIgnoringVersionConverter());
    }

    public static string ToJson(this object o)
    {
        return Newtonsoft.Json.JsonConvert.SerializeObject(o, _serializerSettings);
    }
    public static T? FromJson<T>(this string text)
    {
        return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(text, _serializerSettings);
    }

    /// <summary>
    /// Set once by the static constructor and shared by ToJson and FromJson.
    /// </summary>
    private static Newtonsoft.Json.JsonSerializerSettings _serializerSettings;

    /// <summary>
    /// Newtonsoft.Json outputs the Version of an Assembly when serializing a System.Type.  
    /// This converter ignores any Version information and throws an exception if a Type cannot be found.
    /// </summary>
    public class TypeIgnoringVersionConverter : Newtonsoft.Json.JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            // Matches only when the requested type is exactly System.Type.
            return objectType == typeof(Type);
        }

        public override object ReadJson(Newtonsoft.Json.JsonReader reader, Type objectType,
                                         object? existingValue, Newtonsoft.Json.JsonSerializer serializer)
        {
            // A null token or a blank string both give a null Type.
            if (reader.TokenType is Newtonsoft.Json.JsonToken.Null)
            {
                return null!;
            }

            var rawValue = reader.Value?.ToString();
            if (string.IsNullOrWhiteSpace(rawValue))
            {
                return null!;
            }

            // For example, "System.String, System.Private.CoreLib, Version=..." gives typeName
            // "System.String" and assemblyName "System.Private.CoreLib"; anything after the second
            // comma is ignored.
            var parts = rawValue.Split(',');
            var typeName = parts[0].Trim();
            string? assemblyName = null;

            if (parts.Length > 1)
            {
                assemblyName = parts[1].Trim();
            }

            Type? type = null;

            if (!string.IsNullOrEmpty(assemblyName))
            {
                // It first looks for an already loaded assembly whose simple name matches,
                // ignoring case. If none matches, it tries Assembly.Load and ignores any failure.
                var assembly = AppDomain.CurrentDomain.GetAssemblies()
                                        .FirstOrDefault(a => a.GetName().Name?
                                                              .Equals(assemblyName,
                                                                      StringComparison.OrdinalIgnoreCase) ?? false);

                if (assembly is null)
                {
                    try
                    {
                        assembly = System.Reflection.Assembly.Load(assemblyName);
                    }
                    catch
                    { }
                }

                if (assembly is not null)
                {
                    type = assembly.GetType(typeName, throwOnError: false);
                }
            }

            if (type is null)
            {
                // Type.GetType with a name that has no assembly part searches only the calling
                // assembly and the core library.
                type = Type.GetType(typeName, throwOnError: false);
            }

            // As a last step it scans every loaded assembly, and the first one that defines the
            // name wins.
            if (type is null)
            {
                // Last resort
                foreach (var asm in AppDomain.CurrentDomain.GetAssemblies())
                {
                    type = asm.GetType(typeName, throwOnError: false);
                    if (type is not null)
                    {
                        break;
                    }
                }
            }

            if (type is null)
            {
                // Well, we've done our best. Game over.
                throw new Newtonsoft.Json.JsonSerializationException($"Could not load type {rawValue}");
            }

            return type;
        }

        public override void WriteJson(Newtonsoft.Json.JsonWriter writer, object? value, Newtonsoft.Json.JsonSerializer serializer)
        {
            // For example, typeof(int) is written as "System.Int32, System.Private.CoreLib" when
            // running on .NET; any value that is not a Type is written as null.
            if (value is Type t)
            {
                var asm = t.Assembly;
                var asmName = asm.GetName().Name; // e.g. "System.Private.CoreLib"

                var typeString = t.FullName + ", " + asmName;

                writer.WriteValue(typeString);

                return;
            }

            writer.WriteNull();
        }
    }
}
