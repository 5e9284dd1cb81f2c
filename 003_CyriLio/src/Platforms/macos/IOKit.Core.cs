/*
 * Declares P/Invoke bindings into the IOKit framework for registry iteration, notification ports,
 * power management, power assertions and power sources. Most members are bare LibraryImport
 * declarations that hand raw handles straight to native code. Three managed wrappers cover the
 * registry name, path and ID. Each rejects a zero entry, calls the native routine and throws on
 * any nonzero return. For string results, they read a null-terminated byte buffer allocated on the
 * stack.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

using static CyriLio.Platforms.macos.IOKit;

namespace CyriLio.Platforms.macos
{
    [SupportedOSPlatform("macos")]
    public static partial class IOKit
    {
        /// <summary>
        /// Loading is deferred until Value is first read, and Lazy makes that load happen once even
        /// across threads.
        /// </summary>
        private static readonly Lazy<nint> _lib = new Lazy<nint>(() => NativeLibrary.Load(IOKitLibrary));

        /// <summary>
        /// Absolute framework path, shared by every LibraryImport here and by the lazy loader
        /// above.
        /// </summary>
        private const string IOKitLibrary = "/System/Library/Frameworks/IOKit.framework/IOKit";

        // IO Registry
        [LibraryImport(IOKitLibrary)]
        public static partial nint IOIteratorNext(nint iterator);

        [LibraryImport(IOKitLibrary)]
        public static partial void IOIteratorReset(nint iterator);

        [LibraryImport(IOKitLibrary)]
        public static partial int IOObjectRelease(nint ioObject);

        /// <summary>
        /// The key is a CFString handle, and the returned CF object follows the Create rule, so the
        /// caller owns and must release it.
        /// </summary>
        [LibraryImport(IOKitLibrary)]
        public static partial nint IORegistryEntryCreateCFProperty(nint entry, nint key, nint allocator, uint options);

        /// <summary>
        /// Raw form: the caller supplies a writable buffer that the native side fills with a
        /// null-terminated name; the public string overload below wraps it.
        /// </summary>
        [LibraryImport(IOKitLibrary, StringMarshalling = StringMarshalling.Utf8)]
        private static partial int IORegistryEntryGetName(nint entry, nint name);

        [LibraryImport(IOKitLibrary)]
        public static partial nint IONotificationPortCreate(nint mainPort);

        [LibraryImport(IOKitLibrary)]
        public static partial void IONotificationPortDestroy(nint notify);

        [LibraryImport(IOKitLibrary)]
        public static partial nint IONotificationPortGetRunLoopSource(nint notify);

        // Power Management
        [LibraryImport(IOKitLibrary, EntryPoint = "IOPMCopyScheduledPowerEvents")]
        public static partial nint IOPMCopyScheduledPowerEvents();

        /// <summary>
        /// IoConnect holds a single uint, so it is passed to native code exactly like the
        /// underlying connection value.
        /// </summary>
        [LibraryImport(IOKitLibrary, EntryPoint = "IOAllowPowerChange")]
        public static partial int IOAllowPowerChange(IoConnect rootPowerDomain, nint notificationId);

        [LibraryImport(IOKitLibrary, EntryPoint = "IOCancelPowerChange")]
        public static partial int IOCancelPowerChange(IoConnect rootPowerDomain, nint notificationId);

        [LibraryImport(IOKitLibrary, EntryPoint = "IOPMAssertionRelease")]
        public static partial int IOPMAssertionRelease(uint assertionId);

        [LibraryImport(IOKitLibrary, EntryPoint = "IOServiceClose")]
        public static partial int IOServiceClose(IoConnect connect);

        // Power sources

        [LibraryImport(IOKitLibrary, EntryPoint = "IOPSCopyPowerSourcesInfo")]
        public static partial nint IOPSCopyPowerSourcesInfo();

        /// <summary>
        /// The iterator is read with IOIteratorNext until that returns zero, and each object and
        /// the iterator itself are released with IOObjectRelease.
        /// </summary>
        [LibraryImport(IOKitLibrary)]
        public static partial int IOServiceGetMatchingServices(nint masterPort, nint matchingDictionary, out nint iterator);

        [LibraryImport(IOKitLibrary)]
        public static partial int IORegistryEntryCreateCFProperties(nint entry, out nint properties, nint allocator, uint options);

        public static unsafe string IORegistryEntryGetName(nint entry)
        {
            if (entry == IntPtr.Zero)
            {
                throw new ArgumentNullException(nameof(entry));
            }

            // 128 bytes matches the size of IOKit's io_name_t, the largest name the native call
            // writes.
            Span<byte> buffer = stackalloc byte[128];
            fixed (byte* bufferPtr = &buffer.GetPinnableReference())
            {
                int result = IORegistryEntryGetName(entry, (nint)bufferPtr);
                if (result != 0)
                {
                    throw new Exception("Failed to get name for service.");
                }
                // If no zero byte lies inside the buffer, reading the string would run past it, so
                // this throws instead.
                if (buffer.IndexOf((byte)0) < 0)
                {
                    throw new Exception("Name buffer invalid. NULL terminator missing.");
                }
                // PtrToStringAnsi stops at the first zero byte, and on Unix .NET decodes ANSI as
                // UTF-8.
                return Marshal.PtrToStringAnsi((nint)bufferPtr);
            }
        }

        /// <summary>
        /// Works the same way as the name wrapper, with a plane argument that defaults to the
        /// IOService plane.
        /// </summary>
        public static unsafe string IORegistryEntryGetPath(nint entry, string plane = kIOServicePlane)
        {
            if (entry == IntPtr.Zero)
            {
                throw new ArgumentNullException(nameof(entry));
            }

            // 512 bytes matches IOKit's io_string_t, the path buffer size.
            Span<byte> buffer = stackalloc byte[512];
            fixed (byte* bufferPtr = &buffer.GetPinnableReference())
            {
                int result = IORegistryEntryGetPath(entry, plane, (nint)bufferPtr);
                if (result != 0)
                {
                    throw new Exception("Failed to get path for service.");
                }
                if (buffer.IndexOf((byte)0) < 0)
                {
                    throw new Exception("Path buffer invalid. NULL terminator missing.");
                }
                return Marshal.PtrToStringAnsi((nint)bufferPtr);
            }
        }

        [LibraryImport(IOKitLibrary)]
        private static partial int IORegistryEntryGetRegistryEntryID(nint entry, out ulong entryID);

        public static ulong IORegistryEntryGetRegistryEntryID(nint entry)
        {
            if (entry == IntPtr.Zero)
            {
                throw new ArgumentNullException(nameof(entry));
            }

            // A zero return leaves the entry's 64-bit ID in entryID; any other value throws.
            int result = IORegistryEntryGetRegistryEntryID(entry, out ulong entryID);
            if (result != 0)
            {
                throw new Exception("Failed to get registry ID for service.");
            }

            return entryID;
        }

        /// <summary>
        /// The marshaller passes each SafeHandle's underlying pointer and holds a reference on it
        /// for the duration of the call.
        /// </summary>
        [LibraryImport(IOKitLibrary)]
        public static partial int IOPMSchedulePowerEvent(SafeHandle timeToWake, SafeHandle myId, SafeHandle type);

        [LibraryImport(IOKitLibrary)]
        public static partial int IOPMCancelScheduledPowerEvent(SafeHandle timeToWake, SafeHandle myId, SafeHandle type);

        [LibraryImport(IOKitLibrary, EntryPoint = "IODeregisterForSystemPower")]
        public static unsafe partial int IODeregisterForSystemPower(ref IoObject notifierObject);

        /// <summary>
        /// The ID written to assertionId must later be handed to IOPMAssertionRelease to drop the
        /// assertion; assertionType and assertionName are CFString handles.
        /// </summary>
        [LibraryImport(IOKitLibrary, EntryPoint = "IOPMAssertionCreateWithName")]
        public static unsafe partial int IOPMAssertionCreateWithName(nint assertionType, uint assertionLevel, nint assertionName, out uint assertionId);

        /// <summary>
        /// The snapshot is the object returned by IOPSCopyPowerSourcesInfo.
        /// </summary>
        [LibraryImport(IOKitLibrary, EntryPoint = "IOPSGetProvidingPowerSourceType")]
        public static partial nint IOPSGetProvidingPowerSourceType(SafeHandle snapshot);
    }
}
