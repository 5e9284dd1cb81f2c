/*
 * Request describing an installation: its id, app name and version, device name, a ComputerInfo
 * snapshot, and an optional connection token and site id; HelloInfo reuses all of these fields.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;

using System;

public class LinkComputerInfo
{
    public Guid InstallationId { get; set; }
    public string? AppName { get; set; }
    public string? AppVersion { get; set; }
    public string? DeviceName { get; set; }
    public ComputerInfo? Computer { get; set; }
    public string? ConnectionToken { get; set; }
    public string? SiteId { get; set; }
}
