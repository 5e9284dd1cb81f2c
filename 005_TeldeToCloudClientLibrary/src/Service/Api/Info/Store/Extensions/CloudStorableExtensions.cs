/*
 * Extension methods that test whether a stored entry has a payload and turn that payload back into
 * an object. Both GetStorable overloads build a JsonSerializer from the optional settings, read
 * the JSON payload and then the BSON payload, reading BSON through SafeBsonDataReader, and call
 * OnDeserialized when the result implements ICloudStorableActions.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store.Extensions;

using Json;
using Newtonsoft.Json;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using System;
using System.IO;

static internal class CloudStorableExtensions
{
    /// <summary>
    /// True when either payload form is present; an entry with neither form makes GetStorable
    /// return null.
    /// </summary>
    public static bool HasStorable(this CloudStorableInfo cloudStorable)
    {
        return cloudStorable.StorableJson != null || cloudStorable.StorableBson != null;
    }
    /// <summary>
    /// A null type returns null at once, before any payload is read or any serializer is built.
    /// </summary>
    public static object? GetStorable(this CloudStorableInfo cloudStorable, Type? type, JsonSerializerSettings? jsonSettings = null)
    {
        if (type == null)
        {
            return null;
        }

        // Deserialize
        object? output = null;
        
        // CreateDefault combines the given settings with any global defaults; passing null
        // settings uses those defaults alone.
        JsonSerializer jsonSerializer = JsonSerializer.CreateDefault(jsonSettings);
        
        // When both payloads are present, the BSON branch runs second and overwrites output, so
        // the BSON result is the one returned.
        if(cloudStorable.StorableJson != null)
        {
            output = cloudStorable.StorableJson.ToObject(type, jsonSerializer);
        }

        // SafeBsonDataReader removes the underscore that SafeBsonDataWriter puts before property
        // names starting with '$', and the one-argument constructor used here reads dates as UTC.
        if (cloudStorable.StorableBson != null)
        {
            using SafeBsonDataReader reader = new(new MemoryStream(cloudStorable.StorableBson));
            output = jsonSerializer.Deserialize(reader, type);
        }
        
        // Check for ICloudStorableActions interface.
        if (output is ICloudStorableActions cloudStorableActions)
        {
            // Runs once, on the final result only, after whichever payload was read last.
            cloudStorableActions.OnDeserialized();
        }

        return output;
    }
    /// <summary>
    /// Generic form that reads the payload as T. The type argument only decides the early null
    /// return, the same JSON-then-BSON order applies, and the result is null when neither payload
    /// exists.
    /// </summary>
    public static T? GetStorable<T>(this CloudStorableInfo cloudStorable, Type? type, JsonSerializerSettings? jsonSettings = null) where T : class
    {
        if (type == null)
        {
            return null;
        }

        // Deserialize
        T? output = null;

        JsonSerializer jsonSerializer = JsonSerializer.CreateDefault(jsonSettings);
        
        if(cloudStorable.StorableJson != null)
        {
            output = cloudStorable.StorableJson.ToObject<T>(jsonSerializer);
        }

        if (cloudStorable.StorableBson != null)
        {
            using SafeBsonDataReader reader = new(new MemoryStream(cloudStorable.StorableBson));
            output = jsonSerializer.Deserialize<T>(reader);
        }
        
        // Check for ICloudStorableActions interface.
        if (output is ICloudStorableActions cloudStorableActions)
        {
            cloudStorableActions.OnDeserialized();
        }

        return output;
    }
}
