/*
 * Checks the pieces the submit command builds on, in process: RpcService's connection diagnostics
 * and certificate pinning, option parsing into collections, DataCollectionBase's zipping, and file
 * encryption. Each test gets a fresh temp directory, deleted on dispose. The RPC tests start the
 * LocalService program through Runner with its socket and state folder in that directory, then
 * read the service's process id from State.json to compare with what RpcService reports. One test
 * hands the service an already-listening socket through a bash launcher; another runs it as a
 * system user through runuser.
 */
using System.CommandLine;
using System.IO.Compression;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using CyriLio.Platforms.linux;
using TeldeTo.Cloud.TroubleshootCommands;
using TeldeTo.Cloud.TroubleshootCommands.Cryptography;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Info;
using TeldeTo.Cloud.TroubleshootCommands.Info.Options;
using TeldeTo.Cloud.TroubleshootCommands.Services;

namespace TeldeToCloud.Tests.Troubleshoot;

/// <summary>
/// The rules the submit flow rests on.
/// </summary>
public class SubmitRuleTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so no two tests share this directory.
    /// </summary>
    private readonly string _directory = Directory.CreateTempSubdirectory("submit-rules-").FullName;

    public void Dispose() => Directory.Delete(_directory, recursive: true);

    [Fact]
    public async Task RpcServiceOnAMissingSocketReturnsTheFailedStagesWithoutThrowing()
    {
        // Neither the socket nor the certificate exists; the lookup must report the failure rather
        // than throw.
        using var rpcService = new RpcService(Path.Join(_directory, "missing.socket"), Path.Join(_directory, "missing.cer"));
        var lookup = await rpcService.GetConnectedWithDiagnosticsAsync(CancellationToken.None);

        Assert.Null(lookup.Response);
        Assert.NotNull(lookup.Exception);
        var diagnostics = lookup.Diagnostics!;
        Assert.Equal("unix:" + rpcService.SocketPath, diagnostics.Endpoint);
        Assert.Equal(DiagnosticStageState.Failed, diagnostics.Transport.State);
        Assert.NotNull(diagnostics.Transport.SocketError);
        Assert.NotNull(diagnostics.Transport.NativeErrorCode);
        // No connection was made, so TLS is never reached, while the gRPC stage still reports
        // Failed with Unavailable.
        Assert.Equal(DiagnosticStageState.NotReached, diagnostics.Tls.State);
        Assert.Equal(DiagnosticStageState.Failed, diagnostics.Grpc.State);
        Assert.Equal("Unavailable", diagnostics.Grpc.StatusCode);
    }

    [Fact]
    public async Task RpcServiceTrustsOnlyThePinnedCertificate()
    {
        var socket = Path.Join(_directory, "service.socket");
        var state = Path.Join(_directory, "state");
        // With --connected false the service reports an unlinked account; it writes its
        // certificate and State.json into the state folder.
        using var service = Runner.LocalService("carol", "carolbox", $"--socket {socket} --state {state} --connected false");

        // A fresh one-day self-signed localhost certificate the service never presents: the
        // transport connects, but TLS must fail on the thumbprint.
        var otherCertificate = Path.Join(_directory, "other.cer");
        using (var key = RSA.Create(2048))
            File.WriteAllText(otherCertificate, new CertificateRequest("CN=localhost", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                .CreateSelfSigned(DateTimeOffset.UtcNow, DateTimeOffset.UtcNow.AddDays(1)).ExportCertificatePem());
        using (var rpcService = new RpcService(socket, otherCertificate))
        {
            var refused = await rpcService.GetConnectedWithDiagnosticsAsync(CancellationToken.None);
            Assert.Equal(DiagnosticStageState.Succeeded, refused.Diagnostics!.Transport.State);
            Assert.Equal(DiagnosticStageState.Failed, refused.Diagnostics.Tls.State);
            Assert.False(refused.Diagnostics.Tls.CertificateThumbprintMatched);
            Assert.Null(refused.Response);
        }

        // The certificate the service itself wrote, so the pin matches this time.
        using (var rpcService = new RpcService(socket, Path.Join(state, RpcService.CertificateFileName)))
        {
            var lookup = await rpcService.GetConnectedWithDiagnosticsAsync(CancellationToken.None);
            Assert.Null(lookup.Exception);
            Assert.True(lookup.Diagnostics!.Tls.CertificateThumbprintMatched);
            // Both values come from the launch arguments: --connected false and user name carol.
            Assert.Equal((false, "carol"), (lookup.Response!.IsConnected, lookup.Response.UserName));
            Assert.False(lookup.Diagnostics.Grpc.ServiceReportedLinked);
            // Takes the text between "ProcessId": and the next comma, so "ProcessId": 4242, yields
            // "4242"; this relies on a comma following the value.
            Assert.Equal(File.ReadAllText(Path.Join(state, "State.json")).Split("\"ProcessId\": ")[1].Split(',')[0],
                (await rpcService.GetServiceProcessIdAsync(CancellationToken.None)).ToString());
        }
    }

    /// <summary>
    /// Each row gives submit options and the enabled collection types, space-joined in order: all
    /// five by default; a false flag or "--service-dump None" drops one, while AnalysisOnly keeps
    /// ServiceDump.
    /// </summary>
    [Theory]
    [InlineData("", "AccountInfo ApplicationState ApplicationLogs ServiceDump SystemInfo")]
    [InlineData("--application-state false --application-logs false", "AccountInfo ServiceDump SystemInfo")]
    [InlineData("--service-dump None --system-info false", "AccountInfo ApplicationState ApplicationLogs")]
    [InlineData("--service-dump AnalysisOnly --application-logs false", "AccountInfo ApplicationState ServiceDump SystemInfo")]
    public void EnabledCollectionsFollowTheOptions(string arguments, string expected)
    {
        var rootCommand = new RootCommand();
        // Registering the commands on the root command lets Parse bind the submit options.
        Main.Register(rootCommand, Main.TemporaryWorkspaceHost.CurrentSlot, CancellationToken.None);
        var options = new SubmitOptionsInfo(rootCommand.Parse("submit " + arguments));
        using var temp = new Temp(new Main.TemporaryWorkspaceHost(_directory));
        using var rpcService = RpcService.Create();

        var collections = options.GetEnabledCollections(temp, rpcService, new AccountInfo("u", "i", "d", AccountInfoSource.Debug), null);
        try
        {
            Assert.Equal(expected, string.Join(' ', collections.Select(c => c.CurrentDescription.DataCollectionType)));
            // Each class name, minus its first seven characters, must equal its type:
            // CollectServiceDump gives "ServiceDump".
            Assert.All(collections, c => Assert.Equal(c.CurrentDescription.DataCollectionType.ToString(), c.GetType().Name[7..]));
        }
        finally
        {
            // Disposed in finally, so the collections are released even when an assert fails.
            foreach (var collection in collections)
                collection.Dispose();
        }
    }

    /// <summary>
    /// Exercises DataCollectionBase's helpers on a tree with a skip predicate, a folder that does
    /// not exist, and a file another handle holds.
    /// </summary>
    private sealed class FolderCollection(Temp temp, DirectoryInfo folder, FileInfo lockedFile) : DataCollectionBase(temp)
    {
        public override DataCollectionDescription CurrentDescription => new(DataCollectionTypes.ApplicationLogs, "Folder", "A folder.", []);

        protected override async Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
        {
            // The predicate is true for ".skip" files, and b.skip is absent from the expected
            // entries, so true means skip.
            await AddDirectoryAsync(zip, folder, "logs", (file, _) => Task.FromResult(file.Extension == ".skip"), cancellationToken);
            // The expected entries show that a missing folder adds nothing, not even an error
            // entry.
            await AddDirectoryAsync(zip, new DirectoryInfo(Path.Join(folder.FullName, "missing")), "missing", cancellationToken: cancellationToken);
            await AddFileAsync(zip, lockedFile, "locked.txt", cancellationToken);
        }
    }

    [Fact]
    public async Task DataCollectionZipsTheTreeSkipsFilesAndRecordsUnreadableOnes()
    {
        var folder = Directory.CreateDirectory(Path.Join(_directory, "folder"));
        File.WriteAllText(Path.Join(folder.FullName, "a.log"), "a");
        File.WriteAllText(Path.Join(folder.FullName, "b.skip"), "b");
        File.WriteAllText(Path.Join(folder.CreateSubdirectory("sub").FullName, "c.log"), "c");
        var lockedFile = new FileInfo(Path.Join(_directory, "locked.txt"));
        // Held open with FileShare.None for the whole test, so the collection cannot read the
        // file.
        using var holder = new FileStream(lockedFile.FullName, FileMode.Create, FileAccess.ReadWrite, FileShare.None);

        using var temp = new Temp(new Main.TemporaryWorkspaceHost(_directory));
        using var collection = new FolderCollection(temp, folder, lockedFile);
        await collection.Collect();

        using var zip = new ZipArchive(collection.DataStream, ZipArchiveMode.Read, leaveOpen: true);
        // Order matters: the metadata entry comes first, the tree keeps its subfolder paths under
        // "logs/", and the unreadable file still gets an entry, plus an error entry beside it.
        Assert.Equal(new[] { "Troubleshoot.Commands.Metadata.json", "logs/a.log", "logs/sub/c.log", "locked.txt", "locked.txt.error.txt" },
            zip.Entries.Select(entry => entry.FullName));
        using var reader = new StreamReader(zip.GetEntry("locked.txt.error.txt")!.Open());
        // The error text must name the file by its full path.
        Assert.Contains(lockedFile.FullName, reader.ReadToEnd());
    }

    [Fact]
    public async Task ServiceProcessIdIsTheServiceManagersMainPidWhereTheManagerOwnsTheSocket()
    {
        // This process listens on the socket, as systemd does for a socket unit with Accept=no, and hands it to the
        // stand-in, its child, which serves it: the socket's peer is this process, not the service.
        var socket = Path.Join(_directory, "service.socket");
        var state = Path.Join(_directory, "state");
        using var listener = new Socket(AddressFamily.Unix, SocketType.Stream, ProtocolType.Unspecified);
        listener.Bind(new UnixDomainSocketEndPoint(socket));
        listener.Listen();
        // The listener's file descriptor number, which the launcher script refers to.
        var handle = (int)listener.Handle;
        var launcher = Path.Join(_directory, "activate.sh");
        // The script duplicates the listener onto descriptor 3, sets LISTEN_FDS=1 and LISTEN_PID
        // to its own pid, then uses exec so the service keeps that pid, as the systemd
        // socket-passing convention requires.
        File.WriteAllText(launcher, $"exec 3<&{handle}\nLISTEN_FDS=1 LISTEN_PID=$$ exec \"$@\"\n");
        // Clears close-on-exec so the bash child inherits the descriptor the script names.
        Libc.fcntl(handle, Libc.F.SETFD, 0);
        using var service = Runner.LocalService("dave", "davebox", $"--socket {socket} --state {state}", $"/bin/bash {launcher}");
        // Sets close-on-exec again so later child processes do not inherit the listener.
        Libc.fcntl(handle, Libc.F.SETFD, Libc.FD.CLOEXEC);
        listener.Listen(); // the peer is the last caller of listen(), which the stand-in's server calls again on the handed socket
        var serviceProcessId = File.ReadAllText(Path.Join(state, "State.json")).Split("\"ProcessId\": ")[1].Split(',')[0];

        // The service manager reports systemd with a MainPID equal to the service's pid, so
        // RpcService must report it rather than the socket's peer, which is this test process.
        using var rpcService = new RpcService(socket, Path.Join(state, RpcService.CertificateFileName))
        {
            ServiceManager = _ => Task.FromResult(new UnixServiceManagerInfo("systemd", "ManagedSocket",
                [new ServiceManagerPropertyInfo("teldeto-cloud.service", "MainPID", serviceProcessId)])),
        };
        Assert.Equal("dave", (await rpcService.GetConnectedWithDiagnosticsAsync(CancellationToken.None)).Response!.UserName);
        Assert.Equal(serviceProcessId, (await rpcService.GetServiceProcessIdAsync(CancellationToken.None)).ToString());
    }

    [Fact]
    public async Task ServiceDumpIsWrittenByAServiceRunningAsItsOwnUser()
    {
        // As on a real install (User=teldeto-cloud): the stand-in runs as that system user, in a folder it makes itself.
        using (var userAdd = Runner.Start("useradd", "--system teldeto-cloud"))
            userAdd.Exit(TimeSpan.FromMinutes(1)); // 9 where the user is there already
        // Kept out of _directory, which CreateTempSubdirectory makes accessible to its owner only;
        // the service, running as teldeto-cloud, creates this folder.
        var folder = Path.Join(Path.GetTempPath(), "teldeto-cloud-" + Guid.NewGuid().ToString("N"));
        try
        {
            // Because a launcher is given, Runner runs a copy from the temp folder, which that
            // user can read.
            using var service = Runner.LocalService("erin", "erinbox", $"--socket {folder}/service.socket --state {folder}/state",
                "runuser -u teldeto-cloud --");
            var rootCommand = new RootCommand();
            Main.Register(rootCommand, Main.TemporaryWorkspaceHost.CurrentSlot, CancellationToken.None);
            var options = new SubmitOptionsInfo(rootCommand.Parse("submit --service-dump AnalysisOnly"));
            using var temp = new Temp(new Main.TemporaryWorkspaceHost(_directory));
            using var rpcService = new RpcService(Path.Join(folder, "service.socket"), Path.Join(folder, "state", RpcService.CertificateFileName));
            using var dump = new CollectServiceDump(options, rpcService, temp);
            await dump.Collect();

            using var zip = new ZipArchive(dump.DataStream, ZipArchiveMode.Read, leaveOpen: true);
            // The failure message lists the entries that were written instead of the dump.
            Assert.True(zip.GetEntry("Service.dmp")?.Length > 1_000_000, string.Join(", ", zip.Entries.Select(entry => entry.FullName)));
        }
        finally
        {
            // The folder may not exist if the service failed before creating it.
            if (Directory.Exists(folder))
                Directory.Delete(folder, recursive: true);
        }
    }

    [Fact]
    public void CloudFileCryptographyRoundTripsAndDetectsTampering()
    {
        using var rsa = RSA.Create(2048);
        var plaintext = RandomNumberGenerator.GetBytes(1000);
        var blob = CloudFileCryptography.Encrypt(rsa, plaintext);

        Assert.Equal(plaintext, CloudFileCryptography.Decrypt(rsa, blob));
        // Flips the lowest bit at byte 4, at the middle and at the last byte; each single change
        // must make Decrypt throw.
        foreach (var index in new[] { 4, blob.Length / 2, blob.Length - 1 })
        {
            var tampered = (byte[])blob.Clone();
            tampered[index] ^= 1;
            Assert.ThrowsAny<CryptographicException>(() => CloudFileCryptography.Decrypt(rsa, tampered));
        }
    }
}
