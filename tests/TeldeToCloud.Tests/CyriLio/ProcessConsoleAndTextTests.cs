/*
 * Checks small helpers against real processes and streams. These include running a program and
 * capturing its exit code, output and error text, and finding Unix commands and root rights. They
 * also cover reading one key from redirected input, turning text written to a TextWriter into
 * Serilog events, path string helpers, and linking a timeout into a cancellation token. Several
 * tests call /bin/sh, sleep and libc directly, so they need a Unix system.
 */
using CyriLio.Extensions;
using CyriLio.Util.Cli;
using CyriLio.Util.Serilog;
using Serilog;
using Serilog.Core;
using Serilog.Events;
using System.Runtime.InteropServices;
using CliConsole = CyriLio.Util.Cli.Console;

namespace TeldeToCloud.Tests.CyriLio;

public class ProcessConsoleAndTextTests
{
    [Fact]
    public async Task ExecuteProcessAsync_ReturnsExitCodeOutputAndError()
    {
        // With -c, the word after the script ("sh") becomes $0 and "two words" becomes $1, so one
        // output line proves an argument holding a space arrives whole; the trailing null entry
        // does not make the call fail, and the script writes to stderr and exits with 3 to fill
        // all three result fields.
        var result = await "/bin/sh".ExecuteProcessAsync(["-c", "echo \"$1\"; echo oops >&2; exit 3", "sh", "two words", null]);
        Assert.Equal(3, result.ExitCode);
        Assert.Equal("two words\n", result.Output);
        Assert.Equal("oops\n", result.Error);

        // A path that does not exist fails at start with Win32Exception rather than giving an exit
        // code.
        await Assert.ThrowsAnyAsync<System.ComponentModel.Win32Exception>(() => "/no/such/program".ExecuteProcessAsync());
        // The source cancels after 50 ms while sleep would run 5 seconds, so the call must end by
        // cancellation, not by the process exiting.
        await Assert.ThrowsAnyAsync<OperationCanceledException>(() => "sleep".ExecuteProcessAsync(["5"], new CancellationTokenSource(50).Token));
        Assert.Equal("b", "a[b]c".ExtractBetween("[", "]"));
        // With no closing marker the result is null rather than the rest of the string.
        Assert.Null("a[b".ExtractBetween("[", "]"));
    }

    [Fact]
    public async Task Unix_FindsCommandsAndRoot()
    {
        Assert.True(await Unix.UnixCommandExistsAsync("sh"));
        // A name holding a space and a stray quote still gives false instead of throwing.
        Assert.False(await Unix.UnixCommandExistsAsync("no-such-command \"x"));
        await Assert.ThrowsAsync<PlatformNotSupportedException>(() => Unix.UnixCommandMustExistAsync("no-such-command", "needed"));
        // Root is expected only when both the effective and the real user id, read from libc, are
        // 0.
        Assert.Equal(Unix.NativeUnix.geteuid() == 0 && Unix.NativeUnix.getuid() == 0, await Unix.UnixIsRootAsync());
    }

    /// <summary>
    /// Makes descriptor newFd a copy of oldFd; used below to replace the process's real standard
    /// input.
    /// </summary>
    [DllImport("libc")]
    private static extern int dup2(int oldFd, int newFd);

