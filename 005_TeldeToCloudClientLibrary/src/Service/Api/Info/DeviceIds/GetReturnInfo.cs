/*
 * Reply holding a Guid id and a creation timestamp.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.DeviceIds;

using System;

internal class GetReturnInfo
{
    public Guid Id { get; set; }
    public DateTime CreatedAtUtc { get; set; }
}
