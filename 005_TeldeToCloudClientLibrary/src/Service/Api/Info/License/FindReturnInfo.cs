/*
 * Reply with Found and AllowAutoTrial flags plus an optional activation id.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.License;

using System;

internal class FindReturnInfo
{
    public bool Found { get; set; }
    public bool AllowAutoTrial { get; set; }
    public Guid? ActivationId { get; set; }
}
