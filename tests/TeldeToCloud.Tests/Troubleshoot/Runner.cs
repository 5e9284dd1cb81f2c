/*
 * Starts child processes for the tests and gathers their stdout and stderr into one locked buffer
 * that callers poll. Start redirects every stream, splits arguments on spaces, clears four
 * environment variables before applying the caller's pairs, and begins asynchronous reads. WaitFor
 * polls that buffer, Exit waits and kills on timeout, and Dispose kills the whole process tree.
 * RunProgram, LocalService and CloudService build on Start; LocalService builds its program
 * lazily, once per test process, and runs a temp copy when a launcher is given.
 */
using System.Diagnostics;
using System.Text;

namespace TeldeToCloud.Tests.Troubleshoot;

/// <summary>
/// Runs the built program and the stand-ins under stubs/ as child processes (all as root, as the program needs).
/// </summary>
internal sealed class Runner : IDisposable
{
    /// <summary>
    /// Resolved once at type initialization; every path below hangs off it, and Start uses it as
    /// the default working directory.
    /// </summary>
    public static readonly string Root = FindRoot(AppContext.BaseDirectory);
    /// <summary>
    /// Matches the tests' own build: a base directory containing "/Release/" picks Release,
    /// anything else Debug, so the program and service come from the same configuration.
    /// </summary>
    private static readonly string Configuration = AppContext.BaseDirectory.Contains("/Release/") ? "Release" : "Debug";
    /// <summary>
    /// Nothing here builds the program; it must already exist at this path.
    /// </summary>
    public static readonly string ProgramPath = Path.Join(Root, "004_TeldeToCloudTroubleshoot/src/bin", Configuration, "net10.0/TeldeTo.Cloud.Troubleshoot");
    /// <summary>
    /// The date part is fixed from local time when the type initializes, in yyyyMMdd form.
    /// </summary>
    public static readonly string LogFile = $"/var/log/TeldeTo.Cloud.Logs/TeldeTo.Cloud.Troubleshoot-{DateTime.Now:yyyyMMdd}.log";
    /// <summary>
    /// Lazy, so the dotnet build runs at most once per test process, and only when a test first
    /// asks for the local service.
    /// </summary>
    private static readonly Lazy<string> LocalServicePath = new(() =>
    {
        using var build = Start("dotnet", $"build {Root}/stubs/local-service/LocalService.csproj -c {Configuration}");
        // A timed-out build is killed by Exit and so cannot return 0; the assert message is the
        // build output.
        Assert.True(build.Exit(TimeSpan.FromMinutes(5)) == 0, build.Output);
        return Path.Join(Root, "stubs/local-service/bin", Configuration, "net10.0/LocalService");
    });
    /// <summary>
    /// The built stand-in copied to the temp folder, where a launcher's other user may run it: the checkout may not be theirs to read.
    /// </summary>
    private static readonly Lazy<string> LocalServiceCopyFolder = new(() =>
    {
        var folder = Path.Join(Path.GetTempPath(), "teldeto-local-service-" + Guid.NewGuid().ToString("N"));
        // The target folder does not exist yet, so cp creates it as a copy of the bin directory,
        // and the executable lands directly inside it.
        using var copy = Start("cp", $"-r {Path.GetDirectoryName(LocalServicePath.Value)} {folder}");
        Assert.True(copy.Exit(TimeSpan.FromMinutes(1)) == 0, copy.Output);
        return folder;
    });

    private readonly Process _process;
    /// <summary>
    /// Written by two event handlers on pool threads and read by Output; every access locks the
    /// builder itself.
    /// </summary>
    private readonly StringBuilder _output = new();

    private Runner(Process process)
    {
        _process = process;
    }

    public string Output { get { lock (_output) return _output.ToString(); } }

    public bool HasExited => _process.HasExited;

    public static Runner Start(string fileName, string arguments, string? workingDirectory = null, params (string Name, string Value)[] environment)
    {
        // Stdin is redirected so Input can write to it; stdout and stderr are read asynchronously
        // below, so the child cannot stall on a full pipe.
        var startInfo = new ProcessStartInfo(fileName)
        {
            RedirectStandardInput = true,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            WorkingDirectory = workingDirectory ?? Root,
        };
        // No quoting: a space always separates arguments, so no argument may contain one; runs of
        // spaces yield no empty arguments.
        foreach (var argument in arguments.Split(' ', StringSplitOptions.RemoveEmptyEntries))
            startInfo.ArgumentList.Add(argument);
        // Removed from the inherited environment so the test machine's settings never reach the
        // child; the caller's pairs are applied afterwards, so a value such as
        // TELDETO_CLOUD_HOST=local still gets through.
        foreach (var name in new[] { "TELDETO_CLOUD_HOST", "TELDETO_CLOUD_UPDATE_CHANNEL", "TELDETO_LOG_LEVEL", "SSL_CERT_FILE" })
            startInfo.Environment.Remove(name);
        foreach (var (name, value) in environment)
            startInfo.Environment[name] = value;

        var runner = new Runner(new Process { StartInfo = startInfo });
        // Attached before reading begins, so no line is lost; stdout and stderr interleave in
        // arrival order, and the null Data at end of stream adds an empty line.
        runner._process.OutputDataReceived += (_, e) => { lock (runner._output) runner._output.AppendLine(e.Data); };
        runner._process.ErrorDataReceived += (_, e) => { lock (runner._output) runner._output.AppendLine(e.Data); };
        runner._process.Start();
        runner._process.BeginOutputReadLine();
        runner._process.BeginErrorReadLine();
        return runner;
    }

