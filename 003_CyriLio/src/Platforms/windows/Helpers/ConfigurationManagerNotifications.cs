
/*
 * Registers with the Windows configuration manager for device-interface notifications, for either
 * one interface class or all of them, and republishes arrivals and removals as messages. The
 * constructor builds the filter, keeps the callback delegate in a field and registers it. Callback
 * sorts each event by action and filter type, logs it, and sends it on the static OnAdded or
 * OnRemoved sender. Dispose goes through DisposableSafe, DisposeNative unregisters the stored
 * context, and Callback drops events once the instance is disposed.
 */
using BelviRo.Disposable;
using BelviRo.Messaging;
using BelviRo.Messaging.Args;


using Microsoft.Win32.SafeHandles;

using Serilog;

using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.windows.Helpers;

[SupportedOSPlatform("windows")]
public class ConfigurationManagerNotifications : IDisposableSafe
{
	private static readonly ILogger Logger = Log.ForContext<ConfigurationManagerNotifications>();
	private nint _notifyContext;
	private DisposableSafe _disposableSafe;

	/// <summary>
	/// The delegate is held in a field so it stays reachable while native code keeps a pointer to
	/// it; a delegate passed only as a temporary could be collected while notifications are still
	/// arriving.
	/// </summary>
	private readonly CfgMgr32.CM_NOTIFY_CALLBACK _callback;

	/// <summary>
	/// These senders are static, so subscribers hear from every instance; the args carry the
	/// instance that raised the event.
	/// </summary>
	public static readonly MessageSender<ConfigurationManagerNotifications, OnNotificationMessageArgs> OnAdded = new("OnAdded");
	public static readonly MessageSender<ConfigurationManagerNotifications, OnNotificationMessageArgs> OnRemoved = new("OnRemoved");
	public ConfigurationManagerNotifications(Guid classGuid = default)
	{
		_disposableSafe = new(this);
		var notifyFilter = new CfgMgr32.CM_NOTIFY_FILTER
		{
			cbSize = (uint)Marshal.SizeOf<CfgMgr32.CM_NOTIFY_FILTER>(),
			FilterType = CfgMgr32.CM_NOTIFY_FILTER_TYPE.DEVICEINTERFACE,
			Reserved = 0
		};

		// Guid.Empty, the default, selects every interface class through the flag; any other GUID
		// limits events to that one class.
		if (classGuid == Guid.Empty)
		{
			notifyFilter.Flags = CfgMgr32.CM_NOTIFY_FILTER_FLAG.ALL_INTERFACE_CLASSES;
		}
		else
		{
			notifyFilter.union.ClassGuid = classGuid;
		}

		_callback = Callback;
		// When registration fails the constructor throws, so the instance is never returned and no
		// context exists to unregister.
		if (CfgMgr32.CM_Register_Notification(in notifyFilter, nint.Zero, _callback, out _notifyContext) != CfgMgr32.CR.SUCCESS)
		{
			throw new InvalidOperationException("Failed to register for device notifications.");
		}
	}

	public class OnNotificationMessageArgs : MessageArgs<ConfigurationManagerNotifications>
	{
		internal OnNotificationMessageArgs(ConfigurationManagerNotifications sender) : base(sender) { }
		public required string? SymbolicLink { get; init; }
		public required Guid ClassGuid { get; init; }
	}

