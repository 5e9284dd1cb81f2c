using System.CommandLine;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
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
    private readonly string _directory = Directory.CreateTempSubdirectory("submit-rules-").FullName;

    public void Dispose() => Directory.Delete(_directory, recursive: true);

    [Fact]
    public async Task RpcServiceOnAMissingSocketReturnsTheFailedStagesWithoutThrowing()
    {
        using var rpcService = new RpcService(Path.Join(_directory, "missing.socket"), Path.Join(_directory, "missing.cer"));
        var lookup = await rpcService.GetConnectedWithDiagnosticsAsync(CancellationToken.None);

        Assert.Null(lookup.Response);
        Assert.NotNull(lookup.Exception);
        var diagnostics = lookup.Diagnostics!;
        Assert.Equal("unix:" + rpcService.SocketPath, diagnostics.Endpoint);
        Assert.Equal(DiagnosticStageState.Failed, diagnostics.Transport.State);
        Assert.NotNull(diagnostics.Transport.SocketError);
        Assert.NotNull(diagnostics.Transport.NativeErrorCode);
        Assert.Equal(DiagnosticStageState.NotReached, diagnostics.Tls.State);
        Assert.Equal(DiagnosticStageState.Failed, diagnostics.Grpc.State);
        Assert.Equal("Unavailable", diagnostics.Grpc.StatusCode);
    }

    [Fact]
    public async Task RpcServiceTrustsOnlyThePinnedCertificate()
    {
        var socket = Path.Join(_directory, "service.socket");
        var state = Path.Join(_directory, "state");
        using var service = Runner.LocalService("carol", "carolbox", $"--socket {socket} --state {state} --connected false");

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

        using (var rpcService = new RpcService(socket, Path.Join(state, RpcService.CertificateFileName)))
        {
            var lookup = await rpcService.GetConnectedWithDiagnosticsAsync(CancellationToken.None);
            Assert.Null(lookup.Exception);
            Assert.True(lookup.Diagnostics!.Tls.CertificateThumbprintMatched);
            Assert.Equal((false, "carol"), (lookup.Response!.IsConnected, lookup.Response.UserName));
            Assert.False(lookup.Diagnostics.Grpc.ServiceReportedLinked);
            Assert.Equal(File.ReadAllText(Path.Join(state, "State.json")).Split("\"ProcessId\": ")[1].Split(',')[0],
                (await rpcService.GetServiceProcessIdAsync(CancellationToken.None)).ToString());
        }
    }

    [Theory]
    [InlineData("", "AccountInfo ApplicationState ApplicationLogs ServiceDump SystemInfo")]
    [InlineData("--application-state false --application-logs false", "AccountInfo ServiceDump SystemInfo")]
    [InlineData("--service-dump None --system-info false", "AccountInfo ApplicationState ApplicationLogs")]
    [InlineData("--service-dump AnalysisOnly --application-logs false", "AccountInfo ApplicationState ServiceDump SystemInfo")]
    public void EnabledCollectionsFollowTheOptions(string arguments, string expected)
    {
        var rootCommand = new RootCommand();
        Main.Register(rootCommand, Main.TemporaryWorkspaceHost.CurrentSlot, CancellationToken.None);
        var options = new SubmitOptionsInfo(rootCommand.Parse("submit " + arguments));
        using var temp = new Temp(new Main.TemporaryWorkspaceHost(_directory));
        using var rpcService = RpcService.Create();

        var collections = options.GetEnabledCollections(temp, rpcService, new AccountInfo("u", "i", "d", AccountInfoSource.Debug), null);
        try
        {
            Assert.Equal(expected, string.Join(' ', collections.Select(c => c.CurrentDescription.DataCollectionType)));
            Assert.All(collections, c => Assert.Equal(c.CurrentDescription.DataCollectionType.ToString(), c.GetType().Name[7..]));
        }
        finally
        {
            foreach (var collection in collections)
                collection.Dispose();
        }
    }

    private sealed class FolderCollection(Temp temp, DirectoryInfo folder, FileInfo lockedFile) : DataCollectionBase(temp)
    {
        public override DataCollectionDescription CurrentDescription => new(DataCollectionTypes.ApplicationLogs, "Folder", "A folder.", []);

        protected override async Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken)
        {
            await AddDirectoryAsync(zip, folder, "logs", (file, _) => Task.FromResult(file.Extension == ".skip"), cancellationToken);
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
        using var holder = new FileStream(lockedFile.FullName, FileMode.Create, FileAccess.ReadWrite, FileShare.None);

        using var temp = new Temp(new Main.TemporaryWorkspaceHost(_directory));
        using var collection = new FolderCollection(temp, folder, lockedFile);
        await collection.Collect();

        using var zip = new ZipArchive(collection.DataStream, ZipArchiveMode.Read, leaveOpen: true);
        Assert.Equal(new[] { "Troubleshoot.Commands.Metadata.json", "logs/a.log", "logs/sub/c.log", "locked.txt", "locked.txt.error.txt" },
            zip.Entries.Select(entry => entry.FullName));
        using var reader = new StreamReader(zip.GetEntry("locked.txt.error.txt")!.Open());
        Assert.Contains(lockedFile.FullName, reader.ReadToEnd());
    }

    [Fact]
    public void TempIsPrivateAndDeletedOnDispose()
    {
        string path;
        using (var temp = new Temp(new Main.TemporaryWorkspaceHost(_directory)))
        {
            path = temp.DirectoryPath;
            Assert.Equal(UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute, File.GetUnixFileMode(path));
            Assert.False(File.Exists(temp.GetTempPath("x")));
            File.WriteAllText(temp.GetTempPath("x"), "x");
        }
        Assert.False(Directory.Exists(path));
    }

    [Fact]
    public void CloudFileCryptographyRoundTripsAndDetectsTampering()
    {
        using var rsa = RSA.Create(2048);
        var plaintext = RandomNumberGenerator.GetBytes(1000);
        var blob = CloudFileCryptography.Encrypt(rsa, plaintext);

        Assert.Equal(plaintext, CloudFileCryptography.Decrypt(rsa, blob));
        foreach (var index in new[] { 4, blob.Length / 2, blob.Length - 1 })
        {
            var tampered = (byte[])blob.Clone();
            tampered[index] ^= 1;
            Assert.ThrowsAny<CryptographicException>(() => CloudFileCryptography.Decrypt(rsa, tampered));
        }
    }
}