    /// <summary>
    /// Runs the program to its end with the given input (closed after it) and returns its exit code as the shell sees it.
    /// </summary>
    public static (int ExitCode, string Output) RunProgram(string arguments, string input = "", string? workingDirectory = null,
        params (string Name, string Value)[] environment)
    {
        using var run = Start(ProgramPath, arguments, workingDirectory, environment);
        // Closing stdin means a prompt reading input sees end of input instead of waiting; an
        // empty input just closes it.
        run.Input(input, close: true);
        return (run.Exit(TimeSpan.FromMinutes(3)), run.Output);
    }

    /// <summary>
    /// Starts the local service stand-in, through the launcher command where one is given (another user, a parent that listens).
    /// </summary>
    public static Runner LocalService(string userName, string deviceName, string more = "", string launcher = "")
    {
        var folder = launcher == "" ? null : LocalServiceCopyFolder.Value;
        var path = folder == null ? LocalServicePath.Value : Path.Join(folder, "LocalService");
        // Trimmed, then split only at the first space. For example, launcher "runuser -u
        // teldeto-cloud --" gives command[0] "runuser" and command[1] "-u teldeto-cloud --
        // …/LocalService --user-name erin --user-id erin-id …". With no launcher, the leading
        // space is trimmed away and command[0] is the path.
        var command = $"{launcher} {path} --user-name {userName} --user-id {userName}-id --device-name {deviceName} {more}"
            .Trim().Split(' ', 2);
        var service = Start(command[0], command[1], folder);
        // WaitFor also returns early if the process exits first; the returned Runner belongs to
        // the caller, whose Dispose stops the service.
        Assert.True(service.WaitFor("Local service stand-in", TimeSpan.FromSeconds(60)), service.Output);
        return service;
    }

    public static Runner CloudService(string userName, string storage, string certificates, string more = "")
    {
        var service = Start("/bin/sh", $"{Root}/stubs/cloud-service/start.sh {userName} {storage} {certificates} {more}");
        // The script gets up to five minutes to print "Application started"; the captured output
        // is the failure message.
        Assert.True(service.WaitFor("Application started", TimeSpan.FromMinutes(5)), service.Output);
        return service;
    }

    public void Input(string text, bool close)
    {
        _process.StandardInput.Write(text);
        _process.StandardInput.Flush();
        if (close)
            _process.StandardInput.Close();
    }

    public bool WaitFor(string text, TimeSpan timeout)
    {
        var stopwatch = Stopwatch.StartNew();
        while (!Output.Contains(text))
        {
            // Gives up after the timeout, or once the process has exited without the text; the
            // final Contains still reports a match that arrived after the loop's check.
            if (stopwatch.Elapsed > timeout || _process.HasExited && !Output.Contains(text))
                return Output.Contains(text);
            Thread.Sleep(100);
        }
        return true;
    }

    /// <summary>
    /// A name such as INT becomes "kill -INT &lt;pid&gt;"; only kill itself is waited for, up to 10
    /// seconds.
    /// </summary>
    public void Signal(string signal) => Start("kill", $"-{signal} {_process.Id}").Exit(TimeSpan.FromSeconds(10));

    public int Exit(TimeSpan timeout)
    {
        // Killing the whole tree also stops anything a launcher started.
        if (!_process.WaitForExit(timeout))
            _process.Kill(entireProcessTree: true);
        // The parameterless wait also waits for the redirected output to be read to its end, so
        // Output is complete when the code is returned.
        _process.WaitForExit();
        return _process.ExitCode;
    }

    public void Dispose()
    {
        // Kills even a process still running normally, which is how service runners are stopped at
        // the end of a using block.
        _process.Kill(entireProcessTree: true);
        _process.WaitForExit();
        _process.Dispose();
    }

    /// <summary>
    /// Recurses upward until TeldeToCloud.slnx is found. TrimEnd is needed because BaseDirectory
    /// ends in '/', and GetDirectoryName("/r/bin/") returns "/r/bin", the same folder again;
    /// trimmed, it returns "/r".
    /// </summary>
    private static string FindRoot(string directory) =>
        File.Exists(Path.Join(directory, "TeldeToCloud.slnx")) ? directory : FindRoot(Path.GetDirectoryName(directory.TrimEnd('/'))!);
}

/// <summary>
/// The tests that run the program, start the stand-ins on the service's fixed socket or change machine-wide settings run one at a time.
/// </summary>
[CollectionDefinition("Troubleshoot program", DisableParallelization = true)]
public class TroubleshootProgramCollection
{
}
