/*
 * Runs an external program and captures its output, and separately extracts the text between two
 * markers in a string. ExecuteProcessAsync starts the program with both output streams redirected
 * and no shell or window. Event handlers gather each stream line by line into its own builder
 * while the method awaits exit. It then returns the exit code and both texts together in a
 * ProcessResult. ExtractBetween shares no state with it.
 */
using System.Text;
using BelviRo;
using System.Diagnostics;
using System.Runtime.Versioning;

namespace CyriLio.Extensions;
public static class StringProcessExtensions
{
    private static readonly Serilog.ILogger _logger = Serilog.Log.ForContext(typeof(StringProcessExtensions));

    public class ProcessResult
    {
        public int ExitCode { get; init; }
        public string Output { get; init; } = "";
        public string Error { get; init; } = "";
    }

    public static async Task<ProcessResult> ExecuteProcessAsync(this string fileName, IEnumerable<string?>? arguments = null, CancellationToken cancellationToken = default)
    {
        _logger.Information("Executing '{fileName}' with arguments '{arguments}'.", fileName, string.Join(' ', arguments ?? []));

        var processStartInfo = new ProcessStartInfo
        {
            FileName = fileName,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
            CreateNoWindow = true,
            WindowStyle = ProcessWindowStyle.Hidden
        };
        // Null entries are skipped, and ArgumentList passes each remaining entry as a separate
        // argument, so callers need not quote values containing spaces.
        foreach (var arg in arguments ?? [])
        {
            if (arg is null)
                continue;
            processStartInfo.ArgumentList.Add(arg);
        }

        using var process = new Process { StartInfo = processStartInfo };

        var outputBuilder = new StringBuilder();
        var errorBuilder = new StringBuilder();

        process.OutputDataReceived += (sender, args) =>
        {
            if (args.Data is not null)
            {
                outputBuilder.AppendLine(args.Data);
            }
        };

        process.ErrorDataReceived += (sender, args) =>
        {
            if (args.Data is not null)
            {
                errorBuilder.AppendLine(args.Data);
            }
        };

        process.Start();
        // Asynchronous reading can only begin after Start, and draining both streams concurrently
        // keeps either pipe from filling and stalling the child process.
        process.BeginOutputReadLine();
        process.BeginErrorReadLine();

        // If the token is canceled, the wait throws and no ProcessResult is returned.
        await process.WaitForExitAsync(cancellationToken);
        _logger.Information("  exit code: {exitCode}", process.ExitCode);

        return new ProcessResult
        {
            ExitCode = process.ExitCode,
            Output = outputBuilder.ToString(),
            Error = errorBuilder.ToString()
        };
    }

    public static string? ExtractBetween(this string text, string start, string end, StringComparison stringComparison = StringComparison.Ordinal)
    {
        var startIndex = text.IndexOf(start, stringComparison);
        if (startIndex < 0)
            return null;

        // The end marker is searched for only after the start marker, e.g. text "a[xy]b" with "["
        // and "]" gives startIndex 2 and endIndex 4, returning "xy".
        startIndex += start.Length;

        var endIndex = text.IndexOf(end, startIndex, stringComparison);
        if (endIndex < 0 || endIndex < startIndex)
            return null;

        return text[startIndex..endIndex];
    }
}
