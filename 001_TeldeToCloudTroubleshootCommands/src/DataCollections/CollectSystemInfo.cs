using CyriLio.Extensions;
using Serilog;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Tasks;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections
{
    class CollectSystemInfo : DataCollectionBase, IDataCollection
    {
        public override DataCollectionDescription CurrentDescription => Description;

        static readonly ILogger _logger = Log.ForContext<CollectSystemInfo>();

        /// <summary>
        /// Used as journalctl --since "2 days ago".
        /// </summary>
        static readonly int JournalSinceDays = 2;
        /// <summary>
        /// 1,000,000 lines, passed to journalctl -n as the maximum number of lines to keep.
        /// </summary>
        const int JournalLines = 1000 * 1000;

        readonly bool CollectWindowsSystemInfo = false;

        /// <summary>
        /// The listed contents depend on the current OS; on an unrecognized platform the list is
        /// empty.
        /// </summary>
        public static DataCollectionDescription Description => new DataCollectionDescription(
            DataCollectionTypes.SystemInfo,
            "System Information",
            "Collects system information.",
            OperatingSystem.IsWindows()
                ?
                [
                    "System event log",
                    "Application event log",
                    "Windows crash diagnostic files",
                    "Windows system configuration and update state",
                    "Loaded drivers, services, and file system filters",
                    "Storage volumes and mount configuration",
                    "Network configuration and active connections",
                    "Running applications and background processes"
                ]
                : OperatingSystem.IsLinux()
                    ?
                    [
                        "Linux distribution, kernel version, and system boot configuration",
                        "CPU, memory, and hardware capability information",
                        "Storage devices, file systems, and mount configuration",
                        "Loaded kernel modules and device drivers",
                        "Network configuration, routing, and active listening services",
                        "Running processes and resource usage snapshot",
                        "Systemd service state and failed unit information",
                        "Recent system and kernel log entries",
                        "Installed system packages and runtime environment details",
                        "Common system log files and crash reports (when present)"
                    ]
                    : OperatingSystem.IsMacOS()
                        ?
                        [
                            "macOS version, kernel information, and system configuration",
                            "Hardware, CPU, and memory capability information",
                            "Storage devices, file systems, and mount configuration",
                            "Loaded system extensions, kernel extensions, and device drivers",
                            "Network configuration, DNS settings, routing, and active listening services",
                            "Running processes and resource usage snapshot",
                            "Launchd service and system service state information",
                            "Recent macOS unified system and kernel log entries",
                            "Installed runtime and development environment details",
                            "System crash reports and diagnostic logs (when present)"
                        ]
                        :
                        []);

        public CollectSystemInfo(Services.Temp temp) : base(temp) { }

        Task IDataCollection.CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
            => CollectWorkAsync(zip, cancellationToken);

        protected override async Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
        {
            // Each platform method is marked SupportedOSPlatform, and these runtime checks are
            // what let the calls compile without platform warnings.
            if (OperatingSystem.IsWindows())
                await CollectWorkWindowsAsync(zip, cancellationToken);
            else if (OperatingSystem.IsLinux())
                await CollectWorkLinuxAsync(zip, cancellationToken);
            else if (OperatingSystem.IsMacOS())
                await CollectWorkMacOsAsync(zip, cancellationToken);
            else
                _logger.Warning("System information collection is not supported on this operating system.");
        }

        [SupportedOSPlatform("windows")]
        async Task CollectWorkWindowsAsync(ZipArchive zip, CancellationToken cancellationToken)
        {
            string path;

            // This field is false and never changes, so the msinfo32 block below does not run.
            if (CollectWindowsSystemInfo)
            {
                try
                {
                    // MSInfo32 is a GUI program that doesn't write its output directly to stdout or stderr.
                    // Instead, we tell it to output to a file, and then we can read that file and package it.
                    // https://www.sysadmintutorials.com/tutorial/msinfo32-command-line-commands/

                    path = Temp.GetTempPath("SystemInfo.nfo");
                    await "msinfo32.exe".ExecuteProcessAsync(
                        [
                            "/nfo", path
                        ],
                        cancellationToken);

                    // msinfo32 can return before this has finished writing the file, so we need to wait a bit.

                    if (await WaitForFileReadyAsync(path, TimeSpan.FromSeconds(10), cancellationToken))
                    {
                        // Worked. File is ready.

                        await AddFileAsync(
                            zip,
                            new FileInfo(path),
                            "SystemInfo.nfo",
                            cancellationToken);
                    }
                    else
                    {
                        // Timed out waiting for msinfo32 to generate the file.

                        throw new Exception("Timed out waiting for msinfo32 to generate the system information file.");
                    }
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to collect system information.");
                }
            }

            //
            // Run all the commands that we want to package up that are simple (and safer to run, with timeouts) than msinfo32.
            //

            //
            //  https://learn.microsoft.com/en-us/windows-server/administration/windows-commands/tasklist
            //  https://learn.microsoft.com/en-us/windows-server/administration/windows-commands/systeminfo
            //  https://learn.microsoft.com/en-us/windows-server/administration/windows-commands/fltmc
            //  https://learn.microsoft.com/en-us/windows-server/administration/windows-commands/bcdedit
            //  https://learn.microsoft.com/en-us/windows-server/administration/windows-commands/driverquery
            //  https://learn.microsoft.com/en-us/windows-server/administration/windows-commands/sc-query
            //  https://learn.microsoft.com/en-us/windows-server/administration/windows-commands/gpresult
            //

            var system32 = Environment.GetFolderPath(Environment.SpecialFolder.System);

            // Tools are addressed by absolute System32 paths rather than bare names, so the PATH
            // lookup never picks up another copy.
            Dictionary<(string commandName, string commandBinary), string[]> commands = new()
            {
                [("systeminfo", Path.Combine(system32, "systeminfo.exe"))] = ["/FO", "LIST"],
                [("fltmc-filters", Path.Combine(system32, "fltmc.exe"))] = ["filters"],
                [("fltmc-instances", Path.Combine(system32, "fltmc.exe"))] = ["instances"],
                [("fltmc-volumes", Path.Combine(system32, "fltmc.exe"))] = ["volumes"],
                [("mountvol", Path.Combine(system32, "mountvol.exe"))] = [],
                [("ipconfig", Path.Combine(system32, "ipconfig.exe"))] = ["/all"],
                [("route", Path.Combine(system32, "route.exe"))] = ["print"],
                [("netstat", Path.Combine(system32, "netstat.exe"))] = ["-ano"],
                [("tasklist", Path.Combine(system32, "tasklist.exe"))] = ["/v", "/fo", "list"],
                [("driverquery", Path.Combine(system32, "driverquery.exe"))] = ["/v", "/fo", "list"],
                [("bcdedit", Path.Combine(system32, "bcdedit.exe"))] = ["/enum", "active"],
                [("sc-driver", Path.Combine(system32, "sc.exe"))] = ["query", "type=", "driver", "state=", "all"],
                [("sc-service", Path.Combine(system32, "sc.exe"))] = ["query", "type=", "service", "state=", "all"],
                [("gpresult", Path.Combine(system32, "gpresult.exe"))] = ["/r"],
                [("updates", Path.Combine(system32, @"WindowsPowerShell\v1.0\powershell.exe"))] = ["-NoProfile", "-Command", "Get-HotFix"]
            };

            // Each command is wrapped in its own try, so one failure is logged and the loop moves
            // on to the next command.
            foreach (var ((commandName, commandBinary), args) in commands)
            {
                try
                {
                    var result = await commandBinary.ExecuteProcessAsync(
                        args,
                        cancellationToken);

                    // The exit code is always written, even when both output streams are blank, so
                    // an empty result can still be told apart from a missing one.
                    await AddTextAsync(
                        zip,
                        commandName + "/ExitCode.txt",
                        result.ExitCode.ToString(),
                        cancellationToken: cancellationToken);

                    if (!string.IsNullOrWhiteSpace(result.Output))
                    {
                        await AddTextAsync(
                            zip,
                            commandName + "/Output.txt",
                            result.Output,
                            cancellationToken: cancellationToken);
                    }

                    if (!string.IsNullOrWhiteSpace(result.Error))
                    {
                        await AddTextAsync(
                            zip,
                            commandName + "/Error.txt",
                            result.Error,
                            cancellationToken: cancellationToken);
                    }

                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, $"Failed to collect system information using '{commandBinary} {String.Join(" ", args)}' command.");
                }
            }

            //
            // Export the System event log to gathered information
            //

            try
            {
                path = Temp.GetTempPath("System.evtx");
                // wevtutil export-log writes the .evtx to the temp path, which is then copied into
                // the archive under EventLogs/.
                await Path.Combine(system32, "wevtutil.exe").ExecuteProcessAsync([
                        "export-log", "System", path],
                        cancellationToken);

                await AddFileAsync(
                    zip,
                    new FileInfo(path),
                    "EventLogs/System.evtx",
                    cancellationToken);
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Failed to collect system event log.");
            }

            //
            // Export the Application event log to gathered information
            //

            try
            {
                path = Temp.GetTempPath("Application.evtx");
                await Path.Combine(system32, "wevtutil.exe").ExecuteProcessAsync([
                        "export-log", "Application", path],
                        cancellationToken);

                await AddFileAsync(
                    zip,
                    new FileInfo(path),
                    "EventLogs/Application.evtx",
                    cancellationToken);
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Failed to collect application event log.");
            }

            //
            // Copy minidumps to the gathered information
            // https://learn.microsoft.com/en-us/troubleshoot/windows-server/performance/memory-dump-file-options
            //

            try
            {
                var winRoot = Environment.GetFolderPath(Environment.SpecialFolder.Windows);
                var minidumpDirectory = new DirectoryInfo(Path.Join(winRoot, "Minidump"));
                // When the Minidump folder does not exist, no dumps are collected, and the kernel
                // image is not collected either.
                if (minidumpDirectory.Exists)
                {
                    foreach (var file in minidumpDirectory.EnumerateFiles())
                    {
                        await AddFileAsync(
                            zip,
                            file,
                            "minidump\\" + file.Name,
                            cancellationToken);
                    }

                    // Copy the kernel image that matches the build, if available.
                    var system32Dir = new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.System));
                    if (system32Dir.Exists)
                    {
                        // We could try pattern-matching specific builds, but the size of
                        // newer kernel images is so large that it's not worth it,
                        // especially on clients.

                        var kernelFile = system32Dir.EnumerateFiles("ntoskrnl.exe").FirstOrDefault();

                        if (kernelFile != null)
                        {
                            await AddFileAsync(
                                zip,
                                kernelFile,
                                "minidump\\ntoskrnl.exe",
                                cancellationToken);
                        }
                    }
                }
            }
            catch
            {
                _logger.Warning("Failed to collect minidumps.");
            }
        }

        // msinfo32 can return before the file is flushed and closed, so we need to wait for it.
        static async Task<bool> WaitForFileReadyAsync(
            string filePath,
            TimeSpan timeout,
            CancellationToken ct)
        {
            var fi = new FileInfo(filePath);
            var sw = Stopwatch.StartNew();

            while (sw.Elapsed < timeout)
            {
                // Cancellation is checked on every pass, and Task.Delay also throws when the token
                // is cancelled during the wait.
                ct.ThrowIfCancellationRequested();

                fi.Refresh();

                // The file must exist and be non-empty before any open is tried, so an empty
                // placeholder created early is not taken as finished.
                if (fi is { Exists: true, Length: > 0 })
                {
                    try
                    {
                        // Reading it proves it is done with the file.
                        await using (fi.Open(FileMode.Open, FileAccess.Read, FileShare.None))
                        { 
                            return true;
                        }
                    }
                    catch (IOException)
                    {
                        // locked -> still writing
                    }
                }

                // Polls every 500 ms. With the 10 s timeout that is about 20 attempts before
                // giving up and returning false.
                await Task.Delay(500, ct);
            }

            return false;
        }

        [SupportedOSPlatform("linux")]
        async Task CollectWorkLinuxAsync(ZipArchive zip, CancellationToken cancellationToken)
        {
            // -----------------------------
            // Helpers
            // -----------------------------

            async Task SafeRunNamedAsync(
                string name,
                string binary,
                string[] args,
                CancellationToken ct)
            {
                // Bare tool names are resolved and checked before they are run.
                if (!binary.StartsWith('/'))
                {
                    var (isValid, resolvedBinary) = await ValidateBinaryAsync(binary);
                    if (!isValid || string.IsNullOrEmpty(resolvedBinary))
                    {
                        _logger.Warning("Skipping command '{Binary}' because it failed validation checks.", binary);
                        return;
                    }

                    binary = resolvedBinary;
                }

                try
                {
                    var result = await binary.ExecuteProcessAsync(args, ct);

                    await AddTextAsync(zip, $"{name}/ExitCode.txt", result.ExitCode.ToString(), cancellationToken: ct);

                    if (!string.IsNullOrWhiteSpace(result.Output))
                        await AddTextAsync(zip, $"{name}/Output.txt", result.Output, cancellationToken: ct);

                    if (!string.IsNullOrWhiteSpace(result.Error))
                        await AddTextAsync(zip, $"{name}/Error.txt", result.Error, cancellationToken: ct);
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to collect linux info using '{Binary} {Args}'.", binary, string.Join(" ", args));
                }
            }

            async Task SafeAddFileAsync(string sourcePath, string zipPath, CancellationToken ct)
            {
                try
                {
                    if (!File.Exists(sourcePath))
                        return;

                    // Read the file content as text and add it to the zip
                    var content = await File.ReadAllTextAsync(sourcePath, ct);
                    await AddTextAsync(zip, zipPath, content, cancellationToken: ct);
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to read '{Path}'.", sourcePath);
                }
            }

            // Copy latest N files from a directory (by LastWriteTimeUtc), enforcing size budget.
            async Task SafeAddLatestDirectoryAsync(
                string sourceDir,
                string zipDir,
                int maxFiles,
                long maxTotalBytes,
                CancellationToken ct)
            {
                try
                {
                    var dir = new DirectoryInfo(sourceDir);
                    if (!dir.Exists)
                        return;

                    long totalBytes = 0;
                    var added = 0;

                    // Only top-level (avoid unbounded recursion in weird trees)
                    var files = dir
                        .EnumerateFiles("*", SearchOption.TopDirectoryOnly)
                        .OrderByDescending(f => f.LastWriteTimeUtc);

                    foreach (var f in files)
                    {
                        // At most maxFiles entries are taken, newest first, from the top level
                        // only.
                        if (added >= maxFiles)
                            break;

                        // Empty files are skipped and do not count toward maxFiles.
                        if (f.Length <= 0)
                            continue;

                        // Size budget enforcement: a file that does not fit is skipped, and older
                        // ones that fit are still taken.
                        if (totalBytes + f.Length > maxTotalBytes)
                            continue;

                        await AddFileAsync(zip, f, zipDir + "/" + f.Name, ct);
                        totalBytes += f.Length;
                        added++;
                    }
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to add directory '{Dir}'.", sourceDir);
                }
            }

            // Resolves a tool name to an absolute path and rejects binaries (or their directories)
            // that are writable by group/others.
            async Task<(bool IsValid, string? Path)> ValidateBinaryAsync(string binary)
            {
                try
                {
                    if (string.IsNullOrWhiteSpace(binary))
                    {
                        _logger.Warning("Binary name is empty or whitespace.");
                        return (false, null);
                    }

                    // The name is single-quoted and placed after "--", so a name beginning with
                    // '-' is not taken as an option to command.
                    var lookupCommand = "command -v -- " + ShQuote(binary);
                    var lookupResult = await "/bin/sh".ExecuteProcessAsync(
                        [
                            "-lc",
                            lookupCommand
                        ],
                        cancellationToken);

                    if (lookupResult.ExitCode != 0)
                    {
                        _logger.Warning("Binary '{Binary}' not found (command -v exit {ExitCode}).", binary, lookupResult.ExitCode);
                        return (false, null);
                    }

                    var resolvedPath = (lookupResult.Output ?? string.Empty).Trim();
                    // command -v is run through a login shell, whose profile scripts may print
                    // text first, so only the last non-empty line of output is taken as the path.
                    resolvedPath = resolvedPath.Split('\n', StringSplitOptions.RemoveEmptyEntries).LastOrDefault()?.Trim() ?? string.Empty;

                    // Only a single absolute path is accepted. An alias, a shell function or a
                    // builtin name makes command -v print something without a leading slash and is
                    // rejected here.
                    if (string.IsNullOrWhiteSpace(resolvedPath) || resolvedPath.Any(char.IsWhiteSpace) || !resolvedPath.StartsWith('/'))
                    {
                        _logger.Warning("Binary '{Binary}' resolved to unexpected value '{Value}'.", binary, resolvedPath);
                        return (false, null);
                    }

                    var resolvedFile = new FileInfo(resolvedPath);
                    if (!resolvedFile.Exists)
                    {
                        _logger.Warning("Binary '{Binary}' does not exist at resolved path '{Path}'.", binary, resolvedPath);
                        return (false, null);
                    }

                    // Symlinks are followed to the final target so the permission checks below
                    // apply to the file that really runs, not to the link.
                    FileSystemInfo target = resolvedFile.LinkTarget is null
                        ? resolvedFile
                        : resolvedFile.ResolveLinkTarget(returnFinalTarget: true) ?? resolvedFile;

                    if (target is not FileInfo targetFile || !target.Exists)
                    {
                        _logger.Warning("Binary '{Binary}' resolved to link target that does not exist as a file: '{Path}'.", binary, target.FullName);
                        return (false, null);
                    }

                    // A binary that group or others can write could be replaced by another user,
                    // so it is skipped.
                    if ((targetFile.UnixFileMode & (UnixFileMode.OtherWrite | UnixFileMode.GroupWrite)) != UnixFileMode.None)
                    {
                        _logger.Warning("Binary '{Binary}' at '{Path}' is writable by group/others. Skipping.", binary, targetFile.FullName);
                        return (false, null);
                    }

                    var targetDir = targetFile.Directory;
                    if (targetDir == null)
                    {
                        _logger.Warning("Unable to determine directory for '{Path}'.", targetFile.FullName);
                        return (false, null);
                    }

                    // A writable parent directory would let the file be renamed or swapped even if
                    // the file itself is read-only.
                    if ((targetDir.UnixFileMode & (UnixFileMode.OtherWrite | UnixFileMode.GroupWrite)) != UnixFileMode.None)
                    {
                        _logger.Warning("Directory '{Dir}' containing '{Binary}' is writable by group/others. Skipping.", targetDir.FullName, binary);
                        return (false, null);
                    }

                    // The resolved final path is returned and executed, so the file that ran the
                    // checks is the file that gets run.
                    return (true, targetFile.FullName);
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Error validating binary '{Binary}'.", binary);
                    return (false, null);
                }
            }

            // -----------------------------
            // Core system identity / environment
            // -----------------------------

            await SafeAddFileAsync("/etc/os-release", "os-release.txt", cancellationToken);
            await SafeAddFileAsync("/proc/cmdline", "proc/cmdline.txt", cancellationToken);
            await SafeAddFileAsync("/proc/version", "proc/version.txt", cancellationToken);

            // Some kernels restrict this, but if accessible it’s high-value
            await SafeAddFileAsync("/proc/meminfo", "proc/meminfo.txt", cancellationToken);

            // A few extra files that are super valuable in postmortems
            await SafeAddFileAsync("/proc/cpuinfo", "proc/cpuinfo.txt", cancellationToken);
            await SafeAddFileAsync("/proc/self/limits", "proc/self/limits.txt", cancellationToken);

            // Configuration that can explain behavior
            await SafeAddFileAsync("/etc/fstab", "etc/fstab.txt", cancellationToken);
            await SafeAddFileAsync("/etc/hosts", "etc/hosts.txt", cancellationToken);
            await SafeAddFileAsync("/etc/nsswitch.conf", "etc/nsswitch.conf.txt", cancellationToken);
            await SafeAddFileAsync("/etc/resolv.conf", "etc/resolv.conf.txt", cancellationToken);

            // -----------------------------
            // Collect outputs from safe commands
            // -----------------------------

            var commands = new Dictionary<(string name, string binary), string[]>
            {
                // -------------------------
                // System identity & environment
                // -------------------------

                // Exact kernel + machine identity (useful for correlating against known-bad kernels)
                [("uname", "uname")] = ["-a"],

                // Exact machine time / timezone present during the incident
                [("date", "date")] = [],

                // Uptime and human-friendly boot duration
                [("uptime", "uptime")] = ["-p"],

                // FQDN (helps when environments share base images)
                [("hostname", "hostname")] = ["-f"],

                // -------------------------
                // CPU & memory (hard truth for concurrency/pressure theories)
                // -------------------------
                [("lscpu", "lscpu")] = [],
                [("lsmem", "lsmem")] = [],
                [("free", "free")] = ["-h"],

                // 5-sample vmstat (reads wait/run/swap behavior even for “healthy” stacks)
                [("vmstat", "vmstat")] = ["-a", "1", "5"],

                // -------------------------
                // Storage / mount truth
                // -------------------------
                [("df", "df")] = ["-hT"],
                [("mount", "mount")] = [],

                // Rich block device info with transport/model/serial/rotational/space
                [("lsblk", "lsblk")] =
                [
                    "-a",
                    "-f",           // filesystem info (FSTYPE, FSVER, LABEL, UUID, PARTUUID, FSAVAIL, FSUSE%, MOUNTPOINTS)
                    "-o", "NAME,KNAME,TYPE,FSTYPE,FSVER,LABEL,UUID,PARTUUID,SIZE,FSAVAIL,FSUSE%,MOUNTPOINTS,MODEL,SERIAL,ROTA,TRAN"
                ],

                // Filesystem UUIDs are extremely useful when you need to match disks across hosts
                [("blkid", "blkid")] = [],

                // -------------------------
                // Kernel modules / drivers
                // -------------------------
                [("lsmod", "lsmod")] = [],

                // Module identity/version (best way to prove “fixed driver” actually fixed the path)
                // Keep it small: you can expand to other driver binaries if your stack uses more than NVMe.
                [("modinfo", "modinfo")] = ["nvme"],

                // -------------------------
                // Network (GCS-adjacent issues often present as routing/DNS/egress)
                // -------------------------
                [("ip-addr", "ip")] = ["addr", "show"],
                [("ip-route", "ip")] = ["route", "show", "table", "all"],
                [("ip-rule", "ip")] = ["rule", "show"],

                // Listening sockets (helps prove whether the system is even able to accept connections)
                [("ss", "ss")] = ["-tulpn"],

                // Resolver state (best signal for a “DNS works but TCP stalls” class of issues)
                // systemd-resolved is Linux-specific, so don't assume it's present.
                [("resolvectl", "resolvectl")] = ["status"],

                // Network manager fallback (if present)
                [("nmcli", "nmcli")] = ["-t", "-f", "GENERAL.STATE,GENERAL.CONNECTION,IP4.ADDRESS,IP4.GATEWAY,IP4.DNS,IP6.ADDRESS,IP6.GATEWAY,IP6.DNS", "device", "show"],

                // -------------------------
                // Processes & pressure snapshots
                // -------------------------
                [("ps", "ps")] = ["auxww"],

                // Point-in-time CPU snapshot (iowait, steal, load)
                [("top", "top")] = ["-b", "-n", "1"],

                // Who owns the network listeners (helps attribute “port connections available” failures)
                [("lsof-listen", "lsof")] = ["-nP", "-iTCP", "-sTCP:LISTEN"],

                // -------------------------
                // systemd / services
                // -------------------------

                // Service health and recent failure breadcrumbs
                [("systemctl-status", "systemctl")] = ["status", "--no-pager", "--full"],
                [("systemctl-units", "systemctl")] = ["list-units", "--all", "--no-pager", "--full"],
                [("systemctl-failed", "systemctl")] = ["--failed", "--no-pager", "--full"],

                // Useful when reconstructing scheduled work / triggers
                [("systemctl-timers", "systemctl")] = ["list-timers", "--all", "--no-pager", "--full"],

                // -------------------------
                // Runtime / tooling
                // -------------------------

                // Avoid journalctl cursor trouble; dmesg is stable for “what happened before the failure”
                [("dmesg", "dmesg")] = ["--color=never", "--ctime"],

                // .NET install/runtime details (keeps forensic scope focused on your app)
                [("dotnet-info", "dotnet")] = ["--info"],
            };

            foreach (var ((name, binary), args) in commands)
            {
                await SafeRunNamedAsync(name, binary, args, cancellationToken);
            }

            // -----------------------------
            // Collect journalctl (up to 1,000,000 lines), if possible
            // -----------------------------

            _logger.Information("Collecting journalctl logs. This may take a while...");

            // journalctl is validated separately because it is not run directly; it goes through
            // /bin/sh so its output can be redirected to a file.
            var (hasJournalctl, journalctlBinary) = await ValidateBinaryAsync("journalctl");

            if (hasJournalctl && !string.IsNullOrWhiteSpace(journalctlBinary))
            {
                try
                {
                    // journalctl can be huge and slow, so write to a temp file and stream to zip.
                    // Important: don't hold everything in memory.
                    var tempFile = Temp.GetTempPath("journalctl.txt");

                    //
                    // Linux-only defense-in-depth:
                    // If this infrastructure is ever run as root, a path-hijack against journalctl
                    // could escalate. Use absolute path and safe quoting.
                    //

                    await SafeRunNamedAsync(
                        "journalctl",
                        "/bin/sh",
                        [
                            "-lc",
                            $"{ShQuote(journalctlBinary)} -b --since \"{JournalSinceDays} days ago\" -n {JournalLines} -o short-iso --no-pager > {ShQuote(tempFile)}"
                        ],
                        cancellationToken);

                    // This runs even if the shell step failed; a missing temp file then raises
                    // here and is logged by the catch below.
                    await AddFileAsync(zip, new FileInfo(tempFile), "journalctl/Log.txt", cancellationToken);
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to collect journalctl output.");
                }
            }

            // -----------------------------
            // Package and kernel module metadata (varies by distro/manager)
            // -----------------------------

            // Prefer opt-in-by-presence: try dpkg, then rpm.
            // SafeRunNamedAsync skips whichever of them isn't present.
            await SafeRunNamedAsync("packages-dpkg", "dpkg", ["-l"], cancellationToken);
            // Both package managers are tried. On a system that has only one of them, validation
            // of the other fails and it is skipped with a warning.
            await SafeRunNamedAsync("packages-rpm", "rpm", ["-qa", "--qf", "%{NAME} %{VERSION}-%{RELEASE}.%{ARCH}\n"], cancellationToken);

            // -----------------------------
            // Collect some common Linux log directories (1-2 days of data)
            // -----------------------------

            // Could or arguably should collect only if there's an irregularity or error alert earlier in
            // relevant user-level logs, such as false positive security and virus alerts.
            // Also, these can be extremely large, so don't let a scan of all of them or errors fetching them
            // break the rest of the diagnostics collection.
            //
            // NOTE:
            // Access to /var/log on Linux can be restricting to users and service accounts, but when
            // first available, logs can be captured if running as a service with elevated access on the host
            // via systemd snapshot.

            // Classic text logs can be big on busy systems; keep a generous but bounded budget.
            await SafeAddLatestDirectoryAsync("/var/log", "var-log", 60, 25 * 1024 * 1024, cancellationToken);

            // -----------------------------
            // Checkpoints / sealed state (if present, extremely useful for correlating against audits)
            // -----------------------------

            // Security/audit subsystems
            await SafeAddLatestDirectoryAsync("/var/log/journal", "var-log-journal", 10, 50 * 1024 * 1024, cancellationToken);

            // Automated systems logs & Daemon Logs (imported in case of localhost services)
            await SafeAddLatestDirectoryAsync("/var/crash", "var-crash", 40, 100 * 1024 * 1024, cancellationToken);
            await SafeAddLatestDirectoryAsync("/var/lib/systemd/coredump", "systemd-coredump", 5, 150 * 1024 * 1024, cancellationToken);
        }

        /// <summary>
        /// The macOS helpers do not validate bare names; only absolute paths resolved through the
        /// MacOS class are expected here.
        /// </summary>
        [SupportedOSPlatform("macos")]
        async Task CollectWorkMacOsAsync(ZipArchive zip, CancellationToken cancellationToken)
        {
            // -----------------------------
            // Helpers
            // -----------------------------

            async Task SafeRunNamedAsync(
                string name,
                string binary,
                string[] args,
                CancellationToken ct)
            {
                try
                {
                    var result = await binary.ExecuteProcessAsync(args, ct);

                    await AddTextAsync(zip, $"{name}/ExitCode.txt", result.ExitCode.ToString(), cancellationToken: ct);

                    if (!string.IsNullOrWhiteSpace(result.Output))
                        await AddTextAsync(zip, $"{name}/Output.txt", result.Output, cancellationToken: ct);

                    if (!string.IsNullOrWhiteSpace(result.Error))
                        await AddTextAsync(zip, $"{name}/Error.txt", result.Error, cancellationToken: ct);
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to collect macOS info using '{Binary} {Args}'.", binary, string.Join(" ", args));
                }
            }

            // Unlike the Linux version, this helper copies the file as a file rather than reading
            // it as text.
            async Task SafeAddFileAsync(string sourcePath, string zipPath, CancellationToken ct)
            {
                try
                {
                    if (!File.Exists(sourcePath))
                        return;

                    await AddFileAsync(zip, new FileInfo(sourcePath), zipPath, ct);
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to read '{Path}'.", sourcePath);
                }
            }

            // Copy latest N files from a directory (by LastWriteTimeUtc), enforcing size budget.
            async Task SafeAddLatestDirectoryAsync(
                string sourceDir,
                string zipDir,
                int maxFiles,
                long maxTotalBytes,
                CancellationToken ct)
            {
                try
                {
                    var dir = new DirectoryInfo(sourceDir);
                    if (!dir.Exists)
                        return;

                    long totalBytes = 0;
                    var added = 0;

                    // Only top-level (avoid unbounded recursion in weird trees)
                    var files = dir
                        .EnumerateFiles("*", SearchOption.TopDirectoryOnly)
                        .OrderByDescending(f => f.LastWriteTimeUtc);

                    foreach (var f in files)
                    {
                        if (added >= maxFiles)
                            break;

                        if (f.Length <= 0)
                            continue;

                        // Size budget enforcement: a file that does not fit is skipped, and older
                        // ones that fit are still taken.
                        if (totalBytes + f.Length > maxTotalBytes)
                            continue;

                        await AddFileAsync(zip, f, zipDir + "/" + f.Name, ct);
                        totalBytes += f.Length;
                        added++;
                    }
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to add directory '{Dir}'.", sourceDir);
                }
            }

            // -----------------------------
            // Core system identity / environment
            // -----------------------------

            // Text readable files with high forensic value
            await SafeAddFileAsync("/etc/hosts", "etc/hosts.txt", cancellationToken);
            await SafeAddFileAsync("/etc/resolv.conf", "etc/resolv.conf.txt", cancellationToken);
            await SafeAddFileAsync("/etc/nsswitch.conf", "etc/nsswitch.conf.txt", cancellationToken);

            var dotnetPath = await MacOS.ResolveDotnetMicrosoftOnlyAsync(cancellationToken);

            // -----------------------------
            // Collect outputs from safe commands
            // -----------------------------

            var commands = new List<(string Name, string? Binary, string[] Args)>
            {
                // -------------------------
                // System identity & environment
                // -------------------------

                // macOS product version
                ("sw_vers", await MacOS.ResolveAppleToolAsync("sw_vers", ["/usr/bin/sw_vers"], cancellationToken), []),

                // Kernel/platform identity
                ("uname", await MacOS.ResolveAppleToolAsync("uname", ["/usr/bin/uname"], cancellationToken), ["-a"]),

                // Exact machine time / timezone present during the incident
                ("date", await MacOS.ResolveAppleToolAsync("date", ["/bin/date", "/usr/bin/date"], cancellationToken), []),

                // Uptime / load snapshot
                ("uptime", await MacOS.ResolveAppleToolAsync("uptime", ["/usr/bin/uptime"], cancellationToken), []),

                // Friendly host identity
                ("hostname", await MacOS.ResolveAppleToolAsync("hostname", ["/bin/hostname", "/usr/bin/hostname"], cancellationToken), []),

                // -------------------------
                // CPU & memory (hard truth for concurrency/pressure theories)
                // -------------------------
                ("sysctl-hw", await MacOS.ResolveAppleToolAsync("sysctl", ["/usr/sbin/sysctl", "/usr/bin/sysctl"], cancellationToken), ["-a", "hw"]),
                ("sysctl-kern", await MacOS.ResolveAppleToolAsync("sysctl", ["/usr/sbin/sysctl", "/usr/bin/sysctl"], cancellationToken), ["-a", "kern"]),
                ("sysctl-net-inet", await MacOS.ResolveAppleToolAsync("sysctl", ["/usr/sbin/sysctl", "/usr/bin/sysctl"], cancellationToken), ["-a", "net.inet"]),

                // -------------------------
                // System configuration / storage / mount truth
                // -------------------------
                ("system_profiler-software", await MacOS.ResolveAppleToolAsync("system_profiler", ["/usr/sbin/system_profiler"], cancellationToken), ["SPSoftwareDataType", "-detailLevel", "mini"]),
                ("system_profiler-hardware", await MacOS.ResolveAppleToolAsync("system_profiler", ["/usr/sbin/system_profiler"], cancellationToken), ["SPHardwareDataType", "-detailLevel", "mini"]),
                ("system_profiler-storage", await MacOS.ResolveAppleToolAsync("system_profiler", ["/usr/sbin/system_profiler"], cancellationToken), ["SPStorageDataType", "-detailLevel", "mini"]),
                ("system_profiler-network", await MacOS.ResolveAppleToolAsync("system_profiler", ["/usr/sbin/system_profiler"], cancellationToken), ["SPNetworkDataType", "-detailLevel", "mini"]),

                // Filesystems / mounts
                ("df", await MacOS.ResolveAppleToolAsync("df", ["/bin/df", "/usr/bin/df"], cancellationToken), ["-h"]),
                ("mount", await MacOS.ResolveAppleToolAsync("mount", ["/sbin/mount", "/usr/sbin/mount"], cancellationToken), []),

                // Disk topology
                ("diskutil-list", await MacOS.ResolveAppleToolAsync("diskutil", ["/usr/sbin/diskutil"], cancellationToken), ["list"]),
                ("diskutil-apfs", await MacOS.ResolveAppleToolAsync("diskutil", ["/usr/sbin/diskutil"], cancellationToken), ["apfs", "list"]),

                // -------------------------
                // Network (GCS-adjacent issues often present as routing/DNS/egress)
                // -------------------------
                ("ifconfig", await MacOS.ResolveAppleToolAsync("ifconfig", ["/sbin/ifconfig"], cancellationToken), []),
                ("netstat-route", await MacOS.ResolveAppleToolAsync("netstat", ["/usr/sbin/netstat"], cancellationToken), ["-rn"]),
                ("route-default", await MacOS.ResolveAppleToolAsync("route", ["/sbin/route", "/usr/sbin/route"], cancellationToken), ["-n", "get", "default"]),
                ("scutil-dns", await MacOS.ResolveAppleToolAsync("scutil", ["/usr/sbin/scutil"], cancellationToken), ["--dns"]),
                ("scutil-proxy", await MacOS.ResolveAppleToolAsync("scutil", ["/usr/sbin/scutil"], cancellationToken), ["--proxy"]),
                ("networksetup-ports", await MacOS.ResolveAppleToolAsync("networksetup", ["/usr/sbin/networksetup"], cancellationToken), ["-listallhardwareports"]),

                // Who owns listening sockets
                ("lsof-listen", await MacOS.ResolveAppleToolAsync("lsof", ["/usr/sbin/lsof", "/usr/bin/lsof"], cancellationToken), ["-nP", "-iTCP", "-sTCP:LISTEN"]),

                // -------------------------
                // Processes & system snapshot
                // -------------------------
                ("ps", await MacOS.ResolveAppleToolAsync("ps", ["/bin/ps", "/usr/bin/ps"], cancellationToken), ["auxww"]),
                ("top", await MacOS.ResolveAppleToolAsync("top", ["/usr/bin/top"], cancellationToken), ["-l", "1", "-n", "0"]),

                // -------------------------
                // Launchd / services / extensions / loaded code
                // -------------------------
                ("launchctl-print-system", await MacOS.ResolveAppleToolAsync("launchctl", ["/bin/launchctl", "/usr/bin/launchctl"], cancellationToken), ["print", "system"]),
                ("launchctl-list", await MacOS.ResolveAppleToolAsync("launchctl", ["/bin/launchctl", "/usr/bin/launchctl"], cancellationToken), ["list"]),
                ("kextstat", await MacOS.ResolveAppleToolAsync("kextstat", ["/usr/sbin/kextstat"], cancellationToken), []),
                ("kmutil-showloaded", await MacOS.ResolveAppleToolAsync("kmutil", ["/usr/bin/kmutil"], cancellationToken), ["showloaded"]),
                ("systemextensionsctl-list", await MacOS.ResolveAppleToolAsync("systemextensionsctl", ["/usr/bin/systemextensionsctl", "/usr/sbin/systemextensionsctl"], cancellationToken), ["list"]),

                // Power / thermal / scheduling-ish context
                ("pmset-everything", await MacOS.ResolveAppleToolAsync("pmset", ["/usr/bin/pmset"], cancellationToken), ["-g", "everything"]),
            };

            // Add possibly working commands
            foreach (var (name, binaryPath, args) in commands)
            {
                // Tools that failed ResolveAppleToolAsync come back as null and are skipped here
                // rather than run from PATH.
                if (string.IsNullOrWhiteSpace(binaryPath)) // tool wasn't found/validated
                {
                    _logger.Warning("Skipping macOS command '{Name}' because required tool is unavailable.", name);
                    continue;
                }
                await SafeRunNamedAsync(name, binaryPath, args, cancellationToken);
            }

            // dotnet install/runtime details
            //
            // .NET installed (if installer-found above)

            if (!string.IsNullOrWhiteSpace(dotnetPath))
                await SafeRunNamedAsync("dotnet-info", dotnetPath, new[] { "--info" }, cancellationToken);
            else
                _logger.Information("dotnet not found in official Microsoft installer location. Skipping dotnet --info.");

            // -----------------------------
            // macOS unified logs collection (bounded)
            // -----------------------------

            _logger.Information("Collecting macOS unified logs. This may take a while...");

            try
            {
                var logBinary = await MacOS.ResolveAppleToolAsync("log", ["/usr/bin/log"], cancellationToken)
                    ?? throw new InvalidOperationException("macOS log tool is unavailable.");

                var errorTempFile = Temp.GetTempPath("log-show-error.txt");

                await SafeRunNamedAsync(
                    "log-show-error",
                    "/bin/sh",
                    [
                        "-lc",
                        $"{ShQuote(logBinary)} show --style syslog --last {MacOS.LogErrorSinceDays}d --predicate 'messageType == error' > {ShQuote(errorTempFile)}"
                    ],
                    cancellationToken);

                // The file is added only if the shell produced it. A failed log show still leaves
                // its exit code and stderr under log-show-error/.
                await SafeAddFileAsync(errorTempFile, "log-show-error/Log.txt", cancellationToken);

                var faultTempFile = Temp.GetTempPath("log-show-fault.txt");

                await SafeRunNamedAsync(
                    "log-show-fault",
                    "/bin/sh",
                    [
                        "-lc",
                        $"{ShQuote(logBinary)} show --style syslog --last {MacOS.LogFaultSinceDays}d --predicate 'messageType == fault' > {ShQuote(faultTempFile)}"
                    ],
                    cancellationToken);

                await SafeAddFileAsync(faultTempFile, "log-show-fault/Log.txt", cancellationToken);
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Failed to collect macOS unified logs.");
            }

            // -----------------------------
            // Collect some common macOS log/diagnostic directories (bounded)
            // -----------------------------

            // Diagnostic reports are often high value and relatively small.
            await SafeAddLatestDirectoryAsync("/Library/Logs/DiagnosticReports", "DiagnosticReports", 60, 50 * 1024 * 1024, cancellationToken);

            // Legacy/general log directory (selective, not wholesale)
            await SafeAddLatestDirectoryAsync("/var/log", "var-log", 60, 25 * 1024 * 1024, cancellationToken);
        }

        // Quote a shell word for /bin/sh -c by wrapping in single quotes.
        static string ShQuote(string value)
            => "'" + value.Replace("'", "'\"'\"'") + "'";

        [SupportedOSPlatform("macos")]
        static class MacOS
        {
            /// <summary>
            /// These are day counts passed to log show --last as "&lt;n&gt;d", giving 1 day of
            /// errors and 2 days of faults.
            /// </summary>
            public static readonly int LogErrorSinceDays = 1;
            public static readonly int LogFaultSinceDays = 2;

            // macOS-specific: validate an Apple-managed tool path before executing.
            // This avoids accidentally running some attacker-modified/permissive tool binary.
            public static FileInfo? ResolveFinalFile(string path)
            {
                var fi = new FileInfo(path);
                if (!fi.Exists) return null;

                // A path with no link target is returned as is; otherwise the chain is followed to
                // the final target, and a target that is a directory comes back as null.
                if (fi.LinkTarget is null) return fi; // not a symlink (or can't resolve)

                return fi.ResolveLinkTarget(returnFinalTarget: true) as FileInfo;
            }

            // macOS-specific: safe check + caching for a few high-value Apple tools.
            // This prevents accidentally running an unsafe/renamed copy in a writable location.
            static readonly Dictionary<string, string?> _resolveToolCache = new();

            /// <summary>
            /// Returns the final resolved path only when every check passes, and null otherwise. No
            /// exception is thrown for a rejected tool; only stat's process errors propagate.
            /// </summary>
            public static async Task<string?> ValidateAppleToolAsync(string absolutePath, CancellationToken ct)
            {
                // Homebrew-managed locations are not accepted for Apple tools.
                if (absolutePath.StartsWith("/opt/homebrew/", StringComparison.Ordinal) ||
                    absolutePath.StartsWith("/usr/local/", StringComparison.Ordinal))
                {
                    return null;
                }

                var targetFile = ResolveFinalFile(absolutePath);

                // If we can't even see the final target, don't trust it.
                if (targetFile == null || !targetFile.Exists)
                    return null;

                return await IsRootOwnedAndNotWritableAsync(targetFile, ct) ? targetFile.FullName : null;
            }

            /// <summary>
            /// True only when the file and its directory are not group/other-writable and both are
            /// owned by root; only stat's process errors propagate.
            /// </summary>
            static async Task<bool> IsRootOwnedAndNotWritableAsync(FileInfo targetFile, CancellationToken ct)
            {
                // 1) The final target must not be group/other-writable
                if (IsGroupOrOtherWritable(targetFile.UnixFileMode))
                    return false;

                var targetDir = targetFile.Directory;
                if (targetDir == null)
                    return false;

                // 2) The final target's directory must not be group/other-writable
                if (IsGroupOrOtherWritable(targetDir.UnixFileMode))
                    return false;

                // The owner uid is read through /usr/bin/stat with the path single-quoted by
                // ShQuote, so a space or quote in the path stays one argument.
                var targetUidResult = await "/bin/sh".ExecuteProcessAsync(
                    [
                        "-lc",
                        "/usr/bin/stat -f '%u' -- " + ShQuote(targetFile.FullName)
                    ],
                    ct);

                // The tool is accepted only when stat exits 0 and prints a numeric owner of 0
                // (root); a non-zero exit, unparsable output or any other owner rejects it.
                if (targetUidResult.ExitCode != 0 || !int.TryParse((targetUidResult.Output ?? "").Trim(), out var targetUid) || targetUid != 0)
                    return false;

                var dirUidResult = await "/bin/sh".ExecuteProcessAsync(
                    [
                        "-lc",
                        "/usr/bin/stat -f '%u' -- " + ShQuote(targetDir.FullName)
                    ],
                    ct);

                // The containing directory must also be owned by root, so a root-owned binary
                // inside a user-owned directory is still rejected.
                if (dirUidResult.ExitCode != 0 || !int.TryParse((dirUidResult.Output ?? "").Trim(), out var dirUid) || dirUid != 0)
                    return false;

                return true;
            }

            /// <summary>
            /// True when either the group-write bit or the other-write bit is set.
            /// </summary>
            public static bool IsGroupOrOtherWritable(UnixFileMode mode)
            {
                return (mode & (UnixFileMode.OtherWrite | UnixFileMode.GroupWrite)) != UnixFileMode.None;
            }

            [SupportedOSPlatform("macos")] 
            public static async Task<string?> ResolveAppleToolAsync(
                string toolName,
                string[] candidates,
                CancellationToken ct)
            {
                // The cache key joins the tool name and every candidate path, so the same tool
                // asked for with different candidate lists is resolved separately. A failed lookup
                // is cached as null too, so later callers skip it without re-running the checks.
                if (_resolveToolCache.TryGetValue(toolName + "|" + String.Join(";", candidates), out var cached))
                    return cached;

                string? resolved = null;

                // Candidates are tried in order and the first one that passes every check wins;
                // the order of the array is the order of preference.
                foreach (var candidate in candidates)
                {
                    var validatedPath = await ValidateAppleToolAsync(candidate, ct);
                    if (validatedPath != null)
                    {
                        resolved = validatedPath;
                        break;
                    }
                }

                // This dictionary is not synchronized, so it relies on calls being awaited one
                // after another, as the command list above does.
                _resolveToolCache[toolName + "|" + String.Join(";", candidates)] = resolved;

                return resolved;
            }

            // Microsoft installer layout:
            // /usr/local/bin/dotnet -> /usr/local/share/dotnet/dotnet
            // Validate only those known final paths. Never broaden to arbitrary "/".
            public static async Task<string?> ResolveDotnetMicrosoftOnlyAsync(CancellationToken ct)
            {
                // Only the installer's own location is accepted. The /usr/local paths are checked
                // here without the Homebrew rejection used for Apple tools, but with the same
                // permission and ownership checks.
                var official = ResolveFinalFile("/usr/local/share/dotnet/dotnet");
                if (official != null && official.Exists && await IsRootOwnedAndNotWritableAsync(official, ct))
                    return official.FullName;

                // The wrapper counts only when its final target is exactly the installer path. For
                // example, /usr/local/bin/dotnet pointing into another prefix resolves elsewhere
                // and returns null.
                var wrapper = ResolveFinalFile("/usr/local/bin/dotnet");
                if (wrapper != null && wrapper.Exists &&
                    string.Equals(wrapper.FullName, "/usr/local/share/dotnet/dotnet", StringComparison.Ordinal) &&
                    await IsRootOwnedAndNotWritableAsync(wrapper, ct))
                    return wrapper.FullName;

                return null;
            }
        }
    }
}
