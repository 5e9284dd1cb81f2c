namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Json;

using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using System;
using System.IO;

// The BSON writer doesn't support writing property names that start with '$'.
// It gives a "Unexpected state: InvalidDocumentFieldName" error.
// The safe BSON reader and writer handle this by encoding/decoding any property
// names that start with '$' by prefixing it with '_'.
//
// UTC DateTime kind is always set when reading.
internal class SafeBsonDataReader : BsonDataReader
{
    /// <summary>
    /// Stream and BinaryReader constructors force UTC kind so dates read back compare equal to the
    /// UTC values that were written.
    /// </summary>
    public SafeBsonDataReader(Stream stream) : base(stream)
    {
        DateTimeKindHandling = DateTimeKind.Utc;
    }
    public SafeBsonDataReader(BinaryReader reader) : base(reader)
    {
        DateTimeKindHandling = DateTimeKind.Utc;
    }
    /// <summary>
    /// The overloads that take an explicit DateTimeKind keep the caller's choice and skip the UTC
    /// default.
    /// </summary>
    public SafeBsonDataReader(Stream stream, bool readRootValueAsArray, DateTimeKind dateTimeKindHandling) : base(stream, readRootValueAsArray, dateTimeKindHandling)
    {
    }
    public SafeBsonDataReader(BinaryReader reader, bool readRootValueAsArray, DateTimeKind dateTimeKindHandling) : base(reader, readRootValueAsArray, dateTimeKindHandling)
    {
    }

    /// <summary>
    /// Reverses the writer's encoding: a stored name "_$type" is handed to the serializer as
    /// "$type". Any other name, including a plain "_x", passes through unchanged.
    /// </summary>
    public override bool Read()
    {
        // First read normally.
        if (!base.Read())
        {
            return false;
        }

        // Fix property names.
        if(TokenType == JsonToken.PropertyName)
        {
            if (Value is string str && str.StartsWith("_$"))
            {
                str = str[1..]; // Remove first '_'.
                // The token is replaced in place so later consumers only ever see the decoded
                // name.
                SetToken(JsonToken.PropertyName, str); // Modify the property name.
            }
        }

        // All fine.
        return true;
    }
}
