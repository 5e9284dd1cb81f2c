using System.CommandLine;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using CyriLio.Util.Serilog;
using Serilog;
using Serilog.Events;
using Serilog.Expressions;
using Serilog.Sinks.SystemConsole.Themes;
using Serilog.Templates;
using Serilog.Templates.Themes;

namespace TeldeTo.Cloud.Troubleshoot;

/// <summary>
/// The main program class.
/// </summary>
internal class Program
{
    #region Helper Enums 

    /// <summary>
    /// Negative codes mark failures; POSIX keeps only the low 8 bits of an exit status, so -1 is
    /// seen as 255 and -5 as 251.
    /// </summary>
    private enum ExitCodes : int
    {
        /// <summary>
        /// The thing that we set out to do was successful.
        /// </summary>
        Success = 0,

        /// <summary>
        /// The operation was cancelled.
        /// </summary>
        Cancelled = -1,

        /// <summary>
        /// An error occurred.
        /// The program unexpected or unhandled.
        /// </summary>
        Error = -2,

        /// <summary>
        /// Other instances of this process are already running.
        /// </summary>
        AlreadyRunning = -3,

        /// <summary>
        /// No actions were taken. Maybe a startup failed, or the user didn't specify any actions to take.
        /// </summary>
        NoActionTaken = -4,

        /// <summary>
        /// An update is available (but not acted upon).
        /// </summary>
        UpdateAvailable = -5,
    }

    #endregion

    #region Private Vars

    private static Serilog.ILogger? _logger = null;
    private static System.CommandLine.RootCommand? _rootCommand;

    private static CancellationTokenSource _cancellationTokenSource = new CancellationTokenSource();

    /// <summary>
    /// The early returns in Main bypass this field, but the finally block still pauses and flushes
    /// for them.
    /// </summary>
    private static ExitCodes _exitCode = ExitCodes.NoActionTaken;
    /// <summary>
    /// Debug builds always pause on exit so the output stays on screen.
    /// </summary>
    private static bool _exitPause = Settings.IsDebug;

    #endregion

    #region Info Vars

    public static string LogFileDirectory { get; private set; } = "";

    public static string AppBinaryFileName
    {
        get
        {
            if (OperatingSystem.IsWindows())
                return $"{ProcessName}.exe";
            else
                return ProcessName;
        }
    }

    /// <summary>
    /// A convenience string that should match the process name.
    /// </summary>
    public static string ProcessName
    {
        get
        {
            return "TeldeTo.Cloud.Troubleshoot";
        }
    }

    public static bool CancelSIGTERM { get; set; } = false;

    public static Info.Options.GlobalOptionsInfo GlobalOptions { get; private set; } = new Info.Options.GlobalOptionsInfo();

    #endregion

    #region Main

