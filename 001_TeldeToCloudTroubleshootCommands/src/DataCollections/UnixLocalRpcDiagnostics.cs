/*
 * Works out, from Unix mode bits only, whether the local command-line client could reach the local
 * RPC socket on Linux or macOS, using fixed-path system tools and the launchd property list.
 * CollectAsync drives the run: it resolves an id tool and a stat tool, records the caller's
 * identity and the owner, group and mode of each fixed path, then reads the systemd units or the
 * launchd job. From those results it predicts the identity the client would run under, checks
 * traverse and write bits along the socket path, and turns mismatches into sorted warning
 * findings. A failing section becomes an error entry instead of ending the run, while a requested
 * cancellation is rethrown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Versioning;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using TeldeTo.Cloud.TroubleshootCommands.Info;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections {
    /// <summary>
    /// Collects Linux and macOS local RPC diagnostics through fixed local tools.
    /// </summary>
    [UnsupportedOSPlatform("windows")]
    internal static class UnixLocalRpcDiagnostics {
        /// <summary>
        /// Fixed launcher and client executable locations; both are stat-ed, and their set-user-ID
        /// and set-group-ID bits decide the predicted identity in AnalyzeCliSocketAccess.
        /// </summary>
        private const string LauncherPath = "/usr/local/bin/teldeto-cloud";
        private const string CliPath = "/opt/teldeto/cloud/Cli/TeldeTo.Cloud.Cli";
        /// <summary>
        /// The socket paths are also compared with service manager settings: the Linux one with the
        /// systemd Listen property, the macOS one with the plist SockPathName value.
        /// </summary>
        internal const string LinuxSocketPath = "/run/teldeto-cloud/service.socket";
        internal const string MacOsSocketPath = "/var/run/cloud.teldeto.service.socket";
        /// <summary>
        /// Read directly from disk by CollectLaunchdAsync, which refuses it when it is a symbolic
        /// link.
        /// </summary>
        private const string MacOsPlistPath = "/Library/LaunchDaemons/cloud.teldeto.plist";

        /// <summary>
        /// ResolveTrustedTool tries candidates in list order and returns the first that exists and
        /// passes its permission checks, so /usr/bin wins over /bin whenever both qualify.
        /// </summary>
        private static readonly string[] LinuxIdPaths = {
            "/usr/bin/id",
            "/bin/id",
        };

        private static readonly string[] LinuxStatPaths = {
            "/usr/bin/stat",
            "/bin/stat",
        };

        private static readonly string[] LinuxSystemctlPaths = {
            "/usr/bin/systemctl",
            "/bin/systemctl",
        };

        private static readonly string[] MacOsIdPaths = {
            "/usr/bin/id",
        };

        private static readonly string[] MacOsStatPaths = {
            "/usr/bin/stat",
        };

        private static readonly string[] MacOsLaunchctlPaths = {
            "/bin/launchctl",
        };

        /// <summary>
        /// Role is the lookup key for later Single calls, so each role must occur exactly once per
        /// platform list. SocketTraversal marks directories whose execute bit is checked for the
        /// predicted client, and ExpectedSymbolicLink suppresses the UnexpectedSymbolicLink finding
        /// for that path.
        /// </summary>
        private sealed record PathSpecification(
            string Role,
            string Path,
            bool SocketTraversal,
            bool ExpectedSymbolicLink = false);

        /// <summary>
        /// Only the exit code and standard output are kept; standard error is drained but dropped.
        /// </summary>
        private sealed record ToolResult(int ExitCode, string Output);

        /// <summary>
        /// Carries a nonzero tool exit status so GetPlatformErrorCode can report it, and so
        /// CollectSystemdAsync can tell a failed systemctl run apart from a parse failure.
        /// </summary>
        private sealed class ToolExitException : Exception {
            public ToolExitException(int exitCode) {
                ExitCode = exitCode;
            }

            public int ExitCode { get; }
        }

        /// <summary>
        /// Order matters: identity and path metadata must exist before AnalyzeCliSocketAccess, and
        /// the findings need paths, the service manager layout and the access result together. Each
        /// section catches its own failure, so the document is returned even when most sections
        /// fail.
        /// </summary>
        public static async Task<LocalRpcDiagnosticsDocument> CollectAsync(
            LocalRpcConnectionInfo connection,
            System.Threading.CancellationToken cancellationToken) {
            // Repeats the attribute's platform rule at run time, because the collectors below
            // branch only between Linux and macOS.
            if (!OperatingSystem.IsLinux() && !OperatingSystem.IsMacOS()) {
                throw new PlatformNotSupportedException("Local RPC diagnostics are supported only on Linux and macOS.");
            }

            var errors = new List<DiagnosticCollectionErrorInfo>();
            var findings = new List<DiagnosticFindingInfo>();
            var platform = OperatingSystem.IsLinux() ? "Linux" : "macOS";

            // Stays null when the id tool is missing or any id call fails; AnalyzeCliSocketAccess
            // then returns no predicted identity.
            UnixIdentityInfo identity = null;
            try {
                identity = await CollectIdentityAsync(
                    ResolveTrustedTool(OperatingSystem.IsLinux() ? LinuxIdPaths : MacOsIdPaths),
                    cancellationToken);
            } catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested) {
                // Only a cancellation of this call's own token escapes; any other
                // OperationCanceledException falls to the general handler and is recorded as an
                // Identity error.
                throw;
            } catch (Exception exception) {
                AddCollectionError(errors, "Identity", exception);
            }

            // A null stat tool does not stop the loop: each path is then recorded as incomplete,
            // with existence and link status still taken from the file system.
            string statTool = null;
            try {
                statTool = ResolveTrustedTool(OperatingSystem.IsLinux() ? LinuxStatPaths : MacOsStatPaths);
            } catch (Exception exception) {
                AddCollectionError(errors, "PathMetadataTool", exception);
            }

            var pathSpecifications = GetPathSpecifications();
            var paths = new List<UnixPathInfo>(pathSpecifications.Count);
            foreach (var pathSpecification in pathSpecifications) {
                // Checked per path because each iteration starts a separate stat process.
                cancellationToken.ThrowIfCancellationRequested();
                if (statTool == null) {
                    paths.Add(CreateIncompletePath(pathSpecification));
                    continue;
                }

                try {
                    paths.Add(await CollectPathAsync(statTool, pathSpecification, cancellationToken));
                } catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested) {
                    throw;
                } catch (Exception exception) {
                    // The role is appended to the section name, for example
                    // "PathMetadata:CliExecutable", so errors for different paths stay apart after
                    // sorting.
                    AddCollectionError(errors, "PathMetadata:" + pathSpecification.Role, exception);
                    paths.Add(CreateIncompletePath(pathSpecification));
                }
            }

            UnixServiceManagerInfo serviceManager = null;
            try {
                serviceManager = OperatingSystem.IsLinux()
                    ? await CollectSystemdAsync(errors, cancellationToken)
                    : await CollectLaunchdAsync(errors, cancellationToken);
            } catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested) {
                throw;
            } catch (Exception exception) {
                AddCollectionError(errors, "ServiceManager", exception);
            }

            CliModeAccessInfo modeAccess = null;
            try {
                // Runs even with a null identity or incomplete paths; the Single lookups inside
                // throw if a role is missing or repeated, which lands here as a CliModeAccess
                // error.
                modeAccess = AnalyzeCliSocketAccess(identity, paths, pathSpecifications);
            } catch (Exception exception) {
                AddCollectionError(errors, "CliModeAccess", exception);
            }

            // The order of these calls does not shape the output, because findings are
            // deduplicated by AddFinding and sorted below.
            AddPathFindings(findings, paths, serviceManager);
            AddModeAccessFindings(findings, modeAccess);
            AddManagedConfigurationFindings(findings, paths, serviceManager);
            if (errors.Count > 0) {
                AddFinding(
                    findings,
                    "DiagnosticsIncomplete",
                    "One or more local RPC diagnostic sections could not be collected completely.");
            }

            // Findings sort ordinally by code then summary, and errors by section then exception
            // type, so identical inputs yield identical documents.
            return new LocalRpcDiagnosticsDocument(
                1,
                platform,
                "UnixModeBitsOnly; ACLs and security modules can impose additional restrictions.",
                identity,
                modeAccess,
                connection,
                paths,
                serviceManager,
                findings
                    .OrderBy(finding => finding.Code, System.StringComparer.Ordinal)
                    .ThenBy(finding => finding.Summary, System.StringComparer.Ordinal)
                    .ToArray(),
                errors
                    .OrderBy(error => error.Section, System.StringComparer.Ordinal)
                    .ThenBy(error => error.ExceptionType, System.StringComparer.Ordinal)
                    .ToArray());
        }

        /// <summary>
        /// Fallback document for a collection that failed as a whole: no identity, access result,
        /// paths or service manager, one DiagnosticsIncomplete warning, and one error whose code
        /// comes from the exception chain through GetPlatformErrorCode.
        /// </summary>
        public static LocalRpcDiagnosticsDocument CreateIncomplete(
            LocalRpcConnectionInfo connection,
            Exception exception) {
            return new LocalRpcDiagnosticsDocument(
                1,
                OperatingSystem.IsLinux() ? "Linux" : "macOS",
                "UnixModeBitsOnly; ACLs and security modules can impose additional restrictions.",
                null,
                null,
                connection,
                Array.Empty<UnixPathInfo>(),
                null,
                new[] {
                    new DiagnosticFindingInfo(
                        "DiagnosticsIncomplete",
                        "Warning",
                        "Local RPC diagnostics could not be collected."),
                },
                new[] {
                    new DiagnosticCollectionErrorInfo(
                        "LocalRpcDiagnostics",
                        (exception.GetType().FullName ?? exception.GetType().Name),
                        GetPlatformErrorCode(exception)),
                });
        }

        /// <summary>
        /// Builds a new list on each call, ordered from the root down to the client executable,
        /// then the platform's socket chain. AddPathFindings calls it again to look up
        /// ExpectedSymbolicLink by role. Only the root and socket-chain directories carry
        /// SocketTraversal, because only the socket's parents are checked for the execute bit.
        /// </summary>
        private static IReadOnlyList<PathSpecification> GetPathSpecifications() {
            var paths = new List<PathSpecification> {
                new(
                    "RootDirectory",
                    "/",
                    true),
                new(
                    "UsrDirectory",
                    "/usr",
                    false),
                new(
                    "UsrLocalDirectory",
                    "/usr/local",
                    false),
                new(
                    "LauncherDirectory",
                    "/usr/local/bin",
                    false),
                new(
                    "CliLauncher",
                    LauncherPath,
                    false),
                new(
                    "OptDirectory",
                    "/opt",
                    false),
                new(
                    "TeldeToDirectory",
                    "/opt/teldeto",
                    false),
                new(
                    "CloudDirectory",
                    "/opt/teldeto/cloud",
                    false),
                new(
                    "CliDirectory",
                    "/opt/teldeto/cloud/Cli",
                    false),
                new(
                    "CliExecutable",
                    CliPath,
                    false),
            };

            // On Linux the socket is reached through /run and its own directory, so both
            // directories plus the root must be traversable.
            if (OperatingSystem.IsLinux()) {
                paths.Add(new PathSpecification(
                    "SocketRootDirectory",
                    "/run",
                    true));
                paths.Add(new PathSpecification(
                    "SocketDirectory",
                    "/run/teldeto-cloud",
                    true));
                paths.Add(new PathSpecification(
                    "LocalRpcSocket",
                    LinuxSocketPath,
                    false));
            } else {
                // On macOS /var is expected to be a symbolic link into /private, so the code
                // checks traversal along /private, /private/var and /private/var/run, while /var
                // and /var/run are recorded without traversal checks.
                paths.Add(new PathSpecification(
                    "MacOsVarLink",
                    "/var",
                    false,
                    true));
                paths.Add(new PathSpecification(
                    "MacOsRunDirectory",
                    "/var/run",
                    false));
                paths.Add(new PathSpecification(
                    "SocketRootDirectory",
                    "/private",
                    true));
                paths.Add(new PathSpecification(
                    "SocketVarDirectory",
                    "/private/var",
                    true));
                paths.Add(new PathSpecification(
                    "SocketDirectory",
                    "/private/var/run",
                    true));
                paths.Add(new PathSpecification(
                    "LocalRpcSocket",
                    MacOsSocketPath,
                    false));
            }

            return paths;
        }

        /// <summary>
        /// Runs the id tool five times, for real and effective user and group and then the group
        /// list; any nonzero exit or non-numeric output throws. Supplementary groups leave out the
        /// real and effective group and are deduplicated and sorted, for example "-G" output "20 61
        /// 12 20" with both primary groups 20 gives [12, 61].
        /// </summary>
        private static async Task<UnixIdentityInfo> CollectIdentityAsync(
            string idTool,
            System.Threading.CancellationToken cancellationToken) {
            var realUserId = await RunIdAsync(idTool, "-ru", cancellationToken);
            var effectiveUserId = await RunIdAsync(idTool, "-u", cancellationToken);
            var realGroupId = await RunIdAsync(idTool, "-rg", cancellationToken);
            var effectiveGroupId = await RunIdAsync(idTool, "-g", cancellationToken);

            var groupsResult = await ExecuteToolAsync(
                idTool,
                new[] { "-G" },
                cancellationToken);
            EnsureSuccess(groupsResult.ExitCode);

            // An empty separator array splits on any whitespace, including the trailing newline.
            var supplementaryGroups = groupsResult.Output
                .Split(Array.Empty<char>(), System.StringSplitOptions.RemoveEmptyEntries)
                .Select(ParseUnsignedInteger)
                .Where(groupId => groupId != realGroupId && groupId != effectiveGroupId)
                .Distinct()
                .OrderBy(groupId => groupId)
                .ToArray();

            return new UnixIdentityInfo(
                realUserId,
                effectiveUserId,
                realGroupId,
                effectiveGroupId,
                supplementaryGroups);
        }

        /// <summary>
        /// Trims the trailing newline and parses the rest as one unsigned number, so any extra text
        /// makes ParseUnsignedInteger throw FormatException.
        /// </summary>
        private static async Task<uint> RunIdAsync(
            string idTool,
            string argument,
            System.Threading.CancellationToken cancellationToken) {
            var result = await ExecuteToolAsync(
                idTool,
                new[] { argument },
                cancellationToken);
            EnsureSuccess(result.ExitCode);
            return ParseUnsignedInteger(result.Output.Trim());
        }

        /// <summary>
        /// Reads the link target first without following it, then asks stat for four fields: file
        /// type, owner ID, group ID and an octal mode that includes the special bits. A nonzero
        /// stat exit on a missing path still yields complete metadata, with Exists false.
        /// </summary>
        private static async Task<UnixPathInfo> CollectPathAsync(
            string statTool,
            PathSpecification pathSpecification,
            System.Threading.CancellationToken cancellationToken) {
            var linkTarget = TryGetLinkTarget(pathSpecification.Path);
            var isSymbolicLink = linkTarget != null;

            // On Linux "--" ends option parsing so the path is never read as an option; the macOS
            // format joins the high and low permission digits into one octal field.
            var arguments = OperatingSystem.IsLinux()
                ? new[] { "-c", "%F|%u|%g|%a", "--", pathSpecification.Path }
                : new[] { "-f", "%HT|%u|%g|%Mp%Lp", pathSpecification.Path };

            var result = await ExecuteToolAsync(
                statTool,
                arguments,
                cancellationToken);

            // A symbolic link counts as existing even with a missing target, so a failing stat on
            // a link throws instead of reporting absence.
            if (result.ExitCode != 0) {
                if (!PathExists(pathSpecification.Path, isSymbolicLink)) {
                    return new UnixPathInfo(
                        pathSpecification.Role,
                        pathSpecification.Path,
                        MetadataComplete: true,
                        Exists: false,
                        ObjectType: null,
                        OwnerUserId: null,
                        OwnerGroupId: null,
                        ModeOctal: null,
                        SetUserId: null,
                        SetGroupId: null,
                        IsSymbolicLink: isSymbolicLink);
                }

                throw new ToolExitException(result.ExitCode);
            }

            // Exactly four pipe-separated fields are required; anything else is a FormatException,
            // recorded by CollectAsync as a path error.
            var fields = result.Output.Trim().Split('|');
            if (fields.Length != 4) {
                throw new FormatException("The stat output did not contain the expected fields.");
            }

            // Example: a mode field of "4755" parses to 2541; ModeOctal becomes "4755", SetUserId
            // is true since 2541 & 0x800 is nonzero, and SetGroupId is false since 2541 & 0x400 is
            // zero. A field of "755" becomes "0755".
            var mode = ParseMode(fields[3]);
            var objectType = NormalizeObjectType(fields[0]);
            return new UnixPathInfo(
                pathSpecification.Role,
                pathSpecification.Path,
                MetadataComplete: true,
                Exists: true,
                ObjectType: objectType,
                OwnerUserId: ParseUnsignedInteger(fields[1]),
                OwnerGroupId: ParseUnsignedInteger(fields[2]),
                ModeOctal: System.Convert.ToString(mode, 8).PadLeft(4, '0'),
                SetUserId: (mode & 0x800) != 0,
                SetGroupId: (mode & 0x400) != 0,
                IsSymbolicLink: isSymbolicLink || objectType == "SymbolicLink");
        }

        /// <summary>
        /// Predicts the client's identity only when the collector runs with effective user ID 0;
        /// otherwise, or when the launcher or executable is not a complete, non-link regular file,
        /// it returns mode "UnixModeBitsOnly" with no prediction, no checks and a null result.
        /// </summary>
        private static CliModeAccessInfo AnalyzeCliSocketAccess(
            UnixIdentityInfo collectorIdentity,
            IReadOnlyList<UnixPathInfo> paths,
            IReadOnlyList<PathSpecification> pathSpecifications) {
            var checks = new List<PathAccessCheckInfo>();
            if (collectorIdentity == null || collectorIdentity.EffectiveUserId != 0) {
                return new CliModeAccessInfo(
                    "UnixModeBitsOnly",
                    null,
                    checks,
                    null,
                    null);
            }

            // Single throws if the role is missing or repeated; CollectAsync records that as a
            // CliModeAccess error.
            var launcher = paths.Single(path => path.Role == "CliLauncher");
            var executable = paths.Single(path => path.Role == "CliExecutable");

            if (!HasCompleteModeMetadata(launcher) ||
                !HasCompleteModeMetadata(executable) ||
                launcher.ObjectType != "RegularFile" ||
                executable.ObjectType != "RegularFile" ||
                launcher.IsSymbolicLink ||
                executable.IsSymbolicLink) {
                return new CliModeAccessInfo(
                    "UnixModeBitsOnly",
                    null,
                    checks,
                    null,
                    null);
            }

            // The launcher's set-ID bits replace the collector's effective IDs, then the
            // executable's set-ID bits replace the launcher's. Example: a plain launcher and an
            // executable that is set-user-ID and owned by user 1001 give effective user 1001 with
            // the collector's effective group. Real IDs and supplementary groups always come from
            // the collector.
            var launcherUserId = launcher.SetUserId == true
                ? launcher.OwnerUserId.Value
                : collectorIdentity.EffectiveUserId;
            var launcherGroupId = launcher.SetGroupId == true
                ? launcher.OwnerGroupId.Value
                : collectorIdentity.EffectiveGroupId;
            var userId = executable.SetUserId == true
                ? executable.OwnerUserId.Value
                : launcherUserId;
            var groupId = executable.SetGroupId == true
                ? executable.OwnerGroupId.Value
                : launcherGroupId;
            var predictedIdentity = new PredictedExecutionIdentityInfo(
                collectorIdentity.RealUserId,
                userId,
                collectorIdentity.RealGroupId,
                groupId,
                collectorIdentity.SupplementaryGroupIds);

            // Each SocketTraversal directory is checked for the execute bit, in the order of the
            // specification list.
            foreach (var pathSpecification in
                pathSpecifications.Where(path => path.SocketTraversal)) {
                var path = paths.Single(item => item.Role == pathSpecification.Role);
                checks.Add(EvaluatePermission(
                    path,
                    predictedIdentity,
                    requiredOtherBit: 0x1,
                    "Traverse"));
            }

            // The socket itself needs the write bit; it is kept apart from the traversal checks in
            // the result.
            var socket = EvaluatePermission(
                paths.Single(path => path.Role == "LocalRpcSocket"),
                predictedIdentity,
                requiredOtherBit: 0x2,
                "Write");
            var allChecks = checks.Append(socket).ToArray();
            // Example: if every check is allowed except one with unknown metadata, the overall
            // result is null rather than true; a single denial with no unknowns makes it false.
            var allowed = allChecks.Any(check => check.Allowed == null)
                ? null as bool?
                : allChecks.All(check => check.Allowed == true);

            return new CliModeAccessInfo(
                "UnixModeBitsOnly",
                predictedIdentity,
                checks,
                socket,
                allowed);
        }

        /// <summary>
        /// Picks one permission class as Unix does: owner when the effective user owns the path,
        /// else group when the effective or any supplementary group matches, else other. The
        /// requested other bit is shifted into that class, so a denial in the owner class is final
        /// even if the other bits would allow it.
        /// </summary>
        private static PathAccessCheckInfo EvaluatePermission(
            UnixPathInfo path,
            PredictedExecutionIdentityInfo identity,
            int requiredOtherBit,
            string permission) {
            // Missing metadata, a missing path or a symbolic link gives an undetermined check,
            // which makes the overall access result null.
            if (!HasCompleteModeMetadata(path) || !path.Exists || path.IsSymbolicLink) {
                return new PathAccessCheckInfo(
                    path.Path,
                    permission,
                    Allowed: null,
                    Reason: null);
            }

            // An effective user ID of 0 is treated as allowed whatever the mode bits say.
            if (identity.EffectiveUserId == 0) {
                return new PathAccessCheckInfo(
                    path.Path,
                    permission,
                    Allowed: true,
                    Reason: "PrivilegedRoot");
            }

            // ModeOctal is text, so it is parsed back from base 8 before masking.
            var mode = System.Convert.ToInt32(path.ModeOctal, 8);
            int requiredBit;
            string reason;
            if (identity.EffectiveUserId == path.OwnerUserId) {
                // Example: write for the owner is 2 << 6 = 128 (octal 200); a mode of 0600 masks
                // to 128, so access is allowed.
                requiredBit = requiredOtherBit << 6;
                reason = "Owner";
            } else if (identity.EffectiveGroupId == path.OwnerGroupId ||
                identity.SupplementaryGroupIds.Contains(path.OwnerGroupId.Value)) {
                // Example: traverse for the group is 1 << 3 = 8 (octal 010); a mode of 0750 masks
                // to 8, so traversal is allowed.
                requiredBit = requiredOtherBit << 3;
                reason = "Group";
            } else {
                requiredBit = requiredOtherBit;
                reason = "Other";
            }

            return new PathAccessCheckInfo(
                path.Path,
                permission,
                (mode & requiredBit) == requiredBit,
                reason);
        }

        /// <summary>
        /// The service manager's layout and properties, as CollectAsync reads them; its errors are left out.
        /// </summary>
        internal static Task<UnixServiceManagerInfo> CollectServiceManagerAsync(System.Threading.CancellationToken cancellationToken) {
            // The collectors record their per-section failures into this list, which is dropped
            // here; an unresolvable systemctl or a thrown exception still reaches the caller.
            var errors = new List<DiagnosticCollectionErrorInfo>();
            return OperatingSystem.IsLinux()
                ? CollectSystemdAsync(errors, cancellationToken)
                : CollectLaunchdAsync(errors, cancellationToken);
        }

        /// <summary>
        /// The systemctl lookup is outside any catch, so a missing tool propagates to the caller.
        /// The service unit is read first, then the socket unit, each with its own error section. A
        /// nonzero systemctl exit for the socket unit is turned into a recorded LoadState of
        /// not-found instead of an error.
        /// </summary>
        private static async Task<UnixServiceManagerInfo> CollectSystemdAsync(
            ICollection<DiagnosticCollectionErrorInfo> errors,
            System.Threading.CancellationToken cancellationToken) {
            var systemctl = ResolveTrustedTool(LinuxSystemctlPaths);
            var properties = new List<ServiceManagerPropertyInfo>();

            try {
                properties.AddRange(await CollectSystemdUnitAsync(
                    systemctl,
                    "teldeto-cloud.service",
                    new[] {
                        "ActiveState",
                        "After",
                        "FragmentPath",
                        "Group",
                        "LoadState",
                        "MainPID",
                        "Requires",
                        "SubState",
                        "UnitFileState",
                        "User",
                    },
                    cancellationToken));
            } catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested) {
                throw;
            } catch (Exception exception) {
                AddCollectionError(
                    errors,
                    "Systemd:teldeto-cloud.service",
                    exception);
            }

            try {
                properties.AddRange(await CollectSystemdUnitAsync(
                    systemctl,
                    "teldeto-cloud-service.socket",
                    new[] {
                        "Accept",
                        "ActiveState",
                        "DirectoryMode",
                        "FileDescriptorName",
                        "FragmentPath",
                        "Listen",
                        "LoadState",
                        "PartOf",
                        "RemoveOnStop",
                        "SocketGroup",
                        "SocketMode",
                        "SocketUser",
                        "SubState",
                        "Triggers",
                        "UnitFileState",
                    },
                    cancellationToken));
            } catch (ToolExitException) {
                properties.Add(new ServiceManagerPropertyInfo(
                    "teldeto-cloud-service.socket",
                    "LoadState",
                    "not-found"));
            } catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested) {
                throw;
            } catch (Exception exception) {
                AddCollectionError(
                    errors,
                    "Systemd:teldeto-cloud-service.socket",
                    exception);
            }

            // The layout follows the load states: ManagedSocket when the socket unit has one other
            // than not-found, else LegacyPathBound when the service unit does, else Unavailable.
            // Example: socket "not-found" and service "loaded" give LegacyPathBound.
            var socketLoadState = GetProperty(
                properties,
                "teldeto-cloud-service.socket",
                "LoadState");
            var serviceLoadState = GetProperty(
                properties,
                "teldeto-cloud.service",
                "LoadState");
            var layout = !string.Equals(socketLoadState, "not-found", System.StringComparison.OrdinalIgnoreCase) &&
                !string.IsNullOrEmpty(socketLoadState)
                    ? "ManagedSocket"
                    : !string.Equals(serviceLoadState, "not-found", System.StringComparison.OrdinalIgnoreCase) &&
                        !string.IsNullOrEmpty(serviceLoadState)
                            ? "LegacyPathBound"
                            : "Unavailable";

            return new UnixServiceManagerInfo(
                "systemd",
                layout,
                SortProperties(properties));
        }

        /// <summary>
        /// Requests only the listed properties and parses "name=value" lines, splitting at the
        /// first '=' so values containing '=' stay whole. Lines without '=' or starting with it are
        /// skipped, as are names not requested, and a result without LoadState throws
        /// FormatException.
        /// </summary>
        private static async Task<IReadOnlyList<ServiceManagerPropertyInfo>> CollectSystemdUnitAsync(
            string systemctl,
            string unit,
            IReadOnlyList<string> allowedProperties,
            System.Threading.CancellationToken cancellationToken) {
            var arguments = new List<string> { "show", unit, "--no-pager" };
            foreach (var property in allowedProperties) {
                arguments.Add("--property=" + property);
            }

            var result = await ExecuteToolAsync(
                systemctl,
                arguments,
                cancellationToken);
            EnsureSuccess(result.ExitCode);

            // Ordinal matching, since systemd property names are case sensitive.
            var allowedPropertyNames = allowedProperties.ToHashSet(System.StringComparer.Ordinal);
            var properties = new List<ServiceManagerPropertyInfo>();
            foreach (var line in SplitLines(result.Output)) {
                var separatorIndex = line.IndexOf('=');
                if (separatorIndex <= 0) {
                    continue;
                }

                var name = line.Substring(0, separatorIndex);
                if (!allowedPropertyNames.Contains(name)) {
                    continue;
                }

                properties.Add(new ServiceManagerPropertyInfo(
                    unit,
                    name,
                    NormalizeSystemdPropertyValue(
                        name,
                        line.Substring(separatorIndex + 1))));
            }

            if (!properties.Any(property => property.Name == "LoadState")) {
                throw new FormatException("The systemd output did not contain the required load state.");
            }

            return properties;
        }

        /// <summary>
        /// Reads the property list first and launchctl second. The layout is ManagedSocket when a
        /// Grpc socket dictionary is found, LegacyPathBound when the list parsed without one,
        /// Unknown when it existed but failed to parse, and Unavailable when there is no file. The
        /// launchctl outcome never changes the layout.
        /// </summary>
        private static async Task<UnixServiceManagerInfo> CollectLaunchdAsync(
            ICollection<DiagnosticCollectionErrorInfo> errors,
            System.Threading.CancellationToken cancellationToken) {
            var properties = new List<ServiceManagerPropertyInfo>();
            var hasPlist = File.Exists(MacOsPlistPath);
            var hasManagedSocket = false;
            var plistParsed = false;

            if (hasPlist) {
                try {
                    // A symbolic link here is refused with an InvalidDataException, recorded as a
                    // LaunchdPlist error, and leaves the layout Unknown.
                    if (TryGetLinkTarget(MacOsPlistPath) != null) {
                        throw new InvalidDataException(
                            "The launchd property list is an unexpected symbolic link.");
                    }

                    // FileShare.ReadWrite lets the file be opened even while another process holds
                    // it open for writing.
                    await using var plistStream = new FileStream(
                        MacOsPlistPath,
                        FileMode.Open,
                        FileAccess.Read,
                        FileShare.ReadWrite);
                    // Property lists usually carry a DOCTYPE; ignoring the DTD with no resolver
                    // lets the document load without processing or fetching it, where prohibiting
                    // it would throw.
                    using var plistReader = XmlReader.Create(plistStream, new XmlReaderSettings {
                        Async = true,
                        DtdProcessing = DtdProcessing.Ignore,
                        XmlResolver = null,
                    });
                    var root = (await XDocument
                        .LoadAsync(plistReader, LoadOptions.None, cancellationToken))
                        .Root;
                    // The root element is expected to hold a top-level dict; its absence throws
                    // and is recorded as a LaunchdPlist error.
                    var dictionary = root?.Element("dict");
                    if (dictionary == null) {
                        throw new FormatException(
                            "The launchd property list does not contain a root dictionary.");
                    }

                    // Only these scalar keys are kept; AddPlistScalar skips absent keys and any
                    // value that is not a string, integer or boolean.
                    var values = ReadPlistDictionary(dictionary);
                    AddPlistScalar(properties, values, "Label");
                    AddPlistScalar(properties, values, "UserName");
                    AddPlistScalar(properties, values, "GroupName");
                    AddPlistScalar(properties, values, "RunAtLoad");
                    AddPlistScalar(properties, values, "KeepAlive");

                    // A managed socket is recognised only by a Sockets dictionary holding a "Grpc"
                    // dictionary. Its keys are filed under the unit "cloud.teldeto/Grpc".
                    if (values.TryGetValue("Sockets", out var sockets) &&
                        sockets.Name.LocalName == "dict" &&
                        ReadPlistDictionary(sockets).TryGetValue("Grpc", out var socket) &&
                        socket.Name.LocalName == "dict") {
                        hasManagedSocket = true;
                        var socketValues = ReadPlistDictionary(socket);
                        const string socketUnit = "cloud.teldeto/Grpc";
                        AddPlistScalar(properties, socketValues, "SockPathName", socketUnit);
                        AddPlistScalar(properties, socketValues, "SockType", socketUnit);
                        AddPlistScalar(properties, socketValues, "SockPathOwner", socketUnit);
                        AddPlistScalar(properties, socketValues, "SockPathGroup", socketUnit);
                        AddPlistScalar(properties, socketValues, "SockPathMode", socketUnit);
                    }

                    // Set only after every step above succeeded, which is what separates
                    // LegacyPathBound from Unknown in the layout below.
                    plistParsed = true;
                } catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested) {
                    throw;
                } catch (Exception exception) {
                    AddCollectionError(errors, "LaunchdPlist", exception);
                }
            }

            try {
                var result = await ExecuteToolAsync(
                    ResolveTrustedTool(MacOsLaunchctlPaths),
                    new[] { "print", "system/cloud.teldeto" },
                    cancellationToken);

                // Example: a line "\tlast exit code = 0" trims to "last exit code = 0", splits at
                // index 14, and is stored as LastExitCode with value "0". Only the four listed
                // names are kept.
                if (result.ExitCode == 0) {
                    var runtimeNames = new HashSet<string>(System.StringComparer.Ordinal) {
                        "active count",
                        "last exit code",
                        "pid",
                        "state",
                    };

                    foreach (var line in SplitLines(result.Output)) {
                        var trimmed = line.Trim();
                        var separatorIndex = trimmed.IndexOf(" = ", System.StringComparison.Ordinal);
                        if (separatorIndex <= 0) {
                            continue;
                        }

                        var name = trimmed.Substring(0, separatorIndex);
                        if (!runtimeNames.Contains(name)) {
                            continue;
                        }

                        properties.Add(new ServiceManagerPropertyInfo(
                            "system/cloud.teldeto",
                            ToUpperCamelCase(name),
                            trimmed.Substring(separatorIndex + 3)));
                    }

                    // A successful run with none of the listed names is a FormatException,
                    // recorded as a LaunchdRuntime error; properties already read from the list
                    // are kept.
                    if (!properties.Any(property => property.Unit == "system/cloud.teldeto")) {
                        throw new FormatException(
                            "The launchd output did not contain any allowlisted runtime properties.");
                    }
                } else if (hasPlist) {
                    properties.Add(new ServiceManagerPropertyInfo(
                        "system/cloud.teldeto",
                        "State",
                        "NotLoaded"));
                } else {
                    EnsureSuccess(result.ExitCode);
                }
            } catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested) {
                throw;
            } catch (Exception exception) {
                AddCollectionError(errors, "LaunchdRuntime", exception);
            }

            var layout = hasManagedSocket
                ? "ManagedSocket"
                : plistParsed
                    ? "LegacyPathBound"
                    : hasPlist
                        ? "Unknown"
                        : "Unavailable";

            return new UnixServiceManagerInfo(
                "launchd",
                layout,
                SortProperties(properties));
        }

        /// <summary>
        /// Property list dictionaries alternate key and value elements, so children are read in
        /// pairs. An odd count or a non-key element in a key slot throws FormatException, a
        /// repeated key makes Dictionary.Add throw, and an empty dict yields an empty map.
        /// </summary>
        private static Dictionary<string, XElement> ReadPlistDictionary(XElement dictionary) {
            var values = new Dictionary<string, XElement>(System.StringComparer.Ordinal);
            var children = dictionary.Elements().ToArray();
            for (var index = 0; index < children.Length; index += 2) {
                if (index + 1 >= children.Length || children[index].Name.LocalName != "key") {
                    throw new FormatException(
                        "The launchd property list contains a malformed dictionary.");
                }

                values.Add(children[index].Value, children[index + 1]);
            }

            return values;
        }

        /// <summary>
        /// Only true, false, string and integer values become properties; other types such as real,
        /// date, array or dict are skipped silently. Keys default to the job unit unless a socket
        /// unit is passed.
        /// </summary>
        private static void AddPlistScalar(
            ICollection<ServiceManagerPropertyInfo> properties,
            IReadOnlyDictionary<string, XElement> dictionary,
            string name,
            string unit = "cloud.teldeto") {
            if (!dictionary.TryGetValue(name, out var value)) {
                return;
            }

            var scalarValue = value.Name.LocalName switch {
                "true" => "true",
                "false" => "false",
                "string" or "integer" => value.Value,
                _ => null,
            };

            if (scalarValue != null) {
                properties.Add(new ServiceManagerPropertyInfo(
                    unit,
                    name,
                    scalarValue));
            }
        }

        /// <summary>
        /// A missing socket is reported only when the layout is ManagedSocket, and a wrong object
        /// type only when the stat metadata is complete. Each symbolic link among the fixed paths
        /// is reported unless its specification expects one.
        /// </summary>
        private static void AddPathFindings(
            ICollection<DiagnosticFindingInfo> findings,
            IReadOnlyList<UnixPathInfo> paths,
            UnixServiceManagerInfo serviceManager) {
            var socket = paths.Single(path => path.Role == "LocalRpcSocket");
            if (socket.MetadataComplete && !socket.Exists &&
                serviceManager?.Layout == "ManagedSocket") {
                AddFinding(findings, "SocketMissing", "The managed local RPC socket does not exist.");
            }

            if (socket.MetadataComplete && socket.Exists && socket.ObjectType != "Socket") {
                AddFinding(findings, "SocketTypeMismatch", "The local RPC socket path is not a Unix socket.");
            }

            foreach (var path in paths.Where(path => path.IsSymbolicLink)) {
                // Looks the specification up again by role, which relies on roles being unique in
                // the platform list.
                var expected = GetPathSpecifications()
                    .Single(item => item.Role == path.Role)
                    .ExpectedSymbolicLink;
                if (!expected) {
                    AddFinding(
                        findings,
                        "UnexpectedSymbolicLink",
                        "The fixed product path '" + path.Path + "' is an unexpected symbolic link.");
                }
            }
        }

        private static void AddModeAccessFindings(
            ICollection<DiagnosticFindingInfo> findings,
            CliModeAccessInfo access) {
            // Only a definite denial is reported; a null result, meaning undetermined, adds
            // nothing.
            if (access?.CanConnect == false) {
                AddFinding(findings, "CliSocketAccessDenied", "Unix mode bits deny the predicted CLI identity access to the local RPC socket.");
            }
        }

        private static void AddManagedConfigurationFindings(
            ICollection<DiagnosticFindingInfo> findings,
            IReadOnlyList<UnixPathInfo> paths,
            UnixServiceManagerInfo serviceManager) {
            // The expected managed configuration is compared only for the ManagedSocket layout;
            // legacy and unavailable layouts add no finding here.
            if (serviceManager?.Layout != "ManagedSocket") {
                return;
            }

            var socket = paths.Single(path => path.Role == "LocalRpcSocket");
            var platformMismatch = OperatingSystem.IsLinux()
                ? LinuxManagedConfigurationMismatch(serviceManager, socket, paths)
                : MacOsManagedConfigurationMismatch(serviceManager, socket);
            if (platformMismatch) {
                AddFinding(
                    findings,
                    "ManagedSocketConfigurationMismatch",
                    "The managed local RPC socket declaration does not match the expected or live configuration.");
            }
        }

        /// <summary>
        /// Any one missing or differing value counts as a mismatch. 0x180 is octal 0600 for the
        /// socket and 0x1c0 is octal 0700 for its directory, and both must also be owned by user
        /// and group 0 on disk.
        /// </summary>
        private static bool LinuxManagedConfigurationMismatch(
            UnixServiceManagerInfo serviceManager,
            UnixPathInfo socket,
            IReadOnlyList<UnixPathInfo> paths) {
            var socketDirectory = paths.Single(path => path.Role == "SocketDirectory");
            return
                !PropertyContains(serviceManager, "teldeto-cloud.service", "Requires", "teldeto-cloud-service.socket") ||
                !PropertyContains(serviceManager, "teldeto-cloud.service", "After", "teldeto-cloud-service.socket") ||
                !PropertyEquals(serviceManager, "teldeto-cloud.service", "User", "teldeto-cloud") ||
                !PropertyContains(serviceManager, "teldeto-cloud-service.socket", "Listen", LinuxSocketPath) ||
                !PropertyEquals(serviceManager, "teldeto-cloud-service.socket", "FileDescriptorName", "service") ||
                !PropertyEquals(serviceManager, "teldeto-cloud-service.socket", "SocketUser", "root") ||
                !PropertyEquals(serviceManager, "teldeto-cloud-service.socket", "SocketGroup", "root") ||
                !ModePropertyEquals(serviceManager, "teldeto-cloud-service.socket", "SocketMode", 0x180) ||
                !ModePropertyEquals(serviceManager, "teldeto-cloud-service.socket", "DirectoryMode", 0x1c0) ||
                !PropertyEquals(serviceManager, "teldeto-cloud-service.socket", "Accept", "no") ||
                !PropertyContains(serviceManager, "teldeto-cloud-service.socket", "Triggers", "teldeto-cloud.service") ||
                !PropertyContains(serviceManager, "teldeto-cloud-service.socket", "PartOf", "teldeto-cloud.service") ||
                !PropertyEquals(serviceManager, "teldeto-cloud-service.socket", "RemoveOnStop", "yes") ||
                PathMetadataMismatch(socket, 0, 0, 0x180) ||
                PathMetadataMismatch(socketDirectory, 0, 0, 0x1c0);
        }

        /// <summary>
        /// 0x1b0 is octal 0660, which is 432 in decimal; SockPathMode is compared as a decimal
        /// integer, so the list must contain 432. Owner and group are compared as text.
        /// </summary>
        private static bool MacOsManagedConfigurationMismatch(
            UnixServiceManagerInfo serviceManager,
            UnixPathInfo socket) {
            return
                !PropertyEquals(serviceManager, "cloud.teldeto", "UserName", "_teldeto-cloud") ||
                !PropertyEquals(serviceManager, "cloud.teldeto/Grpc", "SockPathName", MacOsSocketPath) ||
                !PropertyEquals(serviceManager, "cloud.teldeto/Grpc", "SockType", "stream") ||
                !PropertyEquals(serviceManager, "cloud.teldeto/Grpc", "SockPathOwner", "0") ||
                !PropertyEquals(serviceManager, "cloud.teldeto/Grpc", "SockPathGroup", "80") ||
                !DecimalModePropertyEquals(serviceManager, "cloud.teldeto/Grpc", "SockPathMode", 0x1b0) ||
                PathMetadataMismatch(socket, 0, 80, 0x1b0);
        }

        /// <summary>
        /// Incomplete stat data counts as no evidence and returns false, while complete data for a
        /// missing path is a mismatch. ModeOctal keeps the special bits, so an existing path with
        /// mode "2660" does not equal 0660.
        /// </summary>
        private static bool PathMetadataMismatch(
            UnixPathInfo path,
            uint userId,
            uint groupId,
            int mode) {
            if (!path.MetadataComplete) {
                return false;
            }

            if (!path.Exists) {
                return true;
            }

            if (!HasCompleteModeMetadata(path)) {
                return false;
            }

            return path.OwnerUserId != userId ||
                path.OwnerGroupId != groupId ||
                path.ModeOctal == null ||
                System.Convert.ToInt32(path.ModeOctal, 8) != mode;
        }

        /// <summary>
        /// A missing property gives null, which never equals the expected text, so it counts as a
        /// mismatch.
        /// </summary>
        private static bool PropertyEquals(
            UnixServiceManagerInfo serviceManager,
            string unit,
            string name,
            string expected) {
            return string.Equals(
                GetProperty(serviceManager.Properties, unit, name),
                expected,
                System.StringComparison.Ordinal);
        }

        /// <summary>
        /// Matches one whole space-separated token, for example "basic.target sysinit.target"
        /// contains "sysinit.target" but not "sysinit".
        /// </summary>
        private static bool PropertyContains(
            UnixServiceManagerInfo serviceManager,
            string unit,
            string name,
            string expected) {
            var raw = GetProperty(serviceManager.Properties, unit, name);
            return raw != null &&
                raw.Split(' ', System.StringSplitOptions.RemoveEmptyEntries)
                    .Contains(expected, System.StringComparer.Ordinal);
        }

        /// <summary>
        /// Sorts the four list-valued properties so the output does not depend on systemd's order,
        /// for example "b.service a.socket" becomes "a.socket b.service".
        /// </summary>
        private static string NormalizeSystemdPropertyValue(string name, string value) {
            if (name != "After" && name != "PartOf" && name != "Requires" &&
                name != "Triggers") {
                return value;
            }

            return string.Join(
                ' ',
                value
                    .Split(' ', System.StringSplitOptions.RemoveEmptyEntries)
                    .OrderBy(item => item, System.StringComparer.Ordinal));
        }

        /// <summary>
        /// Three or four octal digits are read as octal, anything else as plain decimal. Example:
        /// "0600" and "600" both give 384, which equals 0x180; "384" has an 8, so it is read as
        /// decimal 384 and also matches.
        /// </summary>
        private static bool ModePropertyEquals(
            UnixServiceManagerInfo serviceManager,
            string unit,
            string name,
            int expected) {
            var raw = GetProperty(serviceManager.Properties, unit, name);
            if (raw == null) {
                return false;
            }

            var normalized = raw.Trim();
            if ((normalized.Length is 3 or 4) &&
                normalized.All(character => character is >= '0' and <= '7')) {
                return System.Convert.ToInt32(normalized, 8) == expected;
            }

            return int.TryParse(
                normalized,
                NumberStyles.None,
                CultureInfo.InvariantCulture,
                out var decimalValue) &&
                decimalValue == expected;
        }

        /// <summary>
        /// NumberStyles.None accepts only digits, so signs, spaces or an octal form such as "0660"
        /// read as the wrong number and fail the comparison.
        /// </summary>
        private static bool DecimalModePropertyEquals(
            UnixServiceManagerInfo serviceManager,
            string unit,
            string name,
            int expected) {
            var raw = GetProperty(serviceManager.Properties, unit, name);
            return raw != null &&
                int.TryParse(
                    raw,
                    NumberStyles.None,
                    CultureInfo.InvariantCulture,
                    out var decimalValue) &&
                decimalValue == expected;
        }

        /// <summary>
        /// Returns null when the unit and name are absent; a repeated unit and name pair makes
        /// SingleOrDefault throw InvalidOperationException.
        /// </summary>
        private static string GetProperty(
            IEnumerable<ServiceManagerPropertyInfo> properties,
            string unit,
            string name) {
            return properties.SingleOrDefault(
                property => property.Unit == unit && property.Name == name)?.Value;
        }

        private static IReadOnlyList<ServiceManagerPropertyInfo> SortProperties(
            IEnumerable<ServiceManagerPropertyInfo> properties) {
            // Ordinal sorting by unit then name keeps the property list stable between runs.
            return properties
                .OrderBy(property => property.Unit, System.StringComparer.Ordinal)
                .ThenBy(property => property.Name, System.StringComparer.Ordinal)
                .ToArray();
        }

        private static void AddFinding(
            ICollection<DiagnosticFindingInfo> findings,
            string code,
            string summary) {
            // Deduplicates on code and summary together; UnexpectedSymbolicLink summaries include
            // the path, so each link still gets its own finding.
            if (findings.Any(finding => finding.Code == code && finding.Summary == summary)) {
                return;
            }

            findings.Add(new DiagnosticFindingInfo(code, "Warning", summary));
        }

        private static void AddCollectionError(
            ICollection<DiagnosticCollectionErrorInfo> errors,
            string section,
            Exception exception) {
            // The full type name is preferred and the short name used only when it is null; the
            // code comes from the exception chain.
            errors.Add(new DiagnosticCollectionErrorInfo(
                section,
                exception.GetType().FullName ?? exception.GetType().Name,
                GetPlatformErrorCode(exception)));
        }

        /// <summary>
        /// Walks the inner exception chain and returns the first tool exit code or native
        /// Win32Exception error, such as from a failed process start; null when neither appears.
        /// </summary>
        private static int? GetPlatformErrorCode(Exception exception) {
            for (Exception current = exception; current != null; current = current.InnerException) {
                if (current is ToolExitException toolExit) {
                    return toolExit.ExitCode;
                }

                if (current is Win32Exception win32) {
                    return win32.NativeErrorCode;
                }
            }

            return null;
        }

        /// <summary>
        /// Tries each candidate in order: a missing file is skipped, a link is followed to its
        /// final target, and a target that is a directory or missing is skipped. The target is also
        /// skipped when it or its directory has group or other write bits. The resolved full path
        /// is returned, so the process starts at the real location. Example: mode 0755 in a 0755
        /// directory passes, mode 0775 is skipped.
        /// </summary>
        private static string ResolveTrustedTool(IEnumerable<string> candidates) {
            // File.GetUnixFileMode is not available on Windows, hence this guard.
            if (OperatingSystem.IsWindows()) {
                throw new PlatformNotSupportedException("Unix diagnostic tools are unavailable on Windows.");
            }

            foreach (var candidate in candidates) {
                var file = new FileInfo(candidate);
                if (!file.Exists) {
                    continue;
                }

                var resolved = file.LinkTarget == null
                    ? file
                    : file.ResolveLinkTarget(true) as FileInfo;
                if (resolved == null || !resolved.Exists) {
                    continue;
                }

                var fileMode = File.GetUnixFileMode(resolved.FullName);
                var directoryMode = File.GetUnixFileMode(resolved.DirectoryName!);
                if ((fileMode & (UnixFileMode.OtherWrite | UnixFileMode.GroupWrite)) != 0 ||
                    (directoryMode & (UnixFileMode.OtherWrite | UnixFileMode.GroupWrite)) != 0) {
                    continue;
                }

                return resolved.FullName;
            }

            // Thrown when every candidate was skipped, which the callers record as a section
            // error.
            throw new FileNotFoundException("No trusted fixed-path diagnostic tool was available.");
        }

        private static async Task<ToolResult> ExecuteToolAsync(
            string fileName,
            IEnumerable<string> arguments,
            System.Threading.CancellationToken cancellationToken) {
            // No shell is involved and each argument is passed separately, so paths and property
            // names need no quoting.
            var startInfo = new ProcessStartInfo {
                FileName = fileName,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true,
            };
            // The C locale keeps tool output untranslated, which the type and "name = value"
            // parsers depend on.
            startInfo.Environment["LANG"] = "C";
            startInfo.Environment["LC_ALL"] = "C";
            foreach (var argument in arguments) {
                startInfo.ArgumentList.Add(argument);
            }

            using var process = new Process { StartInfo = startInfo };
            process.Start();
            // Both pipes are drained at once before waiting, so a tool that fills one pipe cannot
            // block its own exit.
            var outputTask = process.StandardOutput.ReadToEndAsync();
            var errorTask = process.StandardError.ReadToEndAsync();

            try {
                await process
                    .WaitForExitAsync(cancellationToken);
            } catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested) {
                // On cancellation the process tree is killed; a kill failure, such as on an
                // already exited process, is ignored so the cancellation still propagates.
                try {
                    process.Kill(entireProcessTree: true);
                } catch {
                }

                throw;
            }

            // The readers may finish after the exit, so both are awaited to get complete output.
            // The exit code is not checked here; each caller decides what a nonzero exit means.
            Task[] completionTasks = { outputTask, errorTask };
            await Task.WhenAll(completionTasks);

            return new ToolResult(process.ExitCode, outputTask.Result);
        }

        /// <summary>
        /// Used when stat could not run or failed for a path: only existence and link status are
        /// known, and MetadataComplete false keeps it out of mode checks and mismatch comparisons.
        /// </summary>
        private static UnixPathInfo CreateIncompletePath(PathSpecification path) {
            var isSymbolicLink = TryGetLinkTarget(path.Path) != null;
            var exists = PathExists(path.Path, isSymbolicLink);

            return new UnixPathInfo(
                path.Role,
                path.Path,
                MetadataComplete: false,
                Exists: exists,
                ObjectType: null,
                OwnerUserId: null,
                OwnerGroupId: null,
                ModeOctal: null,
                SetUserId: null,
                SetGroupId: null,
                IsSymbolicLink: isSymbolicLink);
        }

        private static bool PathExists(string path, bool isSymbolicLink) {
            // A symbolic link counts as existing even when its target is gone.
            return isSymbolicLink || File.Exists(path) || Directory.Exists(path);
        }

        /// <summary>
        /// LinkTarget is non-null only for a symbolic link, tried as a file then as a directory.
        /// Any exception, such as denied access, is taken as "not a link".
        /// </summary>
        private static string TryGetLinkTarget(string path) {
            try {
                return (new FileInfo(path).LinkTarget ??
                    new DirectoryInfo(path).LinkTarget);
            } catch {
                return null;
            }
        }

        /// <summary>
        /// Every mode check and mismatch test uses this first, so partial records are never
        /// compared against expected values.
        /// </summary>
        private static bool HasCompleteModeMetadata(UnixPathInfo path) {
            return path.MetadataComplete &&
                path.Exists &&
                path.OwnerUserId.HasValue &&
                path.OwnerGroupId.HasValue &&
                path.ModeOctal != null &&
                path.SetUserId.HasValue &&
                path.SetGroupId.HasValue;
        }

        /// <summary>
        /// Substring matching on lowercase text covers both GNU stat and macOS wording. "symbolic
        /// link" is tested first; "regular file" and "regular empty file" both become RegularFile,
        /// and any other type becomes Other.
        /// </summary>
        private static string NormalizeObjectType(string value) {
            var normalized = value.Trim().ToLowerInvariant();
            if (normalized.Contains("symbolic link", System.StringComparison.Ordinal)) {
                return "SymbolicLink";
            }

            if (normalized.Contains("directory", System.StringComparison.Ordinal)) {
                return "Directory";
            }

            if (normalized.Contains("socket", System.StringComparison.Ordinal)) {
                return "Socket";
            }

            if (normalized.Contains("regular", System.StringComparison.Ordinal)) {
                return "RegularFile";
            }

            return "Other";
        }

        /// <summary>
        /// NumberStyles.None accepts digits only, so "-1" or " 5" throw FormatException and values
        /// above the uint range throw OverflowException.
        /// </summary>
        private static uint ParseUnsignedInteger(string value) {
            return uint.Parse(
                value,
                NumberStyles.None,
                CultureInfo.InvariantCulture);
        }

        private static int ParseMode(string value) {
            // A digit 8 or 9 makes the base-8 conversion throw FormatException, recorded as a path
            // error.
            return System.Convert.ToInt32(value.Trim(), 8);
        }

        private static void EnsureSuccess(int exitCode) {
            if (exitCode != 0) {
                // Wraps the code so GetPlatformErrorCode can report it in the error entry.
                throw new ToolExitException(exitCode);
            }
        }

        private static IEnumerable<string> SplitLines(string value) {
            // Splitting on both characters and dropping empties handles "\n" and "\r\n" endings
            // alike.
            return value.Split(
                new[] { '\r', '\n' },
                System.StringSplitOptions.RemoveEmptyEntries);
        }

        private static string ToUpperCamelCase(string value) {
            // Example: "last exit code" becomes "LastExitCode"; empty parts are removed first, so
            // part[0] always exists.
            return string.Concat(value
                .Split(' ', System.StringSplitOptions.RemoveEmptyEntries)
                .Select(part =>
                    char.ToUpperInvariant(part[0]) + part.Substring(1)));
        }
    }
}
