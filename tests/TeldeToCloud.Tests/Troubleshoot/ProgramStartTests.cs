/*
 * Runs the built troubleshoot program as a separate process through Runner and checks what users
 * see: help text, parse errors, exit codes on cancel and on a second instance, and the log file.
 * Two tests call the program's classes directly instead, covering update channel resolution and
 * the parsing of update information XML. The channel test changes a root-level file, an
 * environment variable and static settings, and its finally block restores all of them. The shared
 * collection keeps these tests from running in parallel with each other.
 */
using System.Reflection;
using TeldeTo.Cloud.Troubleshoot.Info;
using TeldeTo.Cloud.Troubleshoot.Info.Options;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections;
using CommandsSettings = TeldeTo.Cloud.TroubleshootCommands.Settings;
using ProgramSettings = TeldeTo.Cloud.Troubleshoot.Settings;

namespace TeldeToCloud.Tests.Troubleshoot;

/// <summary>
/// The program's start, run as users run it.
/// </summary>
[Collection("Troubleshoot program")]
public class ProgramStartTests
{
    /// <summary>
    /// Exit codes the program returns when the user cancels and when another instance is already
    /// running.
    /// </summary>
    private const int Cancelled = 255, AlreadyRunning = 253;

    [Fact]
    public void HelpListsSubmitAndSubmitHelpListsItsSevenOptions()
    {
        var (exitCode, output) = Runner.RunProgram("--help");
        Assert.Equal(0, exitCode);
        Assert.Contains("submit  Collects troubleshooting data", output);

        (exitCode, output) = Runner.RunProgram("submit --help");
        Assert.Equal(0, exitCode);
        foreach (var option in new[] { "-l, --local", "-tos, --accept-terms", "-y, --accept-all", "--application-state",
                     "--application-logs", "--service-dump <AnalysisOnly|Full|None>", "--system-info" })
            Assert.Contains(option, output);
        // The descriptions are read from the data collection classes, so the check follows any
        // change to their text.
        foreach (var description in new[] { CollectApplicationState.Description, CollectApplicationLogs.Description,
                     CollectServiceDump.Description, CollectSystemInfo.Description })
            Assert.Contains(description.Description, output);
    }

    [Fact]
    public void NoArgumentsPrintsHelpThenRunsTheDefaultCommand()
    {
        // "n" declines the Terms of Service prompt; the usage text must come before that prompt.
        var (exitCode, output) = Runner.RunProgram("", "n\n");
        Assert.True(output.IndexOf("Usage:") < output.IndexOf("Do you accept the Terms of Service"), output);
        Assert.Equal(Cancelled, exitCode);
    }

    [Fact]
    public void BadOptionGivesTheParseErrorAndNonZeroExit()
    {
        var (exitCode, output) = Runner.RunProgram("submit --bogus");
        Assert.Contains("Unrecognized command or argument '--bogus'", output);
        Assert.NotEqual(0, exitCode);
    }

    [Fact]
    public void ClosedInputAndCtrlCGiveTheCancelledExit()
    {
        // With no input given, the prompt reaches end of input, which gives the same exit as a
        // cancel.
        Assert.Equal(Cancelled, Runner.RunProgram("submit").ExitCode);

        using var run = Runner.Start(Runner.ProgramPath, "submit");
        // Waiting for the privacy text means the program is at its prompt when the signal arrives.
        Assert.True(run.WaitFor("You can read the Privacy Policy", TimeSpan.FromMinutes(1)), run.Output);
        // SIGINT, the signal Ctrl+C sends, must give the same exit as declining.
        run.Signal("INT");
        Assert.Equal(Cancelled, run.Exit(TimeSpan.FromMinutes(1)));
    }

    [Fact]
    public void SecondInstanceExitsAlreadyRunningAndLeavesTheFirstRunning()
    {
        using var first = Runner.Start(Runner.ProgramPath, "submit");
        // The first instance is held at its prompt so it is still running when the second one
        // starts.
        Assert.True(first.WaitFor("You can read the Privacy Policy", TimeSpan.FromMinutes(1)), first.Output);

        Assert.Equal(AlreadyRunning, Runner.RunProgram("submit").ExitCode);

        Assert.False(first.HasExited);
        // Declining and closing input lets the first instance end with the cancelled exit.
        first.Input("n\n", close: true);
        Assert.Equal(Cancelled, first.Exit(TimeSpan.FromMinutes(1)));
    }

