using CyriLio.Util.Scopes;
using Serilog;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.linux.Helpers;

[SupportedOSPlatform("linux")]
public sealed class PreventSleepScope : BinaryScope<PreventSleepScope>
{
    private static readonly ILogger _logger = Log.ForContext<PreventSleepScope>();
    /// <summary>
    /// This field is static, so every instance of the scope shares one systemd-inhibit process. It
    /// is null whenever no inhibitor is held.
    /// </summary>
    private static Process? _inhibitProcess;

    [Flags]
    public enum InhibitorTypes
    {
        // Prevent the system from entering sleep (suspend/hibernate).
        Sleep = 1 << 0,
        // Prevent the system from becoming idle (e.g., screen blanking/automatic suspend).
        Idle = 1 << 1,
        // Prevent or delay system shutdown (if supported by logind/polkit).
        Shutdown = 1 << 2,

        // The following are rarely needed by typical apps:
        // Handle hardware power button presses (not inhibit in the above sense; used for policy decisions).
        Handle_Power_Key = 1 << 3,
        // Handle hardware suspend button presses
        Handle_Suspend_Key = 1 << 4,
        // Handle hardware hibernate button presses
        Handle_Hibernate_Key = 1 << 5,
        // Handle lid switch (laptop closed) events
        Handle_Lid_Switch = 1 << 6,
    }

    /// <summary>
    /// Takes the inhibitor at once; a null who or why keeps the default text.
    /// </summary>
    public PreventSleepScope(InhibitorTypes what = InhibitorTypes.Sleep | InhibitorTypes.Idle, string? who = null, string? why = null)
        : base(out var enterScope)
    {
        What = what;
        if (who != null) Who = who;
        if (why != null) Why = why;
        enterScope();
    }

    public InhibitorTypes What { get; init; } = InhibitorTypes.Sleep | InhibitorTypes.Idle;
    public string Who { get; init; } = ProcessHelper.GetCurrentPath() ?? "Cove Pro";
    public string Why { get; init; } = "Needed for user operation";

    /// <summary>
    /// Builds systemd-inhibit's --what list. For example, Sleep|Idle gives "sleep:idle" and
    /// Handle_Lid_Switch gives "handle-lid-switch". Flags are listed in enum declaration order.
    /// </summary>
    private string ToInhibitorTypesString(InhibitorTypes types)
    {
        List<string> parts = [];

        foreach (var flag in Enum.GetValues<InhibitorTypes>())
        {
            if (types.HasFlag(flag))
            {
                var name = Enum.GetName(flag) ?? flag.ToString();
                parts.Add(name.ToLower().Replace('_', '-')); // Convert to lower hyphenated form
            }
        }

        return string.Join(":", parts);
    }