    /// <summary>
    /// The main program entry point.
    /// </summary>
    /// <param name="args"></param>
    /// <returns>
    /// 0 is the success case.
    /// <0 is a failure case.
    /// </returns>
    private static async Task<int> Main(string[] args)
    {
        // Do this first so we always get startup logging.
        if (!StartLogger())
        {
            // The logger failed, so nothing else runs, including the exit pause and the final
            // flush.
            return (int)ExitCodes.Error;
        }

        try
        {
            // Cancellation Source
            Console.CancelKeyPress += (sender, e) =>
            {
                _cancellationTokenSource.Cancel();
                // Setting e.Cancel keeps the process alive, so the cancelled token unwinds through
                // the catch blocks and the finally still flushes logs.
                e.Cancel = true;
                _logger.Information("Canceling...");
            };

            // SIGTERM
            if (OperatingSystem.IsMacOS())
            {
                PosixSignalRegistration.Create(PosixSignal.SIGTERM, context =>
                {
                    _logger.Information("Received SIGTERM.");

                    if (CancelSIGTERM)
                    {
                        _logger.Information("  canceling SIGTERM.");
                        context.Cancel = true;
                    }
                });
            }

            // Detect if we are running a GUI window on Windows.
            if (OperatingSystem.IsWindows() && CyriLio.Helpers.Console.IsRunningInNewWindow())
            {
                _exitPause = true;
            }

            // Log program information.
            var version = Assembly.GetExecutingAssembly().GetName().Version ?? new Version(2, 0);
            // The version falls back to 2.0 when the assembly carries none.
            _logger.Information("{process} {version} {channel}", ProcessName, version, Settings.UpdateChannel);
            _logger.Information("Command line: {command}", Environment.CommandLine);
            _logger.Information("");
            _logger.Information("Press CTRL-C at any time to abort.");
            _logger.Information("");

            // Check prerequisites
            try
            {
                await Services.CheckPrerequisites.ProcessAsync(_cancellationTokenSource.Token);
            }
            catch (OperationCanceledException)
            {
                _logger.Information("Prerequisites check canceled.");
                return (int)ExitCodes.Cancelled;
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "Prerequisites check failed.");

                // Pause only when started without arguments; runs with arguments exit straight
                // away.
                if (args.Length == 0)
                    _exitPause = true;

                // Leave now. No other startup checks, outside of the loggers, are important.
                return (int)ExitCodes.Error;
            }

            // CheckForUpdate
            try
            {
                // An available update stops the run with UpdateAvailable, while a failed check
                // only logs a warning.
                var checkForUpdateResults = await Services.CheckForUpdate.StartAsync(_cancellationTokenSource.Token);

                // Bail out if there is an update available.
                if (checkForUpdateResults == Services.CheckForUpdate.Results.UpdateAvailable)
                {
                    _logger.Verbose("An update is available. Cannot run an outdated version.");

                    if (args.Length == 0)
                        _exitPause = true;

                    return (int)ExitCodes.UpdateAvailable;
                }
            }
            catch (OperationCanceledException)
            {
                _logger.Information("Update check canceled.");
                return (int)ExitCodes.Cancelled;
            }
            catch (Exception ex)
            {
                // Don't bail just because we can't check for updates.
                _logger.Warning(ex, "Update check failed. Continuing.");
            }

            // Run through the CLI startup.
            var cliParseResult = ParseCli();

            // Attempt to apply setting overrides.
            try
            {
                // Any failure here ends the run, because the commands need these settings.
                ApplySettingsOverrides();
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Error applying settings overrides.");

                if (args.Length == 0)
                    _exitPause = true;

                // Leave now as this implies we can't actually read the settings
                // that we need to run, leterally.
                return (int)ExitCodes.Error;
            }

            // Check for the other running instances.
            try
            {
                // The return value is not used here: stale instances are killed as a side effect,
                // and the mutex below decides whether this run proceeds.
                CheckIfAlreadyRunning(cliParseResult);
            }
            catch (Exception ex)
            {
                _logger.Warning(ex, "Error checking if already running. Continuing.");
            }

            // Run all program code while obtaining an exclusive lock (mutex).
            var lockAchieved = await RunningMutex.RunMutuallyExclusiveAsync(cliParseResult, async (cancellationToken) =>
            {
                try
                {
                    // User has not specified any actions.
                    if (args.Length == 0)
                    {
                        // Show the CLI help screen.
                        _exitCode = await RunCliAsync(_rootCommand.Parse("--help"), cancellationToken);

                        // Now we'll give the user the default option.
                        var defaultExitCode = await TroubleshootCommands.Main.RunDefaultCommandAsync(_rootCommand, TroubleshootCommands.Main.TemporaryWorkspaceHost.CurrentSlot, _cancellationTokenSource.Token);

                        // Null means the default command took no action, so the exit code from the
                        // help run is kept.
                        if (defaultExitCode != null)
                        {
                            // Pause on exit and take the default command's exit code.
                            _exitPause = true;
                            // The int is cast as is; a value outside ExitCodes is still returned
                            // from Main unchanged.
                            _exitCode = (ExitCodes)defaultExitCode;
                        }
                    }
                    // Otherwise, run the CLI with all of the user's options.
                    else
                    {
                        _exitCode = await RunCliAsync(cliParseResult, cancellationToken);
                    }
                }
                catch (OperationCanceledException)
                {
                    _logger.Information("Canceled.");
                    _exitCode = ExitCodes.Cancelled;
                }
                catch (Exception ex)
                {
                    _logger.Error(ex, "Error running CLI.");
                    _exitCode = ExitCodes.Error;
                }
            }, _cancellationTokenSource.Token);

            // Alert the user if we didn't actually do anything because another instance is already running.
            if (!lockAchieved)
            {
                // We don't want the other instance to crash, so we don't want to throw here, so
                // we return but the exit code indicates this odd circumstance.
                // Sure, we're done here, as no actions were taken, but we still return a special error code
                // that could be used by retry loops to test for this displaying too many instances and do something.
                _exitCode = ExitCodes.AlreadyRunning;
            }
        }
        catch (OperationCanceledException)
        {
            _logger.Information("Canceled.");
            _exitCode = ExitCodes.Cancelled;
        }
        catch (Exception ex)
        {
            _logger.Error(ex, "Error in main program.");
            _exitCode = ExitCodes.Error;
        }
        finally
        {
            // Copied so the Windows console check below does not change the field.
            var exitPause = _exitPause;

            // We don't need to pause if a GUI is already open.
            // Otherwise it's confusing because some dialogs open after the console pauses.
            if (OperatingSystem.IsWindows() && !CyriLio.Helpers.Console.HasConsoleWindow)
                exitPause = false;

            // Only pause if we aren't redirecting input.
            if (exitPause && !Console.IsInputRedirected)
            {
                _logger.Information("");
                _logger.Information("Press any key to exit...");
                Console.ReadKey(true);
            }

            // Flush any pending logs.
            try
            {
                // Flush errors are ignored so the chosen exit code is still returned.
                await Log.CloseAndFlushAsync();
            }
            catch { }
        }

