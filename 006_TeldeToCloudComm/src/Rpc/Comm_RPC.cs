/*
 * Protobuf-generated enums for service state and store change format. Each member carries its
 * proto name through OriginalName.
 */
#nullable enable
#pragma warning disable 1591, 0612, 0618, 3021

#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace TeldeTo.Cloud.Comm.Rpc
{
    /// <summary>
    /// Starting is zero, so an unset proto3 field reads as Starting.
    /// </summary>
    public enum EnumServiceStates {
      [pbr::OriginalName("Starting")] Starting = 0,
      [pbr::OriginalName("Running")] Running = 1,
      [pbr::OriginalName("UnableToStart")] UnableToStart = 2,
    }

    /// <summary>
    /// Bson is zero and is therefore the default when the field is unset.
    /// </summary>
    public enum EnumStoreChangesFormats {
      [pbr::OriginalName("Bson")] Bson = 0,
      [pbr::OriginalName("Json")] Json = 1,
    }

}

#endregion Designer generated code