	/// <summary>
	/// Every path returns 0, whether the event was forwarded, ignored or arrived after disposal.
	/// </summary>
	private uint Callback(nint hNotify, nint Context, CfgMgr32.CM_NOTIFY_ACTION action, nint pEventData, uint eventDataSize)
	{
		if(_disposableSafe.IsDisposed) return 0; // If disposed, ignore further notifications.
		var eventData = CfgMgr32.CM_NOTIFY_EVENT_DATA_UnmanagedToManaged_Marshaller.ConvertToManaged(pEventData);

		OnNotificationMessageArgs messageArgs;
		// Only the two arrival and two removal actions go on; any other action returns here,
		// before args are built or a message is sent.
		switch (action)
		{
			case CfgMgr32.CM_NOTIFY_ACTION.DEVICEINTERFACEARRIVAL:
			case CfgMgr32.CM_NOTIFY_ACTION.DEVICEINSTANCESTARTED:
				Logger.Debug("");
				Logger.Debug("* Device arrived:");
				break;
			case CfgMgr32.CM_NOTIFY_ACTION.DEVICEINTERFACEREMOVAL:
			case CfgMgr32.CM_NOTIFY_ACTION.DEVICEINSTANCEREMOVED:
				Logger.Debug("");
				Logger.Debug("* Device removed:");
				break;
			default:
				return 0;
		}

		// Only interface events fill ClassGuid and SymbolicLink; handle, instance and unknown
		// events still send a message, with Guid.Empty and a null link.
		switch (eventData.FilterType)
		{
			case CfgMgr32.CM_NOTIFY_FILTER_TYPE.DEVICEINTERFACE:
				CfgMgr32.CM_NOTIFY_EVENT_DATA.DeviceInterfaceStruct deviceInterfaceData = eventData.u.DeviceInterface;
				Logger.Debug("  + Device Interface Event:");
				Logger.Debug("    - Class GUID: {ClassGuid}", deviceInterfaceData.ClassGuid);
				Logger.Debug("    - Symbolic Link: {SymbolicLink}", deviceInterfaceData.SymbolicLink);
				messageArgs = new(this)
				{
					ClassGuid = deviceInterfaceData.ClassGuid,
					SymbolicLink = deviceInterfaceData.SymbolicLink
				};
				break;

			case CfgMgr32.CM_NOTIFY_FILTER_TYPE.DEVICEHANDLE:
				CfgMgr32.CM_NOTIFY_EVENT_DATA.DeviceHandleStruct deviceHandleData = eventData.u.DeviceHandle;
				Logger.Debug("  + Device Handle Event:");
				Logger.Debug("    - Event GUID: {EventGuid}", deviceHandleData.EventGuid);
				Logger.Debug("    - Name Offset: {NameOffset}", deviceHandleData.NameOffset);
				Logger.Debug("    - Data Size: {DataSize}", deviceHandleData.DataSize);
				Logger.Debug("    - Data: {Data}", BitConverter.ToString(deviceHandleData.Data));
				messageArgs = new(this)
				{
					ClassGuid = Guid.Empty,
					SymbolicLink = null
				};
				break;

			case CfgMgr32.CM_NOTIFY_FILTER_TYPE.DEVICEINSTANCE:
				CfgMgr32.CM_NOTIFY_EVENT_DATA.DeviceInstanceStruct deviceInstanceData = eventData.u.DeviceInstance;
				Logger.Debug("  + Device Instance Event:");
				Logger.Debug("    - Instance ID: {InstanceId}", eventData.u.DeviceInstance.InstanceId);

				messageArgs = new(this)
				{
					ClassGuid = Guid.Empty,
					SymbolicLink = null
				};
				break;

			default:
				Logger.Debug("  - Unknown FilterType.");
				messageArgs = new(this)
				{
					ClassGuid = Guid.Empty,
					SymbolicLink = null
				};
				break;
		}

		// The first switch already returned for other actions, so this one always reaches exactly
		// one of the two senders.
		switch (action)
		{
			case CfgMgr32.CM_NOTIFY_ACTION.DEVICEINTERFACEARRIVAL:
			case CfgMgr32.CM_NOTIFY_ACTION.DEVICEINSTANCESTARTED:
				Logger.Debug("");
				OnAdded.SendMessage(messageArgs);
				break;
			case CfgMgr32.CM_NOTIFY_ACTION.DEVICEINTERFACEREMOVAL:
			case CfgMgr32.CM_NOTIFY_ACTION.DEVICEINSTANCEREMOVED:
				Logger.Debug("");
				OnRemoved.SendMessage(messageArgs);
				break;
		}

		return 0;
	}

	void IDisposableSafe.DisposeManaged()
	{
	}

	void IDisposableSafe.DisposeNative()
	{
		// A failed unregister is only logged, so disposal does not throw for it.
		if (CfgMgr32.CM_Unregister_Notification(_notifyContext) != CfgMgr32.CR.SUCCESS)
		{
			Logger.Warning("Failed to unregister from device notifications.");
		}
	}

	public void Dispose()
	{
		_disposableSafe.Dispose();
	}
}
