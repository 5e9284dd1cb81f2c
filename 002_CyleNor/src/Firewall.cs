using System.Diagnostics;
using System.Runtime.Versioning;

namespace CyleNor;

/// <summary>
/// Windows only: lets the signal server's UDP answers in through the Windows firewall for this program. Needs
/// the rights to change firewall rules; a failure throws, and the caller logs it and goes on.
/// </summary>
[SupportedOSPlatform("windows")]
class Firewall
{
    const string RuleName = "CyleNor signal client (UDP in)";

    public void AddRules()
    {
        var program = Environment.ProcessPath ?? throw new InvalidOperationException("The program path is unknown.");

        // The old rule of this program goes first, so repeated starts leave one rule, not many.
        Netsh($"advfirewall firewall delete rule name=\"{RuleName}\" program=\"{program}\"", false);
        Netsh($"advfirewall firewall add rule name=\"{RuleName}\" dir=in action=allow protocol=UDP program=\"{program}\" enable=yes", true);
    }

    static void Netsh(string arguments, bool mustSucceed)
    {
        using var process = Process.Start(new ProcessStartInfo("netsh", arguments)
        {
            CreateNoWindow = true,
            UseShellExecute = false,
            RedirectStandardOutput = true,
        }) ?? throw new InvalidOperationException("netsh did not start.");
        var output = process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        if (mustSucceed && process.ExitCode != 0)
            throw new InvalidOperationException($"netsh {arguments} failed ({process.ExitCode}): {output.Trim()}");
    }
}