        return (int)_exitCode;


    }

    #endregion

    #region Startup

    private static bool StartLogger()
    {
        // Windows uses the console API theme; other platforms get ANSI escape colours.
        ConsoleTheme GetTheme()
        {
            if (OperatingSystem.IsWindows())
                return SystemConsoleTheme.Literate;
            else
                return AnsiConsoleTheme.Sixteen;
        }

        try
        {
            var assembly = Assembly.GetExecutingAssembly();
            var assemblyName = assembly.GetName();

            // With daily rolling, Serilog inserts the date before the extension, giving names like
            // TeldeTo.Cloud.Troubleshoot-yyyyMMdd.log.
            var logPath = Path.Join
            (
                Directories.LoggingDirectory.FullName,
                assemblyName.Name + "-.log"
            );

            LogFileDirectory = Path.GetDirectoryName(logPath) ?? "";

            // Settings.LogEventLevel gates both sinks; their Verbose restriction cannot lower it.
            Log.Logger = new LoggerConfiguration()
                .MinimumLevel.Is(Settings.LogEventLevel)
                .Enrich.FromLogContext()
                .Enrich.WithThreadId()
                .Enrich.With<LogEnrich.ExceptionMessageEnricher>() // Required by the {ExceptionMessage} tag.
                .WriteTo.Console(LogEventLevel.Verbose,
                    Settings.IsDebug ?
                    "[{Timestamp:HH:mm:ss.fff} {Level:u3}]:[TID {ThreadId}] [{SourceContext}] {Message:lj}{NewLine}{Exception}" :
                    "[{Level:u3}] {Message:lj}{ExceptionMessage}{NewLine}",
                    formatProvider: null,
                    levelSwitch: null,
                    standardErrorFromLevel: null,
                    theme: GetTheme(),
                    applyThemeToRedirectedOutput: false,
                    syncRoot: null
                    )
                .WriteTo.File(
                    formatter: new ExpressionTemplate("[{@t:yyyy-MM-dd HH:mm:ss.fff} {@l:u3}]:[TID {ThreadId}] [{#if StartsWith(SourceContext, 'TeldeTo.Cloud.Troubleshoot.')}{Substring(SourceContext, Length('TeldeTo.Cloud.Troubleshoot.'))}{#else}{SourceContext}{#end}] {@m}\n{@x}"),
                    path: logPath,
                    restrictedToMinimumLevel: LogEventLevel.Verbose,
                    fileSizeLimitBytes: 20 * 1024 * 1024, // 20MB
                    levelSwitch: null,
                    retainedFileCountLimit: 10, // ~200MB, or 10 days of logs
                    rollingInterval: RollingInterval.Day,
                    rollOnFileSizeLimit: false,
                    shared: false,
                    flushToDiskInterval: null
                    )
                .CreateLogger();

            // The signal and cancel handlers use _logger, so it must be set before they are
            // registered.
            _logger = Log.ForContext<Program>();

            _logger.Information("Logging to: {path}", LogFileDirectory);

            return true;
        }
        catch (Exception ex)
        {
            // Because logging isn't working yet, we'll just write to the console.
            Console.WriteLine($"Error starting logger: {ex}");
            return false;
        }

    }

    /// <summary>
    /// Uses the System.Commandline API to run the startup CLI.
    /// </summary>
    private static ParseResult ParseCli()
    {
        // Create the root command.
        var rootCommand = new System.CommandLine.RootCommand(ProcessName + " command line interface");
        // Kept so Main can parse "--help" against the same commands.
        _rootCommand = rootCommand;
        
        // Register global options.
        var updateChannelOption = new Option<Settings.UpdateChannels?>("--update-channel")
        {
            Description = "The update channel to use.",
            Hidden = true,
        };
        rootCommand.Add(updateChannelOption);

        var noMutexOption = new Option<bool>("--no-mutex")
        {
            Description = "Do not run mutually exclusive.",
            Hidden = true,
        };
        rootCommand.Add(noMutexOption);

        // Register commands
        TroubleshootCommands.Main.Register(rootCommand, TroubleshootCommands.Main.TemporaryWorkspaceHost.CurrentSlot, _cancellationTokenSource.Token);
        
        // Parse CLI
        var cliParseResult = rootCommand.Parse(Environment.GetCommandLineArgs().Skip(1).ToArray());

        // Read the common options
        GlobalOptions = new Info.Options.GlobalOptionsInfo(
            updateChannelOption, 
            noMutexOption,
            cliParseResult);
        
        // The arguments parsed were the command line minus element 0, the program path.
        return cliParseResult;
    }

    #endregion

    #region Helper Methods

    /// <summary>
    /// Apply any setting overrides passed in from the GlobalOptions.
    /// </summary>
    private static void ApplySettingsOverrides()
    {
        TroubleshootCommands.Settings.Overrides.UpdateChannel = Settings.UpdateChannel;
    }

    private static async Task<ExitCodes> RunCliAsync(ParseResult parseResult, CancellationToken cancellationToken)
    {
        // Command output and errors go through the logger, so they reach both the console and the
        // log file.
        var invocationConfiguration = new InvocationConfiguration()
        {
            EnableDefaultExceptionHandler = false, // We wrap our CLI call with an explicit handler.
            Output = new SerilogTextWriter(_logger, false),
            Error = new SerilogTextWriter(_logger, true),
        };

        try
        {
            // The command's int result is cast directly, so commands should return values from
            // ExitCodes.
            return (ExitCodes)await parseResult.InvokeAsync(invocationConfiguration, cancellationToken);
        }
        catch (OperationCanceledException)
        {
            _logger.Information("Command canceled.");
            return ExitCodes.Cancelled;
        }
        catch (Exception ex)
        {
            _logger.Error(ex, "Error running command.");
            return ExitCodes.Error;
        }
    }

    /// <summary>
    /// Checks to see if there are other instances of our process already running.
    /// </summary>
    private static bool CheckIfAlreadyRunning(ParseResult cliParseResult)
    {
        // With --no-mutex the instance check is skipped as well as the mutex.
        if (RunningMutex.GetNoMutex(cliParseResult))
        {
            _logger.Information("Running without a mutex. Skipping check for other instances.");
            return false;
        }

        var processName = ProcessName;

        // Check for other instances.
        var otherRunningProcesses = Process.GetProcessesByName(processName);
        var currentProcess = Process.GetCurrentProcess();
        // The current process matches the same name and must be excluded.
        otherRunningProcesses = otherRunningProcesses.Where(p => p.Id != currentProcess.Id).ToArray();
        bool abortRequest = false;

        if (otherRunningProcesses.Any())
        {
            _logger.Warning("Found {Count} instances of {ProcessName} running. (PIDs={Ids})",
                otherRunningProcesses.Count(),
                processName,
                otherRunningProcesses.Select(p => p.Id).ToArray());

            // If the processes are running for longer than 'TerminateAlreadyRunningProcessAfter', kill them.
            foreach (var p in otherRunningProcesses)
            {
                // StartTime is local time, so it is compared with DateTime.Now; with a 10-minute
                // limit, an instance started at 10:00 is killed once it is past 10:10. Zero kills none.
                if (Settings.TerminateAlreadyRunningProcessAfter != TimeSpan.Zero
                    && (p.StartTime + Settings.TerminateAlreadyRunningProcessAfter) < DateTime.Now)
                {
                    _logger.Warning("Found an instance of {ProcessName} running for longer than {Duration}. Ending it. (PID={Pid})",
                        processName,
                        Settings.TerminateAlreadyRunningProcessAfter,
                        p.Id);

                    try
                    {
                        // Kill can fail, for example on processes of another user; that instance
                        // is then treated as still running.
                        p.Kill();
                    }
                    catch (Exception ex)
                    {
                        _logger.Warning(ex, "Failed to end process {ProcessName} with PID {ProcessId}.", processName, p.Id);
                        abortRequest = true;
                    }
                }
                else
                {
                    _logger.Warning("Found an instance of {ProcessName} running for less than {Duration}. (PID={Pid})",
                        processName,
                        Settings.TerminateAlreadyRunningProcessAfter,
                        p.Id);
                    abortRequest = true; // This means we have zero chance to force there to only be one instance running.
                }
            }
        }

        // True means at least one other instance is still running.
        return abortRequest;
    }

    #endregion
}
