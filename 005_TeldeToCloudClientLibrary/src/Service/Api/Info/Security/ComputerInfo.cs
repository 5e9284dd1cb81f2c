/*
 * Captures a snapshot of the running machine: the OS name and version, the process architecture,
 * and which of three platforms it is. The constructor is private and the first four properties
 * have private init accessors, so Create is the only way to obtain an instance.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;

using TeldeTo.Cloud.ClientLibrary.Extensions;
using System;
using System.Runtime.InteropServices;

public class ComputerInfo
{
    public string OsName { get; private init; }
    public string OsVersion { get; private init; }
    public string CpuArchitecture { get; private init; }
    public bool IsServer { get; private init; }
    
    public bool? IsMicrosoftWindows { get; set; }
    public bool? IsLinux { get; set; }
    public bool? IsAppleMacOs { get; set; }

    private ComputerInfo()
    {
    }

    public static ComputerInfo Create()
    {
        // Create uses the process architecture rather than the OS architecture, and it always sets
        // IsServer to false. The three platform flags receive plain bool results, so they are
        // never null right after Create, even though they are declared nullable and have public
        // setters.
        ComputerInfo info = new()
        {
            CpuArchitecture = RuntimeInformation.ProcessArchitecture.ToString(),
            OsName = Environment.OSVersion.GetHumanName(),
            OsVersion = Environment.OSVersion.Version.ToString(),
            IsServer = false,
            IsMicrosoftWindows = OperatingSystem.IsWindows(),
            IsLinux = OperatingSystem.IsLinux(),
            IsAppleMacOs = OperatingSystem.IsMacOS()
        };

        return info;
    }
}