    [Fact]
    public void LogFileAppearsInTheLoggingDirectory()
    {
        // Comparing sizes rather than existence works even when earlier runs left the file in
        // place.
        var before = File.Exists(Runner.LogFile) ? new FileInfo(Runner.LogFile).Length : 0;
        Runner.RunProgram("--help");
        Assert.True(new FileInfo(Runner.LogFile).Length > before);
    }

    [Fact]
    public void UpdateChannelComesFromOptionThenFileThenEnvironmentThenDefault()
    {
        const string file = "/.teldeto-cloud-update-channel", variable = "TELDETO_CLOUD_UPDATE_CHANNEL";
        var globalOptions = typeof(TeldeTo.Cloud.Troubleshoot.Program).GetProperty("GlobalOptions", BindingFlags.Public | BindingFlags.Static)!;
        var savedFile = File.Exists(file) ? File.ReadAllText(file) : null;
        var savedVariable = Environment.GetEnvironmentVariable(variable);
        try
        {
            // With no file, variable or option, the channel falls back to RELEASE.
            File.Delete(file);
            Environment.SetEnvironmentVariable(variable, null);
            Assert.Equal(ProgramSettings.UpdateChannels.RELEASE, ProgramSettings.UpdateChannel);
            Environment.SetEnvironmentVariable(variable, "DEV");
            Assert.Equal(ProgramSettings.UpdateChannels.DEV, ProgramSettings.UpdateChannel);
            // The file wins over the variable, and its trailing newline does not stop it from
            // being read.
            File.WriteAllText(file, "BETA\n");
            Assert.Equal(ProgramSettings.UpdateChannels.BETA, ProgramSettings.UpdateChannel);
            // The global option, set through reflection on the program's static property, wins
            // over the file.
            globalOptions.SetValue(null, new GlobalOptionsInfo { UpdateChannel = ProgramSettings.UpdateChannels.RELEASE });
            Assert.Equal(ProgramSettings.UpdateChannels.RELEASE, ProgramSettings.UpdateChannel);

            // The commands follow the program's channel by name.
            CommandsSettings.Overrides.UpdateChannel = ProgramSettings.UpdateChannels.BETA;
            Assert.Equal(CommandsSettings.UpdateChannels.BETA, CommandsSettings.UpdateChannel);
        }
        finally
        {
            // A fresh GlobalOptionsInfo, a cleared override and the saved variable and file
            // content leave the machine and the static settings as they were.
            globalOptions.SetValue(null, new GlobalOptionsInfo());
            CommandsSettings.Overrides.UpdateChannel = null;
            Environment.SetEnvironmentVariable(variable, savedVariable);
            if (savedFile == null) File.Delete(file); else File.WriteAllText(file, savedFile);
        }
    }

    [Fact]
    public void UpdateInfoParsesGoodXml()
    {
        // The three elements, with Version in dotted form, parse into the matching properties.
        var info = UpdateInfo.Parse("<UpdateInfo><Version>2.1.3</Version><SignatureRsa2>c2ln</SignatureRsa2><DownloadUrl>https://d.example/x</DownloadUrl></UpdateInfo>");
        Assert.Equal(new Version(2, 1, 3), info.Version);
        Assert.Equal("c2ln", info.SignatureRsa2);
        Assert.Equal("https://d.example/x", info.DownloadUrl);
    }

    /// <summary>
    /// Each case breaks one rule and the error message must contain the given word: wrong root
    /// element, a non-numeric Version, a missing signature, an empty download URL, and XML cut off
    /// after the opening tag.
    /// </summary>
    [Theory]
    [InlineData("<Other><Version>2.1</Version><SignatureRsa2>s</SignatureRsa2><DownloadUrl>u</DownloadUrl></Other>", "root")]
    [InlineData("<UpdateInfo><Version>two</Version><SignatureRsa2>s</SignatureRsa2><DownloadUrl>u</DownloadUrl></UpdateInfo>", "Version")]
    [InlineData("<UpdateInfo><Version>2.1</Version><DownloadUrl>u</DownloadUrl></UpdateInfo>", "signature")]
    [InlineData("<UpdateInfo><Version>2.1</Version><SignatureRsa2>s</SignatureRsa2><DownloadUrl></DownloadUrl></UpdateInfo>", "download URL")]
    [InlineData("<UpdateInfo>", "Unexpected end of file")]
    public void UpdateInfoRejectsBadXml(string xml, string reason)
    {
        // ThrowsAny accepts derived exception types, so only the message text is checked.
        Assert.Contains(reason, Assert.ThrowsAny<Exception>(() => UpdateInfo.Parse(xml)).Message);
    }
}
