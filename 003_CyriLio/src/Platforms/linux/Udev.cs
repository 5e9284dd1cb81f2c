/*
 * Declares Linux-only bindings to libudev. Three SafeHandle types own the udev context, monitor
 * and device pointers, and each drops one native reference when it is released. The LibraryImport
 * methods take and return these handles, so the interop marshaller manages their lifetime. Callers
 * create a context with udev_new and enable receiving on a monitor before polling the descriptor
 * from udev_monitor_get_fd. They then take each event with udev_monitor_receive_device and read
 * its fields through the getters, whose UTF-8 results pass through a custom return marshaller.
 */
using System;
using System.Runtime.Versioning;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices.Marshalling;
using CyriLio.Marshallers;
using CyriLio.Platforms.linux;
using BelviRo;
using Serilog;

namespace CyriLio.Platforms.linux;

[SupportedOSPlatform("linux")]
public static partial class Udev
{
    private const string UDEV = "libudev.so.1";

    /// <summary>
    /// Wraps the context from udev_new; passing true as ownsHandle makes the runtime call
    /// ReleaseHandle once, on Dispose or finalization.
    /// </summary>
    public class UdevSafeHandle : SafeHandle
    {
        /// <summary>
        /// The LibraryImport marshaller needs this parameterless constructor to create the handle
        /// before it stores the native pointer.
        /// </summary>
        public UdevSafeHandle() : base(IntPtr.Zero, true) { }
        /// <summary>
        /// udev_new returns a null pointer on failure, so callers should check IsInvalid before
        /// using the handle.
        /// </summary>
        public override bool IsInvalid => handle == IntPtr.Zero;
        /// <summary>
        /// Gives the raw pointer without adding a reference, so it is only valid until this handle
        /// is released.
        /// </summary>
        public static explicit operator IntPtr(UdevSafeHandle handle) => handle.handle;
        protected override bool ReleaseHandle()
        {
            // Drops exactly the one reference the handle was created with.
            if (handle != IntPtr.Zero) udev_unref(handle);
            // The runtime reads true as a successful release; the result of the unref call is not
            // inspected.
            return true;
        }
    }

    public class UdevMonitorSafeHandle : SafeHandle
    {
        public UdevMonitorSafeHandle() : base(IntPtr.Zero, true) { }
        public override bool IsInvalid => handle == IntPtr.Zero;
        public static explicit operator IntPtr(UdevMonitorSafeHandle handle) => handle.handle;
        protected override bool ReleaseHandle()
        {
            if (handle != IntPtr.Zero) udev_monitor_unref(handle);
            return true;
        }
    }

    /// <summary>
    /// One handle per received event, released with the same unref rule as the context and monitor
    /// handles.
    /// </summary>
    public class UdevDeviceSafeHandle : SafeHandle
    {
        public UdevDeviceSafeHandle() : base(IntPtr.Zero, true) { }
        public override bool IsInvalid => handle == IntPtr.Zero;
        public static explicit operator IntPtr(UdevDeviceSafeHandle handle) => handle.handle;
        protected override bool ReleaseHandle()
        {
            if (handle != IntPtr.Zero) udev_device_unref(handle);
            return true;
        }
    }

    /// <summary>
    /// NativeLibrary.Load runs only when Value is first read, and it throws if the soname cannot be
    /// found.
    /// </summary>
    private static readonly Lazy<IntPtr> _lib = new(() => NativeLibrary.Load(UDEV));

    [DllImport("libudev.so.1")]
    extern static IntPtr udev_ref(IntPtr udev);

    [DllImport("libudev.so.1")]
    extern static IntPtr udev_unref(IntPtr udev);

    [DllImport("libudev.so.1")]
    extern static IntPtr udev_monitor_ref(IntPtr udev_monitor);

    [DllImport("libudev.so.1")]
    extern static IntPtr udev_monitor_unref(IntPtr udev_monitor);

    [DllImport("libudev.so.1")]
    extern static IntPtr udev_device_ref(IntPtr udev_device);

    [DllImport("libudev.so.1")]
    extern static IntPtr udev_device_unref(IntPtr udev_device);

    [LibraryImport("libudev.so.1")] public static partial UdevSafeHandle udev_new();

    /// <summary>
    /// libudev returns 0 on success and a negative errno on failure; receiving must be enabled
    /// before events can be read.
    /// </summary>
    [LibraryImport("libudev.so.1")] public static partial int udev_monitor_enable_receiving(UdevMonitorSafeHandle udev_monitor);

    /// <summary>
    /// The descriptor belongs to the monitor and stays usable with poll or select only until the
    /// monitor handle is released.
    /// </summary>
    [LibraryImport("libudev.so.1")] public static partial int udev_monitor_get_fd(UdevMonitorSafeHandle udev_monitor);

    /// <summary>
    /// Gives an invalid handle when no event is pending, so check IsInvalid before calling the
    /// getters.
    /// </summary>
    [LibraryImport("libudev.so.1")] public static partial UdevDeviceSafeHandle udev_monitor_receive_device(UdevMonitorSafeHandle udev_monitor);

    /// <summary>
    /// Action is the event kind, such as add or remove. The memory behind it belongs to the device
    /// and is not freed by the caller.
    /// </summary>
    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))]
    public static unsafe partial string udev_device_get_action(UdevDeviceSafeHandle udev_device);

    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))] public static unsafe partial string udev_device_get_devnode(UdevDeviceSafeHandle udev_device);

    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))] public static unsafe partial string udev_device_get_devpath(UdevDeviceSafeHandle udev_device);

    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))] public static unsafe partial string udev_device_get_subsystem(UdevDeviceSafeHandle udev_device);

    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))] public static unsafe partial string udev_device_get_devtype(UdevDeviceSafeHandle udev_device);

    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))] public static unsafe partial string udev_device_get_syspath(UdevDeviceSafeHandle udev_device);

    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))] public static unsafe partial string udev_device_get_sysname(UdevDeviceSafeHandle udev_device);

    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))] public static unsafe partial string udev_device_get_driver(UdevDeviceSafeHandle udev_device);

    /// <summary>
    /// dev_t packs the major and minor device numbers, and 0 means the device has no node.
    /// </summary>
    [LibraryImport("libudev.so.1")] public static partial ulong udev_device_get_devnum(UdevDeviceSafeHandle udev_device);
}
