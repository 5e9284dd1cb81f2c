using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using CyriLio.Com;
using Serilog;

namespace CyriLio.Helpers;

/// <summary>
/// Provides extension methods and utilities for managing services using the Service Control Manager (SCM) in Windows.
/// This class includes functionality to query, create, and modify service startup options, such as boot load or disabled startup.
/// </summary>
[SupportedOSPlatform("windows")]
public static class Service
{
	private static ILogger _logger = Log.ForContext(typeof(Service));

	/// <summary>
	/// Creates a new system service with the specified name, display name, and binary path.
	/// </summary>
	/// <param name="serviceName">The unique name(id) of the service to create.</param>
	/// <param name="displayName">The display name for the service.</param>
	/// <param name="binaryPath">The file path to the service executable.</param>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static void CreateSystemService(string binaryPath, string serviceName, string displayName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (string.IsNullOrWhiteSpace(displayName))
		{
			throw new ArgumentException("Display name cannot be null or empty.", nameof(displayName));
		}
		if (string.IsNullOrWhiteSpace(binaryPath))
		{
			throw new ArgumentException("Binary path cannot be null or empty.", nameof(binaryPath));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service configuration is only supported on Windows.");
		}

		// Creating a service needs only the create right on the SCM, so this handle asks for
		// nothing wider.
		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_CREATE_SERVICE);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.CreateService(
				serviceControlManager,
				serviceName,
				displayName,
				AdvApi32.SERVICE_ALL_ACCESS,
				AdvApi32.SERVICE_WIN32_OWN_PROCESS,
				AdvApi32.SERVICE_AUTO_START,
				AdvApi32.SERVICE_ERROR_NORMAL,
				binaryPath,
				null,
				IntPtr.Zero,
				null,
				null,
				null
			);

			// A zero handle means creation failed, for example because a service with this name
			// already exists. Nothing has been created, so there is nothing to undo.
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
			}
			// The new service handle is closed before recovery is configured, because
			// ConfigureServiceRecovery opens its own SCM and service handles by name.
			AdvApi32.CloseServiceHandle(serviceHandle);
			// If recovery setup throws here, the service stays registered without failure actions.
			// The exception still reaches the caller, and the SCM handle is closed in the finally
			// block.
			ConfigureServiceRecovery(serviceName);
			_logger.Information("System service '{serviceName}' created.", serviceName);
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Configures the recovery options for the specified Windows service.
	/// </summary>
	/// <param name="serviceName">The name of the service to configure.</param>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static void ConfigureServiceRecovery(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service configuration is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_ALL_ACCESS);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_ALL_ACCESS);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
			}
			try
			{
				// There are three failure actions, one for each of the first, second and later
				// failures. All three restart the service after 60000 ms. The SCM repeats the last
				// action for every failure after the third.
				var actions = new AdvApi32.SC_ACTION[3];
				for (int i = 0; i < actions.Length; i++)
				{
					actions[i].Type = AdvApi32.SC_ACTION_RESTART;
					actions[i].Delay = 60000; // 1 minute
				}
				// The native structure takes a pointer to a contiguous unmanaged array, so the
				// managed array is copied into one block sized element size times count. For
				// example, an 8-byte SC_ACTION times 3 gives 24 bytes.
				IntPtr lpsaActions = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(AdvApi32.SC_ACTION)) * actions.Length);
				try
				{
					for (int i = 0; i < actions.Length; i++)
					{
						// Each element goes to its own byte offset, i * size. The false argument
						// skips freeing old contents, because the block is freshly allocated and
						// holds nothing to release.
						Marshal.StructureToPtr(actions[i], lpsaActions + (i * Marshal.SizeOf(typeof(AdvApi32.SC_ACTION))), false);
					}
					// The reset period is in seconds, so one day gives 86400. After a full day
					// with no failure, the failure count returns to zero and the next failure uses
					// the first action again.
					var serviceFailureActions = new AdvApi32.SERVICE_FAILURE_ACTIONS
					{
						dwResetPeriod = (int)TimeSpan.FromDays(1).TotalSeconds,
						cActions = actions.Length,
						lpsaActions = lpsaActions,
						lpRebootMsg = null,
						lpCommand = null
					};
					if (!AdvApi32.ChangeServiceConfig2(serviceHandle, AdvApi32.SERVICE_CONFIG_FAILURE_ACTIONS, ref serviceFailureActions))
					{
						throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
					}
					// This step comes after the actions are set and widens them to non-crash
					// failures as well. That covers a service that stops with a non-zero exit
					// code, not only a crashing process.
					var flag = new AdvApi32.SERVICE_FAILURE_ACTIONS_FLAG
					{
						fFailureActionsOnNonCrashFailures = true
					};
					if (!AdvApi32.ChangeServiceConfig2(serviceHandle, AdvApi32.SERVICE_CONFIG_FAILURE_ACTIONS_FLAG, ref flag))
					{
						throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
					}
					_logger.Information("Service recovery options configured for '{serviceName}' service.", serviceName);
				}
				finally
				{
					// The unmanaged array is freed here on every path, including when either
					// ChangeServiceConfig2 call throws.
					Marshal.FreeHGlobal(lpsaActions);
				}
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Deletes an existing system service by its name.
	/// </summary>
	/// <param name="serviceName">The name of the service to delete.</param>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static void DeleteService(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service configuration is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_ALL_ACCESS);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_ALL_ACCESS);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
			}
			try
			{
				// DeleteService only marks the service for deletion. The SCM removes it after
				// every open handle is closed and the service has stopped. Closing this handle in
				// finally lets the removal go ahead.
				if (!AdvApi32.DeleteService(serviceHandle))
				{
					throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
				}
				_logger.Information("Service '{serviceName}' deleted.", serviceName);
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Sets the startup type for the specified service.
	/// </summary>
	/// <param name="serviceName">The name of the service to configure.</param>
	/// <param name="startupType">The desired startup type for the service.</param>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static void SetServiceStartup(string serviceName, StartupTypes startupType)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service configuration is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_ALL_ACCESS);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_ALL_ACCESS);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
			}
			try
			{
				// These values must match the SCM start-type codes. They equal the StartupTypes
				// numbers, but the mapping is written out so an enum value outside the list throws
				// instead of being passed through.
				uint startMode = startupType switch
				{
					StartupTypes.BootStart => 0x00000000,
					StartupTypes.SystemStart => 0x00000001,
					StartupTypes.AutoStart => 0x00000002,
					StartupTypes.DemandStart => 0x00000003,
					StartupTypes.Disabled => 0x00000004,
					_ => throw new ArgumentOutOfRangeException(nameof(startupType), startupType, null)
				};
				// The NO_CHANGE values and null arguments leave the type, error control, path,
				// group, dependencies, account, password and display name as they are. Only the
				// start type changes.
				bool result = AdvApi32.ChangeServiceConfig(
					serviceHandle,
					(uint)AdvApi32.ServiceTypes.SERVICE_NO_CHANGE,
					startMode,
					(uint)AdvApi32.ServiceErrors.SERVICE_NO_CHANGE,
					null,
					null,
					IntPtr.Zero,
					null,
					null,
					null,
					null
				);
				if (!result)
				{
					throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
				}
				_logger.Information($"Service '{serviceName}' startup type set to '{startupType}' successfully.");
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Gets the startup type for the specified service.
	/// </summary>
	/// <param name="serviceName">The name of the service to query.</param>
	/// <returns>The startup type of the service.</returns>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static StartupTypes GetServiceStartup(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service querying is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_CONNECT);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to open Service Control Manager.");
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_QUERY_CONFIG);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open service '{serviceName}'.");
			}
			try
			{
				// The first call passes no buffer to learn the size it needs. The API reports that
				// size through ERROR_INSUFFICIENT_BUFFER, so only that failure is allowed to
				// continue.
				bool success = AdvApi32.QueryServiceConfig(serviceHandle, IntPtr.Zero, 0, out uint bytesNeeded);
				// The error is read right after the call, before any other interop can overwrite
				// the last-error value.
				int error = Marshal.GetLastWin32Error();
				if (!success && error != AdvApi32.ERROR_INSUFFICIENT_BUFFER)
				{
					throw new System.ComponentModel.Win32Exception(error, "Failed to query service configuration.");
				}
				// The buffer holds the fixed structure and the strings it points to. The pointers
				// inside the structure stay valid only until this buffer is freed.
				IntPtr buffer = Marshal.AllocHGlobal((int)bytesNeeded);
				try
				{
					success = AdvApi32.QueryServiceConfig(serviceHandle, buffer, bytesNeeded, out bytesNeeded);
					if (!success)
					{
						throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to query service configuration.");
					}
					var serviceConfig = Marshal.PtrToStructure<AdvApi32.QUERY_SERVICE_CONFIG>(buffer);
					// Unlike GetServiceState, an unknown start code throws here rather than
					// mapping to a fallback value.
					return serviceConfig.dwStartType switch
					{
						0x00000000 => StartupTypes.BootStart,
						0x00000001 => StartupTypes.SystemStart,
						0x00000002 => StartupTypes.AutoStart,
						0x00000003 => StartupTypes.DemandStart,
						0x00000004 => StartupTypes.Disabled,
						_ => throw new InvalidOperationException($"Unknown service startup type: {serviceConfig.dwStartType}")
					};
				}
				finally
				{
					Marshal.FreeHGlobal(buffer);
				}
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Gets the description of the specified service.
	/// </summary>
	/// <param name="serviceName">The name of the service to query.</param>
	/// <returns>The description of the service, or an empty string if no description is available.</returns>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static string GetServiceDescription(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service querying is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_ALL_ACCESS);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to open Service Control Manager.");
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_ALL_ACCESS);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open service '{serviceName}'.");
			}
			try
			{
				// This uses the same size-probe pattern as GetServiceStartup, but here the last
				// error is read twice. The second read takes place after the first comparison.
				bool success = AdvApi32.QueryServiceConfig2(serviceHandle, AdvApi32.SERVICE_CONFIG_DESCRIPTION, IntPtr.Zero, 0, out uint bytesNeeded);
				if (!success && Marshal.GetLastWin32Error() != AdvApi32.ERROR_INSUFFICIENT_BUFFER)
				{
					throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to query service configuration.");
				}
				IntPtr buffer = Marshal.AllocHGlobal((int)bytesNeeded);
				try
				{
					success = AdvApi32.QueryServiceConfig2(serviceHandle, AdvApi32.SERVICE_CONFIG_DESCRIPTION, buffer, bytesNeeded, out bytesNeeded);
					if (!success)
					{
						throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to query service configuration.");
					}
					var serviceDescription = Marshal.PtrToStructure<AdvApi32.SERVICE_DESCRIPTION>(buffer);
					// A service with no description can return a null pointer, which is reported
					// to the caller as an empty string.
					return serviceDescription.lpDescription ?? string.Empty;
				}
				finally
				{
					Marshal.FreeHGlobal(buffer);
				}
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Sets the description for the specified service.
	/// </summary>
	/// <param name="serviceName">The name of the service to modify.</param>
	/// <param name="description">The new description for the service.</param>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static void SetServiceDescription(string serviceName, string description)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (description == null)
		{
			throw new ArgumentNullException(nameof(description), "Description cannot be null.");
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service configuration is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_ALL_ACCESS);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to open Service Control Manager.");
		}
		try
		{
			// Opening with only SERVICE_CHANGE_CONFIG is enough for ChangeServiceConfig2 with the
			// description level.
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_CHANGE_CONFIG);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open service '{serviceName}'.");
			}
			try
			{
				// An empty string is allowed through the null check above, and it is passed on as
				// the new description.
				var serviceDescription = new AdvApi32.SERVICE_DESCRIPTION
				{
					lpDescription = description
				};
				bool success = AdvApi32.ChangeServiceConfig2(serviceHandle, AdvApi32.SERVICE_CONFIG_DESCRIPTION, ref serviceDescription);
				if (!success)
				{
					throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to set service description.");
				}
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Gets the path of the binary associated with the specified service.
	/// </summary>
	/// <param name="serviceName">The name of the service to query.</param>
	/// <returns>The path of the service's binary.</returns>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static string GetServicePath(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service configuration is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_CONNECT);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to open Service Control Manager.");
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_QUERY_CONFIG);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open service '{serviceName}'.");
			}
			try
			{
				bool success = AdvApi32.QueryServiceConfig(serviceHandle, IntPtr.Zero, 0, out uint bytesNeeded);
				int error = Marshal.GetLastWin32Error();
				if (!success && error != AdvApi32.ERROR_INSUFFICIENT_BUFFER)
				{
					throw new System.ComponentModel.Win32Exception(error, "Failed to query service configuration.");
				}
				IntPtr buffer = Marshal.AllocHGlobal((int)bytesNeeded);
				try
				{
					success = AdvApi32.QueryServiceConfig(serviceHandle, buffer, bytesNeeded, out bytesNeeded);
					if (!success)
					{
						throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to query service configuration.");
					}
					var serviceConfig = Marshal.PtrToStructure<AdvApi32.QUERY_SERVICE_CONFIG>(buffer);
					// The path string lives inside the buffer, so it is copied to a managed string
					// here, before the buffer is freed in finally.
					return Marshal.PtrToStringUni(serviceConfig.lpBinaryPathName)!;
				}
				finally
				{
					Marshal.FreeHGlobal(buffer);
				}
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Checks if a service with the specified name exists.
	/// </summary>
	/// <param name="serviceName">The name of the service to check.</param>
	/// <returns>True if the service exists, otherwise false.</returns>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static bool ServiceExists(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service querying is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_ENUMERATE_SERVICE);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to open Service Control Manager.");
		}
		try
		{
			// The value 0x0004 is the query-status right, the narrowest one needed to prove the
			// service exists.
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, 0x0004); // SERVICE_QUERY_STATUS
			if (serviceHandle == IntPtr.Zero)
			{
				int error = Marshal.GetLastWin32Error();
				// Only a missing service counts as false. Other failures, such as access denied,
				// still throw, so a false result always means the service is absent.
				if (error == AdvApi32.ERROR_SERVICE_DOES_NOT_EXIST)
				{
					return false;
				}
				throw new System.ComponentModel.Win32Exception(error, $"Failed to open service '{serviceName}'.");
			}
			try
			{
				return true;
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Gets the current state of the specified service.
	/// </summary>
	/// <param name="serviceName">The name of the service to query.</param>
	/// <returns>The current state of the service.</returns>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static ServiceState GetServiceState(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service querying is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_CONNECT);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to open Service Control Manager.");
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, 0x0004); // SERVICE_QUERY_STATUS
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open service '{serviceName}'.");
			}
			try
			{
				bool success = AdvApi32.QueryServiceStatus(serviceHandle, out AdvApi32.SERVICE_STATUS serviceStatus);
				if (!success)
				{
					throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to query service status.");
				}
				// State codes outside 1 to 7 map to Unknown rather than throwing, so callers must
				// handle Unknown.
				return serviceStatus.dwCurrentState switch
				{
					0x00000001 => ServiceState.Stopped,
					0x00000002 => ServiceState.StartPending,
					0x00000003 => ServiceState.StopPending,
					0x00000004 => ServiceState.Running,
					0x00000005 => ServiceState.ContinuePending,
					0x00000006 => ServiceState.PausePending,
					0x00000007 => ServiceState.Paused,
					_ => ServiceState.Unknown
				};
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Starts the specified service.
	/// </summary>
	/// <param name="serviceName">The name of the service to start.</param>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static void StartService(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service control is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_CONNECT);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to open Service Control Manager.");
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_START);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open service '{serviceName}'.");
			}
			try
			{
				// This call only asks the SCM to start the service and does not wait for Running.
				// It fails if the service is already running or is disabled.
				bool success = AdvApi32.StartService(serviceHandle, 0, null);
				if (!success)
				{
					throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to start service '{serviceName}'.");
				}
				_logger.Information("Service '{serviceName}' start requested.", serviceName);
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Stops the specified service.
	/// </summary>
	/// <param name="serviceName">The name of the service to stop.</param>
	/// <exception cref="System.PlatformNotSupportedException">Thrown when the operating system is not Windows.</exception>
	public static void StopService(string serviceName)
	{
		if (string.IsNullOrWhiteSpace(serviceName))
		{
			throw new ArgumentException("Service name cannot be null or empty.", nameof(serviceName));
		}
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Service control is only supported on Windows.");
		}

		IntPtr serviceControlManager = AdvApi32.OpenSCManager(null, null, AdvApi32.SC_MANAGER_CONNECT);
		if (serviceControlManager == IntPtr.Zero)
		{
			throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Failed to open Service Control Manager.");
		}
		try
		{
			IntPtr serviceHandle = AdvApi32.OpenService(serviceControlManager, serviceName, AdvApi32.SERVICE_STOP);
			if (serviceHandle == IntPtr.Zero)
			{
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open service '{serviceName}'.");
			}
			try
			{
				// The stop request returns without waiting for the service to reach Stopped.
				// Callers can poll GetServiceState to wait.
				bool success = AdvApi32.ControlService(serviceHandle, AdvApi32.SERVICE_CONTROL_STOP, out AdvApi32.SERVICE_STATUS _);
				if (!success)
				{
					throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), $"Failed to stop service '{serviceName}'.");
				}
				_logger.Information("Service '{serviceName}' stop requested.", serviceName);
			}
			finally
			{
				AdvApi32.CloseServiceHandle(serviceHandle);
			}
		}
		finally
		{
			AdvApi32.CloseServiceHandle(serviceControlManager);
		}
	}

	/// <summary>
	/// Represents the various states of a Windows service.
	/// </summary>
	public enum ServiceState
	{
		/// <summary> The service state is unknown or cannot be determined. </summary>
		Unknown,
		/// <summary> The service is stopped and not running. </summary>
		Stopped,
		/// <summary> The service is in the process of starting. </summary>
		StartPending,
		/// <summary> The service is in the process of stopping. </summary>
		StopPending,
		/// <summary> The service is currently running. </summary>
		Running,
		/// <summary> The service is resuming from a paused state. </summary>
		ContinuePending,
		/// <summary> The service is pausing. </summary>
		PausePending,
		/// <summary> The service is paused. </summary>
		Paused
	}

	/// <summary> Represents various startup types for a service in the Windows Service Control Manager. </summary>
	public enum StartupTypes : uint
	{
		/// <summary> Specifies that the service is loaded by the bootstrap loader. This is typically used for critical system components. </summary>
		BootStart = 0x00000000,
		/// <summary> Specifies that the service is loaded by the operating system loader. This is used for services that start during system initialization. </summary>
		SystemStart = 0x00000001,
		/// <summary> Specifies that the service is a system startup service that is started by the Service Control Manager (SCM). </summary>
		AutoStart = 0x00000002,
		/// <summary> Specifies that the service is started on demand, when a process requests it from the Service Control Manager. </summary>
		DemandStart = 0x00000003,
		/// <summary> Specifies that the service is disabled and cannot be started. This is used when a service is intentionally turned off. </summary>
		Disabled = 0x00000004
	}
}
