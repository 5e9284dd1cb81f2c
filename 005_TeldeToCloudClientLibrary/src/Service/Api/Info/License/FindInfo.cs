/*
 * Request carrying an optional activation id, which is null when there is none.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.License;

using System;

public class FindInfo
{
    public Guid? CurrentActivationId { get; set; }
}