    [Fact]
    public async Task ReadKeyAsync_FromRedirectedInput()
    {
        // standard input becomes /dev/null, so a terminal never takes the key path
        using (var devNull = File.OpenHandle("/dev/null"))
            Assert.Equal(0, dup2((int)devNull.DangerousGetHandle(), 0));
        Assert.True(System.Console.IsInputRedirected);
        var original = System.Console.In;
        try
        {
            // Each ReadKeyAsync call consumes one line in order ("y", an empty line, "maybe", "X",
            // then end of input), so the assertions below must stay in this sequence.
            System.Console.SetIn(new StringReader("y\n\nmaybe\nX\n"));
            Assert.Equal('Y', await CliConsole.ReadKeyAsync(['Y', 'N']));              // case ignored, allowed char returned
            // The empty line is Enter with nothing typed, which yields the given default.
            Assert.Equal('N', await CliConsole.ReadKeyAsync(['Y', 'N'], defaultOnEnter: 'N'));
            // "maybe" is not a single allowed key, so the call throws instead of asking again.
            await Assert.ThrowsAsync<InvalidOperationException>(() => CliConsole.ReadKeyAsync(['Y', 'N']));
            // With case significant, "X" does not match 'x'.
            await Assert.ThrowsAsync<InvalidOperationException>(() => CliConsole.ReadKeyAsync(['x'], ignoreCase: false));
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => CliConsole.ReadKeyAsync(['Y'])); // end of input
        }
        finally
        {
            // Console.In is process-wide, so the original reader is put back even when an
            // assertion fails.
            System.Console.SetIn(original);
        }
    }

    [Fact]
    public void SerilogTextWriter_LogsOneEventPerLine()
    {
        var sink = new ListSink();
        using var logger = new LoggerConfiguration().MinimumLevel.Verbose().WriteTo.Sink(sink).CreateLogger();
        // isError: true gives every event the Error level, as checked below.
        var writer = new SerilogTextWriter(logger, isError: true);
        // "\r\n" ends the first line, so "sec" is held until the next write completes it as
        // "second".
        writer.Write("first {not a placeholder}\r\nsec");
        writer.WriteLine("ond");
        // The empty line produces no event, and "pending" below has no line end and stays
        // buffered, which is why only two events are expected.
        writer.WriteLine();
        writer.Write("pending");
        // The braces survive because the text is stored in the Message property, not parsed as a
        // message template.
        Assert.Equal(["first {not a placeholder}", "second"], sink.Events.Select(e => ((ScalarValue)e.Properties["Message"]).Value));
        Assert.All(sink.Events, e => Assert.Equal(LogEventLevel.Error, e.Level));
        Assert.Throws<ArgumentNullException>(() => new SerilogTextWriter(null!, false));
    }

    [Fact]
    public void StringExtensions_PathHelpers()
    {
        Assert.Equal("/a/b/", "/a/b//".EnsureSingleSlashAtEnd());
        Assert.Equal("/a/", "/a/b/".GetParentPathFullName());
        Assert.Null("/".GetParentPathFullName());
        Assert.Equal("c", "/a/b/c/".GetFileName());
        Assert.Null("name".GetFileName());
        Assert.Equal("/a/b", "/a//b///".EnsureNoDoubleSlashes().EnsureNoSlashAtEnd());
        // "X" blocks "x" because names compare without case, and "x (1)" is taken, so the first
        // free number is 2.
        Assert.Equal("x (2)", "x".MakeUniqueFileName(["X", "x (1)"]));
        // Matching ignores case and works on whole components; an entry equal to the prefix still
        // counts.
        Assert.Equal("/srv/data", new[] { "/srv/data/a/1", "/SRV/Data/b", "/srv/data" }.FindCommonPathPrefix());
        Assert.Equal("", new[] { "/a", "/b" }.FindCommonPathPrefix());
        // Components count from the root: stripping 1 removes "/a", and keeping 2 gives "/a/b".
        Assert.Equal("/b/c", "/a/b/c".StripBasePathComponents(1));
        Assert.Equal("/a/b", "/a/b/c".GetBasePathComponents(2));
        "/a/b/c".SplitPathByComponents(1, out var basePath, out var subPath);
        Assert.Equal(("/a", "/b/c"), (basePath, subPath));
        // "/a/" has one component, so asking for three gives false, while the non-Try form below
        // throws a plain Exception when nothing would remain.
        Assert.False("/a/".TrySplitPathByComponents(3, out _, out _));
        Assert.Throws<Exception>(() => "/a/".StripBasePathComponents(1));
        // The \\.\ device prefix is replaced by the \\?\ extended-length prefix.
        Assert.Equal(@"\\?\C:\x", @"\\.\C:\x".MakeExtendedPath());
        Assert.Equal(@"\dir\f", @"\\?\Volume{12345678-1234-1234-1234-123456789abc}\dir\f".StripVolume());
        // The id is the text after "PoolPart." in that path component, with its letter case kept.
        Assert.Equal("12345678-1234-1234-1234-123456789ABC", @"D:\PoolPart.12345678-1234-1234-1234-123456789ABC\f".GetPoolPartUid());
        Assert.Throws<ArgumentException>(() => "/plain".GetPoolPartUid());
    }

    [Fact]
    public async Task WithTimeout_CancelsAfterTheTimeoutAndTellsWhy()
    {
        // The returned token is linked to the caller's token and the timeout; the out token fires
        // only for the timeout, so a caller can tell a timeout from its own cancel.
        var token = CancellationToken.None.WithTimeout(TimeSpan.FromMilliseconds(30), out var timeoutToken);
        await Assert.ThrowsAnyAsync<OperationCanceledException>(() => Task.Delay(5000, token));
        Assert.True(timeoutToken.IsCancellationRequested);

        using var cts = new CancellationTokenSource();
        var linked = cts.Token.WithTimeout(TimeSpan.FromSeconds(30), out var notFired);
        cts.Cancel();
        // Cancelling the caller's source cancels the linked token but leaves the timeout token
        // clear.
        Assert.True(linked.IsCancellationRequested);
        Assert.False(notFired.IsCancellationRequested);
        // With no timeout the caller's token comes back unchanged.
        Assert.Equal(cts.Token, cts.Token.WithTimeout(null));
    }

    /// <summary>
    /// Keeps every emitted event in memory so a test can inspect levels and properties.
    /// </summary>
    private sealed class ListSink : ILogEventSink
    {
        public List<LogEvent> Events { get; } = [];
        public void Emit(LogEvent logEvent) => Events.Add(logEvent);
    }
}
