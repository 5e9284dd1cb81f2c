/*
 * Store delete request that adds an optional cloud revision, an optional group key and a
 * synchronization direction to the type, key and parent key of FindInfo. Only the constructor that
 * takes a rule can set Direction; the parameterless one leaves it at the enum's default value.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using System;

internal class DeleteInfo : FindInfo
{
    public ulong? CloudRevision { get; set; }
    public string? GroupKey { get; set; }
    
    /// <summary>
    /// StringEnumConverter writes Direction as its name rather than its number.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public SynchronizationDirections Direction { get; private set; }

    public DeleteInfo()
    {
    }

    /// <summary>
    /// Accepts only TwoWay and OneWayToCloud; any other direction throws, so no instance can be
    /// built from a rule with another direction.
    /// </summary>
    public DeleteInfo(ISynchronizationRule synchronizationRule)
    {
        switch (synchronizationRule.SynchronizationDirection)
        {
            case SynchronizationDirections.TwoWay:
                Direction = SynchronizationDirections.TwoWay;
                break;

            case SynchronizationDirections.OneWayToCloud:
                Direction = SynchronizationDirections.OneWayToCloud;
                break;

            default:
                throw new Exception("Unknown synchronization direction.");
        };
    }
}
