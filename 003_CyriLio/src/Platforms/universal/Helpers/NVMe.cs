/*
 * Routes NVMe Identify Controller and log-page requests to the Windows or Linux implementation
 * chosen at run time and returns the raw bytes the device sent back. On any other platform both
 * methods throw PlatformNotSupportedException. The nested enum supplies the log page ids that both
 * back ends receive.
 */
using System.Runtime.Versioning;

namespace CyriLio.Platforms.universal.Helpers;

public static class NVMe
{
	[SupportedOSPlatform("windows")]
	[SupportedOSPlatform("linux")]
	public static ReadOnlyMemory<byte> GetIdentifyController(string devicePath)
	{
		if (OperatingSystem.IsWindows())
		{
			// Controller id 0 is passed on both platforms, so this entry point cannot select
			// another controller.
			return windows.Helpers.NVMe.GetIdentifyController(devicePath, 0);
		}
		
		if (OperatingSystem.IsLinux())
		{
			return linux.Helpers.NVMe.GetIdentifyController(devicePath, 0);
		}

		throw new PlatformNotSupportedException("NVMe identify controller retrieval is not supported on this platform.");
	}

	[SupportedOSPlatform("windows")]
	[SupportedOSPlatform("linux")]
	public static ReadOnlyMemory<byte> GetLog(string devicePath, NVME_LOG_PAGE logPage)
	{
		if (OperatingSystem.IsWindows())
		{
			return windows.Helpers.NVMe.GetLog(devicePath, logPage);
		}
		
		if (OperatingSystem.IsLinux())
		{
			return linux.Helpers.NVMe.GetLog(devicePath, logPage, uint.MaxValue);
		}
		
		throw new PlatformNotSupportedException("NVMe log retrieval is not supported on this platform.");
	}

	public enum NVME_LOG_PAGE : uint
	{
		ERROR_INFO				        = 0x01,
		HEALTH_INFO						= 0x02,
		FIRMWARE_SLOT_INFO              = 0x03,
		CHANGED_NAMESPACE_LIST			= 0x04,
		COMMAND_EFFECTS					= 0x05,
		DEVICE_SELF_TEST				= 0x06,
		TELEMETRY_HOST_INITIATED		= 0x07,
		TELEMETRY_CTLR_INITIATED		= 0x08,
		/// <summary>
		/// These aliases share the values 0x07 and 0x08, so ToString on such a value may give
		/// either name.
		/// </summary>
		TELEMETRY_HOST					= TELEMETRY_HOST_INITIATED,
		TELEMETRY_CTRL					= TELEMETRY_CTLR_INITIATED,
		RESERVATION_NOTIFICATION		= 0x80,
		SANITIZE_STATUS					= 0x81,
	}
}
