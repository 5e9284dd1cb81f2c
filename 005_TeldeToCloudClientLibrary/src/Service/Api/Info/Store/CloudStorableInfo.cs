/*
 * Stored entry with a revision, a group key, a key, a parent key and two timestamps. Its payload
 * is held as a JSON object, as BSON bytes, or as both.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

using Newtonsoft.Json.Linq;
using System;

internal class CloudStorableInfo
{
    public ulong? CloudRevision { get; set; }
    public string? GroupKey { get; set; }
    public string? Key { get; set; }
    public string? ParentKey { get; set; }
    public DateTime CreatedAtUtc { get; set; }
    public DateTime UpdatedAtUtc { get; set; }
    /// <summary>
    /// JsonProperty maps this member to the wire name Storable.
    /// </summary>
    [Newtonsoft.Json.JsonProperty("Storable")]
    public JObject? StorableJson { get; set; }
    public byte[]? StorableBson { get; set; }
}
