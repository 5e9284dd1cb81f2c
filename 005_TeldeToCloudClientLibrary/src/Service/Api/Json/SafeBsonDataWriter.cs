namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Json;

using Newtonsoft.Json.Bson;
using System.IO;

// The BSON writer doesn't support writing property names that start with '$'.
// It gives a "Unexpected state: InvalidDocumentFieldName" error.
// The safe BSON reader and writer handle this by encoding/decoding any property
// names that start with '$' by prefixing it with '_'.
//
// UTC DateTime kind is always set when reading.
public class SafeBsonDataWriter : BsonDataWriter
{
    public SafeBsonDataWriter(Stream stream) : base(stream)
    {
    }
    public SafeBsonDataWriter(BinaryWriter writer) : base(writer)
    {
    }

    /// <summary>
    /// Any name starting with '$' gets a '_' prefix, so "$id" is written as "_$id". The reader
    /// strips only a "_$" prefix, which keeps the round trip symmetric.
    /// </summary>
    public override void WritePropertyName(string name)
    {
        // Fix property names.
        if (name.StartsWith("$"))
        {
            name = '_' + name; // Prefix property name with '_'.
        }

        // Write it out.
        base.WritePropertyName(name);
    }
}
