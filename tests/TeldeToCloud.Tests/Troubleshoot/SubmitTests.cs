/*
 * Runs the built program's submit command end to end as a child process, each test in a fresh
 * working directory, starting the LocalService program or the cloud service script first where the
 * case needs one. Each test checks the exit code, with the program's output as the failure
 * message, then the zip bundles written locally, the submission folder the cloud service stored,
 * or the absence of any files. The tests belong to the collection that runs such tests one at a
 * time.
 */
using System.IO.Compression;

namespace TeldeToCloud.Tests.Troubleshoot;

/// <summary>
/// The submit command end to end, run as users run it, with the stand-ins started here.
/// </summary>
[Collection("Troubleshoot program")]
public class SubmitTests : IDisposable
{
    /// <summary>
    /// Compared with the exit code RunProgram returns.
    /// </summary>
    private const int Cancelled = 255, Error = 254;
    private readonly string _directory = Directory.CreateTempSubdirectory("submit-test-").FullName;

    public void Dispose() => Directory.Delete(_directory, recursive: true);

    /// <summary>
    /// Picks the one file whose name contains "-Type-", such as "-ServiceDump-"; Assert.Single
    /// fails on none or on two.
    /// </summary>
    private static ZipArchive Bundle(string[] files, string type) =>
        ZipFile.OpenRead(Assert.Single(files, file => file.Contains($"-{type}-")));

    [Fact]
    public void LocalServiceConnected_Local_WritesFiveBundles()
    {
        // The newest file in /var/log is over the 25 MB budget; the older ones that fit are still taken.
        var older = new FileInfo("/var/log/submit-test-older.log");
        // 26 × 1024 × 1024 = 27,262,976 bytes, over 25 MB whichever way a megabyte is counted; the
        // older file is dated a minute back, so this one is the newest.
        var large = new FileInfo("/var/log/submit-test-large.log");
        File.WriteAllText(older.FullName, "older");
        older.LastWriteTimeUtc = DateTime.UtcNow.AddMinutes(-1);
        using (var stream = large.Create())
            stream.SetLength(26 * 1024 * 1024);
        using var service = Runner.LocalService("alice", "alicebox");
        var (exitCode, output) = Runner.RunProgram("submit -tos -y --local", workingDirectory: _directory);
        // Deleted before any assert, so a failed run does not leave them in /var/log.
        older.Delete();
        large.Delete();
        Assert.True(exitCode == 0, output);

        var files = Directory.GetFiles(_directory, "*.zip");
        // One bundle for each of the five collections enabled by default.
        Assert.Equal(5, files.Length);
        foreach (var file in files)
        {
            using var zip = ZipFile.OpenRead(file);
            Assert.Equal("Troubleshoot.Commands.Metadata.json", zip.Entries[0].FullName);
            Assert.True(zip.Entries.Count > 1, file);
        }
        using (var zip = Bundle(files, "AccountInfo"))
        using (var reader = new StreamReader(zip.GetEntry("AccountInfo.json")!.Open()))
        {
            var json = reader.ReadToEnd();
            Assert.Contains("\"alice\"", json);
            Assert.Contains("\"alicebox\"", json);
            Assert.Contains("\"LocalService\"", json);
        }
        using (var zip = Bundle(files, "ServiceDump"))
            Assert.True(zip.GetEntry("Service.dmp")!.Length > 1_000_000);
        using (var zip = Bundle(files, "ApplicationLogs"))
            Assert.Contains(zip.Entries, entry => entry.FullName.StartsWith("Logs/TeldeTo.Cloud.Troubleshoot-"));
        using (var zip = Bundle(files, "ApplicationState"))
            Assert.NotNull(zip.GetEntry("LocalRpcDiagnostics.json"));
        using (var zip = Bundle(files, "SystemInfo"))
            Assert.NotNull(zip.GetEntry("var-log/submit-test-older.log"));
    }

    [Fact]
    public void LocalServiceStopped_SignsInAtTheCloud_UploadsEveryBundleUnderOneSubmission()
    {
        var storage = Path.Join(_directory, "storage");
        var certificates = Path.Join(_directory, "certs");
        using var cloud = Runner.CloudService("bob", storage, certificates);

        // No local service is running; SSL_CERT_FILE points at the trust file in the certificates
        // folder the script was given, so TLS to it can validate.
        var (exitCode, output) = Runner.RunProgram("submit -tos -y --system-info false", "", _directory,
            ("TELDETO_CLOUD_HOST", "local"), ("SSL_CERT_FILE", Path.Join(certificates, "trust.pem")));

        Assert.True(exitCode == 0, output);
        Assert.Contains("Could not retrieve TeldeTo Cloud account information from the local Service", output);
        Assert.Contains("Retrieved TeldeTo Cloud account information using OAuth for bob", output);
        Assert.Contains("Failed to collect Service Dump", output);
        // Exactly one submission folder, whose name is the ID the program prints.
        var submission = Assert.Single(Directory.GetDirectories(storage));
        Assert.Contains($"Submission ID: {Path.GetFileName(submission)}", output);
        // Five collections by default, minus SystemInfo switched off and the ServiceDump that
        // failed, leaves three uploaded bundles.
        Assert.Equal(3, Directory.GetFiles(submission, "*.zip").Length);
    }

    [Fact]
    public void NoAccountAnywhere_ExitsWithError_CollectsNothing()
    {
        // Neither the local service nor the cloud service script is running, so no account can be
        // found.
        var (exitCode, output) = Runner.RunProgram("submit -tos -y --local", "", _directory, ("TELDETO_CLOUD_HOST", "local"));
        Assert.Equal(Error, exitCode);
        Assert.Contains("No account information", output);
        // The program stops before collecting anything.
        Assert.DoesNotContain("Collecting", output);
        Assert.Empty(Directory.GetFiles(_directory));
    }

    [Fact]
    public void TermsDeclined_ExitsCancelled_SendsNothing()
    {
        using var service = Runner.LocalService("alice", "alicebox");
        // Without -tos the terms prompt reads "n" from stdin, and the program stops before any
        // account lookup.
        var (exitCode, output) = Runner.RunProgram("submit -y --local", "n\n", _directory);
        Assert.Equal(Cancelled, exitCode);
        Assert.DoesNotContain("Retrieved TeldeTo Cloud account", output);
        Assert.Empty(Directory.GetFiles(_directory));
    }
}
