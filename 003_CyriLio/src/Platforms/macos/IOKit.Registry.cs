using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using static CoreFoundation;

namespace CyriLio.Platforms.macos
{
    /// <summary>
    /// The IOKit registry, matching and power event calls the macOS helpers use (IOKitLib.h,
    /// IOPMLib.h). io_object_t and its kin are 32-bit Mach ports; the helpers hold them as nint, so
    /// the calls that return one read it as uint and widen it.
    /// </summary>
    [SupportedOSPlatform("macos")]
    public static partial class IOKit
    {
        /// <summary>
        /// Creates a matching dictionary for the IOService class name. The dictionary is consumed by
        /// the call it is passed to, so the caller does not release it.
        /// </summary>
        [LibraryImport(IOKitLibrary, StringMarshalling = StringMarshalling.Utf8)]
        public static partial nint IOServiceMatching(string name);

        [LibraryImport(IOKitLibrary, EntryPoint = "IOObjectConformsTo", StringMarshalling = StringMarshalling.Utf8)]
        private static partial int IOObjectConformsToNative(nint ioObject, string className);

        public static bool IOObjectConformsTo(nint ioObject, string className)
            => IOObjectConformsToNative(ioObject, className) != 0;

        [LibraryImport(IOKitLibrary, StringMarshalling = StringMarshalling.Utf8)]
        private static partial int IORegistryEntryGetPath(nint entry, string plane, nint path);

        [LibraryImport(IOKitLibrary, EntryPoint = "IORegistryEntryGetParentEntry", StringMarshalling = StringMarshalling.Utf8)]
        private static partial int IORegistryEntryGetParentEntryNative(nint entry, string plane, out uint parent);

        /// <summary>
        /// The parent is a new reference the caller releases.
        /// </summary>
        public static int IORegistryEntryGetParentEntry(nint entry, string plane, out nint parent)
        {
            int result = IORegistryEntryGetParentEntryNative(entry, plane, out uint value);
            parent = (nint)value;
            return result;
        }

        [LibraryImport(IOKitLibrary, EntryPoint = "IORegistryEntryGetChildIterator", StringMarshalling = StringMarshalling.Utf8)]
        private static partial int IORegistryEntryGetChildIteratorNative(nint entry, string plane, out uint iterator);

        public static int IORegistryEntryGetChildIterator(nint entry, string plane, out nint iterator)
        {
            int result = IORegistryEntryGetChildIteratorNative(entry, plane, out uint value);
            iterator = (nint)value;
            return result;
        }

        [DllImport(IOKitLibrary, EntryPoint = "IOServiceAddMatchingNotification")]
        private static extern int IOServiceAddMatchingNotificationNative(nint notifyPort, [MarshalAs(UnmanagedType.LPUTF8Str)] string notificationType,
            nint matching, IOServiceMatchingCallback callback, nint refCon, out uint notification);

        /// <summary>
        /// Consumes one reference to matching. The iterator must be drained once to arm the
        /// notification; the callback must stay referenced while it is registered.
        /// </summary>
        public static int IOServiceAddMatchingNotification(nint notifyPort, string notificationType, nint matching,
            IOServiceMatchingCallback callback, nint refCon, out nint notification)
        {
            int result = IOServiceAddMatchingNotificationNative(notifyPort, notificationType, matching, callback, refCon, out uint value);
            notification = (nint)value;
            return result;
        }

        /// <summary>
        /// Registers callback for the system sleep and wake messages and returns the root power
        /// domain connection (0 on failure) that IOAllowPowerChange and IOCancelPowerChange answer on.
        /// </summary>
        [DllImport(IOKitLibrary)]
        public static extern uint IORegisterForSystemPower(nint refCon, out nint thePortRef, IOServiceInterestCallback callback, out uint notifier);

        /// <summary>
        /// Schedules a power event of eventType (kIOPMAutoWake and the others) at eventTime; eventId
        /// names the scheduler and may be null.
        /// </summary>
        public static int IOPMSchedulePowerEvent(CFDate eventTime, CFString? eventId, string eventType)
        {
            using var type = new CFString(eventType);
            using var noId = new CFSafeHandle(nint.Zero, HandleOwnerships.NotOwned);
            return IOPMSchedulePowerEvent(eventTime.Handle, eventId?.Handle ?? noId, type.Handle);
        }

        /// <summary>
        /// Cancels the event scheduled with the same time, id and type.
        /// </summary>
        public static int IOPMCancelScheduledPowerEvent(CFDate eventTime, CFString? eventId, string eventType)
        {
            using var type = new CFString(eventType);
            using var noId = new CFSafeHandle(nint.Zero, HandleOwnerships.NotOwned);
            return IOPMCancelScheduledPowerEvent(eventTime.Handle, eventId?.Handle ?? noId, type.Handle);
        }
    }
}
