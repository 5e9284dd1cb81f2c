using static CoreFoundation;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.macos.Helpers;

[SupportedOSPlatform("macos")]
public static unsafe class Power
{
    public record ScheduledPowerEvent(
        DateTimeOffset Time,
        string AppName,
        string EventType,
        long? AppPid);

    private static readonly Serilog.ILogger _logger = Serilog.Log.ForContext(typeof(Power));

    /// <summary>
    /// Lists all scheduled power events, including their times, app names, event types, and app PIDs.
    /// </summary>
    /// <returns>An array of <see cref="ScheduledPowerEvent"/> objects representing the scheduled power events.</returns>
    public static ScheduledPowerEvent[] ListScheduledPowerEvents()
    {
        var pCfArray = IOKit.IOPMCopyScheduledPowerEvents();

        // A null array means there are no scheduled events to list, so an empty result is returned
        // rather than an error.
        if (pCfArray == IntPtr.Zero)
        {
            return [];
        }

        // The array is marked owned because the Copy call hands back a reference the caller must
        // release; disposing the wrapper releases it.
        var cfArray = new CFArray(pCfArray, HandleOwnerships.Owned);

        var scheduledPowerEvents = cfArray
            // Cast each event to a CFDictionary:
            .Select(value => value.AsCFDictionary())
            .Where(dict => dict is not null)
            // Parse each event into a ScheduledPowerEvent:
            .Select(dict =>
            {
                // One malformed entry is logged and dropped so that it cannot hide the other
                // events.
                try
                {
                    // Time, scheduler name and event type are required; a missing one throws into
                    // the catch below and the entry is skipped.
                    var Time = dict!.GetValueOrDefault("time")?.AsCFDate()?.ToDateTimeOffsetUtc()
                        ?? throw new Exception("Scheduled power event is missing 'time' key.");
                    
                    string AppName = (dict!.GetValueOrDefault("scheduledby")?.AsCFString()?.ToString())!
                        ?? throw new Exception("Scheduled power event is missing 'scheduledby' key.");
                    
                    string EventType = (dict!.GetValueOrDefault("eventtype")?.AsCFString()?.ToString())!
                        ?? throw new Exception("Scheduled power event is missing 'eventtype' key.");
                    
                    // The PID is optional, so a missing key gives null instead of rejecting the
                    // event.
                    long? AppPid = dict!.GetValueOrDefault("appPID")?.AsCFNumber()?.ToInt64();

                    var scheduledPowerEvent = new ScheduledPowerEvent(Time, AppName, EventType, AppPid);

                    return scheduledPowerEvent;
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to parse scheduled power event. (Event: {Event})", dict);
                    return null;
                }
            })
            .Where(e => e is not null)
            .ToArray();

        // The null-forgiving operator is sound because nulls were filtered out in the step before.
        return scheduledPowerEvents!;
    }

    /// <summary>
    /// Schedules the system to wake, if the system is asleep, on the specified date
    /// </summary>
    /// <remarks>
    /// This method requires root privileges to schedule a power event and throw an
    /// <see cref="UnauthorizedAccessException"/> if the current process does not have them.
    /// </remarks>
    /// <param name="dateTimeUtc"></param>
    /// <param name="id">An identifier to use to cancel the active power event, if needed, retrievable with
    /// <see cref="ListScheduledPowerEvents"/> through the scheduled by property.</param>
    /// <exception cref="Exception"/>
    /// <exception cref="UnauthorizedAccessException"/>
    public static void SetResumeAt(DateTime dateTimeUtc, string? id = null)
    {
        // A null id becomes a null CFString, so the event is scheduled without an identifier.
        using var cfId = (CFString?)id;
        using var cfDate = (CFDate)dateTimeUtc;
        // The event type must match the one passed to CancelResumeAt, or the cancel will not find
        // this event.
        var result = IOKit.IOPMSchedulePowerEvent(
            eventTime: cfDate,
            eventId: cfId,
            eventType: "wakepoweron" // CFSTR(kIOPMPowerOn)
        );

        if (result != IOKit.kIOReturnSuccess)
        {
            // The missing-privilege case gets its own exception type so callers can tell it apart
            // from other IOKit failures.
            if (result is IOKit.kIOReturnNotPrivileged)
            {
                throw new UnauthorizedAccessException(
                    $@"Scheduling a power event requires root privileges.");
            }
            else
            {
                throw new Exception(
                    $@"IOPMSchedulePowerEvent failed with error code: 0x{result:X}");
            }
        }
    }

    /// <summary>
    /// Cancels a scheduled power event made with <see cref="SetResumeAt"/>.
    /// </summary>
    /// <remarks>
    /// This method requires root privileges to cancel a power event and throw an
    /// <see cref="UnauthorizedAccessException"/> if the current process does not have them.
    /// </remarks>
    /// <param name="dateTimeUtc"></param>
    /// <param name="id"></param>
    /// <exception cref="Exception"/>
    /// <exception cref="UnauthorizedAccessException"/>
    public static void CancelResumeAt(DateTime dateTimeUtc, string? id = null)
    {
        using var cfId = (CFString?)id;
        using var cfDate = (CFDate)dateTimeUtc;
        // Date, id and type must all equal the ones given to SetResumeAt for the same event to be
        // found and cancelled.
        var result = IOKit.IOPMCancelScheduledPowerEvent(
            eventTime: cfDate,
            eventId: cfId,
            eventType: "wakepoweron" // CFSTR(kIOPMPowerOn)
        );

        if (result != IOKit.kIOReturnSuccess)
        {
            if (result is IOKit.kIOReturnNotPrivileged)
            {
                throw new UnauthorizedAccessException(
                    $@"Canceling a scheduled power event requires root privileges.");
            }
            else
            {
                throw new Exception(
                    $@"IOPMCancelScheduledPowerEvent failed with error code: 0x{result:X}");
            }
        }
    }

    /// <summary>
    /// Unknown is zero so that a default value means no known source.
    /// </summary>
    public enum PowerSourceTypes
    {
        Unknown = 0,

        AC = 1,
        Battery = 2,
        UPS = 3
    }
    
    /// <returns><see cref="PowerSourceTypes.Unknown"/> if an error occurred</returns>
    public static PowerSourceTypes GetPowerSourceType()
    {
        // Returns a blob of Power Source information in an opaque CFTypeRef.
        // This call returns a reference that the caller must release.
        using var pPowerSourceInfo = new CFSafeHandle(IOKit.IOPSCopyPowerSourcesInfo(), HandleOwnerships.Owned);
        
        // An invalid handle means the power source information could not be read; this maps to
        // Unknown instead of throwing.
        if (pPowerSourceInfo.IsInvalid)
        {
            return PowerSourceTypes.Unknown;
        }

        // NotOwned because the returned string belongs to the info blob; it is only valid while
        // pPowerSourceInfo is alive.
        var cfType = new CFString(IOKit.IOPSGetProvidingPowerSourceType(pPowerSourceInfo), HandleOwnerships.NotOwned);

        // Any string other than these three, including a new source kind, is reported as Unknown.
        return cfType.ToString() switch
        {
            "AC Power" => PowerSourceTypes.AC,
            "Battery Power" => PowerSourceTypes.Battery,
            "UPS Power" => PowerSourceTypes.UPS,
            _ => PowerSourceTypes.Unknown
        };
    }
}
