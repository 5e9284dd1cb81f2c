using System.Runtime.InteropServices;
using System.Runtime.InteropServices.Marshalling;
using CyriLio.Marshallers;

namespace CyriLio.Platforms.linux;

public static partial class Udev
{
    /// <summary>
    /// name is "udev" (events after udev has processed them) or "kernel"; an invalid handle means failure.
    /// </summary>
    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    public static partial UdevMonitorSafeHandle udev_monitor_new_from_netlink(UdevSafeHandle udev, string name);

    /// <summary>
    /// devtype may be null to match every device type of the subsystem; a negative return means failure.
    /// </summary>
    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    public static partial int udev_monitor_filter_add_match_subsystem_devtype(UdevMonitorSafeHandle udev_monitor, string subsystem, string? devtype);

    /// <summary>
    /// The value of a udev property of the device, or null when it has none.
    /// </summary>
    [LibraryImport("libudev.so.1", StringMarshalling = StringMarshalling.Utf8)]
    [return: MarshalUsing(typeof(Utf8ConstStringReturnMarshaller))]
    public static partial string? udev_device_get_property_value(UdevDeviceSafeHandle udev_device, string key);
}
