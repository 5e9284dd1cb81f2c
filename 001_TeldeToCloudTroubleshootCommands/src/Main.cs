using System.CommandLine;
using Serilog;
using TeldeTo.Cloud.TroubleshootCommands.Info.Options;

namespace TeldeTo.Cloud.TroubleshootCommands;

/// <summary>
/// What the program calls: Register adds the commands to its root command, and
/// RunDefaultCommandAsync is the run started without arguments, after the help.
/// </summary>
public static class Main
{
    private static readonly ILogger _logger = Log.ForContext(typeof(Main));

    /// <summary>
    /// The program's exit codes that the commands return.
    /// </summary>
    public enum ExitCodes
    {
        Success = 0,
        Cancelled = -1,
        Error = -2,
    }

    /// <summary>
    /// The root of the temporary workspaces; each run's Temp takes a private folder under it.
    /// </summary>
    public sealed class TemporaryWorkspaceHost
    {
        public static TemporaryWorkspaceHost CurrentSlot { get; } =
            new(Path.Join(Path.GetTempPath(), "TeldeTo.Cloud.Troubleshoot"));

        public TemporaryWorkspaceHost(string rootPath)
        {
            RootPath = rootPath;
        }

        public string RootPath { get; }
    }

    /// <summary>
    /// The commands' settings, as the program overrides them.
    /// </summary>
    public static class Settings
    {
        public static TroubleshootCommands.Settings.UpdateChannels UpdateChannel => TroubleshootCommands.Settings.UpdateChannel;
    }

    /// <summary>
    /// Adds the submit command, whose action returns one of the ExitCodes.
    /// </summary>
    public static Command Register(RootCommand rootCommand, TemporaryWorkspaceHost workspaceHost, CancellationToken cancellationToken)
    {
        var submitCommand = new Command("submit", "Collects troubleshooting data and submits it to TeldeTo Cloud.");
        SubmitOptionsInfo.AddOptions(submitCommand);
        submitCommand.SetAction(async (parseResult, actionCancellationToken) =>
        {
            using var linked = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, actionCancellationToken);
            try
            {
                await Commands.Submit.Run(new SubmitOptionsInfo(parseResult), workspaceHost, linked.Token);
                return (int)ExitCodes.Success;
            }
            catch (OperationCanceledException ex)
            {
                _logger.Information("Submit canceled: {Message}", ex.Message);
                return (int)ExitCodes.Cancelled;
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "Submit failed.");
                return (int)ExitCodes.Error;
            }
        });
        rootCommand.Add(submitCommand);
        return submitCommand;
    }

    /// <summary>
    /// Runs submit with its default options; null when there is no command to run.
    /// </summary>
    public static async Task<int?> RunDefaultCommandAsync(RootCommand rootCommand, TemporaryWorkspaceHost workspaceHost, CancellationToken cancellationToken)
    {
        if (!rootCommand.Subcommands.Any(command => command.Name == "submit"))
            return null;

        _logger.Information("Running the default command: submit");
        return await rootCommand.Parse(["submit"]).InvokeAsync(cancellationToken: cancellationToken);
    }
}