    /// <summary>
    /// None of the failure paths below throw, apart from the non-Linux check. Missing systemd, an
    /// empty What, or a failed start only log a warning and leave sleep uninhibited.
    /// </summary>
    protected override void EnableScope()
    {
        if (!OperatingSystem.IsLinux())
        {
            throw new PlatformNotSupportedException("PreventSleepScope is only supported on Linux.");
        }

        if (!IsSystemdRunning())
        {
            _logger.Warning("systemd does not appear to be running; cannot acquire inhibitor lock.");
            return;
        }

        // An empty --what= list would give systemd-inhibit nothing to inhibit, so the process is
        // never started in that case.
        if (What == 0)
        {
            _logger.Warning("PreventSleepScope created with no inhibitor types; systemd-inhibit will not be started.");
            return;
        }

        // If a live inhibitor process already exists it is reused, so a second enable does not
        // start a second process.
        var existing = _inhibitProcess;
        if (existing is {HasExited: false})
        {
            return;
        }

        // The child `sleep infinity` simply anchors the inhibitor; it must be explicitly terminated on scope disposal.
        try
        {
            ProcessStartInfo psi = new ProcessStartInfo
            {
                FileName = "systemd-inhibit",
                UseShellExecute = false,
                RedirectStandardError = true,
                CreateNoWindow = true,
            };

            var whatArg = ToInhibitorTypesString(What);
            psi.ArgumentList.Add("--what=" + whatArg);
            psi.ArgumentList.Add("--who=" + Who);
            psi.ArgumentList.Add("--why=" + Why);
            // --mode=block is the default; omit it

            // Anchor process that keeps the inhibitor alive until killed
            psi.ArgumentList.Add("sleep");
            psi.ArgumentList.Add("infinity");

            var proc = new Process();
            try
            {
                proc.StartInfo = psi;
                proc.EnableRaisingEvents = true;

                // If the inhibitor dies unexpectedly, note it so we don't claim we're still inhibited.
                proc.Exited += (_, _) =>
                {
                    // This reads the shared field rather than proc. After DisableScope has cleared
                    // the field, the exit caused by the kill is not reported as unexpected.
                    var p = _inhibitProcess;
                    if (p is null)
                    {
                        return; // scope likely disposed; ignore
                    }

                    var stdErr = string.Empty;
                    int? exitCode = null;

                    try
                    {
                        // stderr is redirected, so it can be read here once the process has
                        // exited. The read can fail if the wrapper has already been disposed.
                        stdErr = proc.StandardError.ReadToEnd();
                        exitCode = proc.ExitCode;
                    }
                    catch
                    {
                        // ignore partial reads
                    }

                    _logger.Warning("systemd-inhibit process exited while PreventSleepScope is still active. (Code={ExitCode}, StdErr={StdErr})",
                        exitCode,
                        string.IsNullOrWhiteSpace(stdErr) ? "<none>" : stdErr.Trim()
                    );
                };

                try
                {
                    // A failure to start is handled here and returns early. The finally block then
                    // disposes the wrapper, because _inhibitProcess is still null at that point.
                    proc.Start();
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to start systemd-inhibit; sleep will not be inhibited.");
                    return;
                }

                // Publish only after Start() succeeds so Exited/child handlers never observe a handle that was never started.
                _inhibitProcess = proc;
            }
            finally
            {
                // Only the failed-Start path reaches here with `_inhibitProcess` still null — handoff path never disposes the caller's local,
                // so there's no double-dispose. Avoids leaking the wrapper if Start() throws before the assignment above.
                if (_inhibitProcess is null)
                {
                    proc.Dispose();
                }
            }

            _logger.Debug("systemd-inhibit started (Pid={Pid}, What={What}, Who={Who}, Why={Why})",
                proc.Id,
                whatArg,
                Who,
                Why
            );

            _logger.Information("System sleep inhibited by PreventSleepScope (Who={Who}, Why={Why})",
                Who,
                Why
            );
        }
        catch (Win32Exception ex) when (ex.NativeErrorCode == (int)Errors.POSIX.ENOENT)
        {
            // ENOENT: systemd-inhibit binary not found
            _logger.Warning(ex, "systemd-inhibit not found in PATH; sleep will not be inhibited.");
        }
        catch (Exception ex)
        {
            _logger.Warning(ex, "Failed to start systemd-inhibit; sleep will not be inhibited.");
        }
    }

    protected override void DisableScope()
    {
        if (!OperatingSystem.IsLinux())
        {
            throw new PlatformNotSupportedException("PreventSleepScope is only supported on Linux.");
        }

        // The field is cleared before the kill so that the Exited handler treats this exit as
        // expected and stays silent.
        var proc = _inhibitProcess;
        if (proc is null)
        {
            return;
        }

        _inhibitProcess = null;

        // proc.Dispose() only releases the .NET Process wrapper's native handles; it doesn't kill or wait for the child.
        // Cleanup of the wrapper is unconditional, so it goes in the outer finally and lands on every termination path
        // (KillTree, Kill, WaitForExit-timeout, exception).
        try
        {   // Child termination: kill the whole tree
            try
            {
                if (!proc.HasExited)
                {
                    try
                    {   // Kill the full process tree to avoid orphaned `sleep infinity`
                        // systemd-inhibit runs sleep as its child. Killing only systemd-inhibit
                        // could leave the sleep process running.
                        proc.Kill(entireProcessTree: true);
                    }
                    catch (Exception ex)
                    {
                        _logger.Warning(ex, "Failed to kill systemd-inhibit process tree. Attempting to kill the main process only.");
                        // This fallback is not guarded. If it throws, the outer catch logs the
                        // failure and the finally block still disposes the wrapper.
                        proc.Kill();
                    }

                    // The wait is capped at 5 seconds so that disposing the scope never blocks
                    // indefinitely. On timeout, only a warning is logged.
                    if (!proc.WaitForExit(5000))
                    {
                        _logger.Warning("systemd-inhibit process did not exit within 5 seconds.");
                    }
                }

                _logger.Information("System sleep inhibitor released by PreventSleepScope (Who={Who}, Why={Why})",
                    Who,
                    Why
                );
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Failed to terminate systemd-inhibit process.");
            }
        }
        finally
        {
            proc.Dispose();
        }
    }

    /// <summary>
    /// systemd creates /run/systemd/system at boot when it is the init system, so the presence of
    /// that directory is used as the check.
    /// </summary>
    private static bool IsSystemdRunning()
    {
        try
        {
            return Directory.Exists("/run/systemd/system");
        }
        catch
        {
            return false;
        }
    }
} 
