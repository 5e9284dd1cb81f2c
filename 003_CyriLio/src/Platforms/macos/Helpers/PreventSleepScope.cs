using static CoreFoundation;
using CyriLio.Util.Scopes;
using Serilog;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.macos.Helpers;

/// <remarks>
/// This scope must always be within a try-catch-finally block to ensure cleanup in the case of unexpected
/// errors to avoid system sleep issues.
/// </remarks>
[SupportedOSPlatform("macos")]
public sealed class PreventSleepScope : BinaryScope<PreventSleepScope>
{
    private static ILogger _logger = Serilog.Log.ForContext<PreventSleepScope>();

    /// <summary>
    /// PublicationOnly lets racing threads each build a CFString, but only one is kept and used.
    /// </summary>
    private static readonly Lazy<CFString> _assertionTypePreventSleep = new(
        () => new CFString("PreventUserIdleSystemSleep"),
        LazyThreadSafetyMode.PublicationOnly);

    private static readonly Lazy<CFString> _assertionName = new(
        () => new CFString("TeldeTo Cloud - Prevent sleep due to background activity"),
        LazyThreadSafetyMode.PublicationOnly);

    /// <summary>
    /// Static, so only one assertion id is tracked for the whole process; enabling again before
    /// disabling overwrites it.
    /// </summary>
    private static uint _assertionId = 0;

    /// <summary>
    /// Enters the scope at once.
    /// </summary>
    public PreventSleepScope()
        : base(out var enterScope)
    {
        enterScope();
    }

    protected override void EnableScope()
    {
        if (!OperatingSystem.IsMacOS())
        {
            throw new PlatformNotSupportedException("PreventSleepScope is only supported on macOS.");
        }

        // Create an IOPMAssertion to prevent system sleep

        var pAssertionType = _assertionTypePreventSleep.Value.Handle.DangerousGetHandle();
        var pAssertionName = _assertionName.Value.Handle.DangerousGetHandle();

        var result = IOKit.IOPMAssertionCreateWithName(
            assertionType: pAssertionType,
            assertionLevel: IOKit.kIOPMAssertionLevelOn,
            assertionName: pAssertionName,
            out var assertionId);

        // A zero id is treated as failure even on success, because zero is also the value meaning
        // "none held" in DisableScope.
        if (result == IOKit.kIOReturnSuccess && assertionId != 0)
        {
            _assertionId = assertionId;
            _logger.Information("Preventing system sleep. (IOPMAssertionId={AssertionId})", _assertionId);
        }
        else
        {
            // Zeroing the id stops DisableScope from releasing an id that was never created.
            _assertionId = 0;

            // If this fails, we cannot prevent system sleep, but we still mark the system as not allowed to sleep
            // for the power notifications.
            _logger.Warning(
                "Failed to create IOPMAssertion to prevent system sleep. (Result={Result}, AssertionId={AssertionId})",
                result, assertionId);
        }

        // Set even when the assertion failed, so the power notifications still refuse sleep while
        // the scope is active.
        IOSystemPowerNotifications.CanSleep = false;
    }

    protected override void DisableScope()
    {
        if (!OperatingSystem.IsMacOS())
        {
            throw new PlatformNotSupportedException("PreventSleepScope is only supported on macOS.");
        }

        // Release the IOPMAssertion to allow system sleep again

        if (_assertionId != 0)
        {
            var result = IOKit.IOPMAssertionRelease(
                assertionId: _assertionId);

            if (result == IOKit.kIOReturnSuccess)
            {
                _logger.Information("Allowing system sleep. (Released IOPMAssertionId={AssertionId})", _assertionId);
            }
            else
            {
                _logger.Warning("Failed to release IOPMAssertion. (Result={Result}, AssertionId={AssertionId})", result, _assertionId);
            }

            // Cleared whether or not the release succeeded, so a later disable never releases the
            // same id twice.
            _assertionId = 0;
        }
        else
        {
            _logger.Information("Allowing system sleep. (No IOPMAssertion was held)");
        }

        // Sleep is allowed again only after any assertion has been released.
        IOSystemPowerNotifications.CanSleep = true;
    }
}
