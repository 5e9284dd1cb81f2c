using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Threading;
using Microsoft.Win32;
using CyriLio;
using BelviRo.Messaging;
using BelviRo.Messaging.Args;
using Serilog;
using CyriLio.User32_;
using static CyriLio.User32_.Winuser;

namespace CyriLio.Helpers;

/// <summary>
/// Relays system broadcasts received by a hidden window on a background thread to static message
/// senders.
/// </summary>
[SupportedOSPlatform("windows")]
public static class WindowEventListener
{
    private static ILogger _logger;

	// Thread that will run the message loop
	private static readonly Thread _messageLoopThread;

	// Store the handle to the hidden window for message loop
	private static nint _windowHandle;

	// Keeps the window procedure delegate reachable for as long as the window can receive messages
	private static WndClass _wndClass;

	// Event to signal when the window has been created
	private static readonly ManualResetEvent _windowCreatedEvent = new ManualResetEvent(false);

	public static readonly MessageSenderStatic<PowerBroadcastMessageArgs> OnPowerBroadcast;

	public static readonly MessageSenderStatic OnTimeChange;

	public static readonly MessageSenderStatic OnDeviceChange;

	public static readonly MessageSenderStatic OnDwmColorizationColorChange;

	public class PowerBroadcastMessageArgs : MessageArgs
	{
		public PowerBroadcastStatus PowerBroadcastStatus { get; set; }
	}

	/// <summary>
	/// The loop thread starts as soon as the type is first touched, so the window may exist before
	/// Start is called.
	/// </summary>
	static WindowEventListener()
	{
		_logger = Log.ForContext(typeof(WindowEventListener));

		OnPowerBroadcast = new(typeof(WindowEventListener), nameof(OnPowerBroadcast));
		OnTimeChange = new(typeof(WindowEventListener), nameof(OnTimeChange));
		OnDeviceChange = new(typeof(WindowEventListener), nameof(OnDeviceChange));
		OnDwmColorizationColorChange = new(typeof(WindowEventListener), nameof(OnDwmColorizationColorChange));

		// Create the message listener thread
		_messageLoopThread = new Thread(MessageLoopThread)
		{
			IsBackground = true
		};

		_messageLoopThread.Start();
	}

	/// <summary>
	/// Blocks until the hidden window exists; if window creation throws, the event is never set and
	/// this waits forever.
	/// </summary>
	public static void Start()
	{
		// wait for event
		_windowCreatedEvent.WaitOne();
	}

	// The thread function that runs the message loop
	private static void MessageLoopThread()
	{
        // Top-level windows receive power, time, device and colour broadcasts, so a hidden one is
        // created rather than a message-only window.
        WndClass wndClass = new()
		{
			lpfnWndProc = WindowProc,
			lpszClassName = "HiddenWindowClass",
		};

		_wndClass = wndClass;

		// Register the window class
		var classId = User32.RegisterClass(ref wndClass);
		if (classId == 0)
		{
			Win32Exception e = new(Marshal.GetLastWin32Error());
			_logger.Warning(e, "Failed to register window class for message loop.");
			throw e;
		}

		// Create a hidden window (for message processing)
		_windowHandle = User32.CreateWindowEx
		(
			0, classId, "Hidden Window", 0,
			0, 0, 0, 0, // Size and position
			IntPtr.Zero, // Parent window
			IntPtr.Zero, // Menu
			IntPtr.Zero, // HInstance
			IntPtr.Zero  // lpParam
		);

		if (_windowHandle == IntPtr.Zero)
		{
			Win32Exception e = new(Marshal.GetLastWin32Error());
			_logger.Warning(e, "Failed to create hidden window for message loop.");
			throw e;
		}

		// Signalled only after the window handle is stored, so Start never returns with a zero
		// handle.
		_windowCreatedEvent.Set();

		// Message loop for handling Windows messages
		while (User32.GetMessage(out MSG msg, IntPtr.Zero, 0, 0) != 0)
		{
			User32.TranslateMessage(ref msg);
			User32.DispatchMessage(ref msg);
		}
	}

	// Window procedure to handle messages
	private static nint WindowProc(nint hwnd, uint uMsg, nint wParam, nint lParam)
	{
		// Check the message type here
		WM message = (WM)uMsg;
		// Messages sent during CreateWindowEx arrive before the handle is stored and are not
		// logged.
		if (_windowHandle != IntPtr.Zero)
		{
			_logger.Debug("Received system broadcast message {message}. (0x{message:x})", message, message);
		}

		switch (message)
		{
			case WM.POWERBROADCAST:
				{
					// For power broadcasts the event code is in wParam; its values map one to one
					// onto PowerBroadcastStatus.
					PBT broadcastMessage = (PBT)wParam.ToInt32();

					OnPowerBroadcast.SendMessage(new PowerBroadcastMessageArgs
					{
						PowerBroadcastStatus = (PowerBroadcastStatus)broadcastMessage
					});

					break;
				}
			case WM.TIMECHANGE:
				OnTimeChange.SendMessage();
				break;

			case WM.DEVICECHANGE:
				OnDeviceChange.SendMessage();
				break;

			case WM.DWMCOLORIZATIONCOLORCHANGED:
				OnDwmColorizationColorChange.SendMessage();
				break;
		}

		// Every message, handled or not, still goes to the default procedure so window creation
		// and system replies work.
		return User32.DefWindowProc(hwnd, uMsg, wParam, lParam);
	}

	/// <summary>
	/// Lets callers inject a power event through the same senders as real broadcasts.
	/// </summary>
	public static void RaisePowerBroadcastMessage(PowerBroadcastStatus status)
	{
		PowerBroadcastMessageArgs messageArgs = new()
		{
			PowerBroadcastStatus = status
		};

		_logger.Debug("Raising power broadcast message {status}.", status);
		OnPowerBroadcast.SendMessage(messageArgs);
    }

    /// <summary>
    /// Values match the PBT event codes so a wParam can be cast directly.
    /// </summary>
    public enum PowerBroadcastStatus
    {
        BatteryLow = 9,
        OemEvent = 11,
        PowerStatusChange = 10,
        QuerySuspend = 0,
        QuerySuspendFailed = 2,
        ResumeAutomatic = 18,
        ResumeCritical = 6,
        ResumeSuspend = 7,
        Suspend = 4,
    }
}
