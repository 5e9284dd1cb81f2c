using CyriLio.Interfaces;

using Microsoft.Win32.SafeHandles;

using Serilog;

using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

using static CyriLio.Winioctl;

namespace CyriLio.Platforms.windows.Helpers;

/// <summary>
/// Queries information and performs actions on physical drives.
/// </summary>
[SupportedOSPlatform("windows")]
public static class Devices
{
	public static readonly ILogger Logger = Log.ForContext(typeof(Devices));

	/// <summary>
	/// Gets the physical drive geometry.
	/// </summary>
	/// <param name="TheHandle">Handle</param>
	public static DISK_GEOMETRY_EX GetDriveGeometryEx(SafeFileHandle TheHandle)
	{
		return DeviceIoControlGet<DISK_GEOMETRY_EX>(TheHandle, Winioctl.IOCTL_DISK_GET_DRIVE_GEOMETRY_EX);
	}

	/// <summary>
	/// Get extended drive layout information.
	/// </summary>
	public static DRIVE_LAYOUT_INFORMATION_EX GetDriveLayoutEx(SafeFileHandle TheHandle)
	{
		return DeviceIoControlGet<DRIVE_LAYOUT_INFORMATION_EX>(TheHandle, Winioctl.IOCTL_DISK_GET_DRIVE_LAYOUT_EX);
	}


	/// <summary>
	/// Performs a DeviceIoControl with a retry loop to accommodate variable-length return data.
	/// </summary>
	/// <typeparam name="OutputType">Output data type (implements <see cref="IFromNative"/>).</typeparam>
	/// <param name="handle">Safe handle to use.</param>
	/// <param name="ioctl">IOCTL code to send.</param>
	public static unsafe OutputType DeviceIoControlGet<OutputType>(SafeFileHandle handle, int ioctl) where OutputType : struct, IFromNative
	{
		// Wrapper method with output type only.
		// Ignores error if output buffer is too small.

		if (handle.IsInvalid)
		{
			Logger.Debug("Cannot query DeviceIoControl, handle invalid.");
			throw new InvalidOperationException("Handle invalid.");
		}

		OutputType output = new();
		// OutputSize may just be minimum, give some extra room in buffer.
		int outputAllocSize = checked(output.FromSizeOf() + 1024);

		while (true)
		{
			// Allocate new buffer for each loop iteration in case Marshalling code uses unsafe pointers.
			nint outputBuffer = Marshal.AllocHGlobal(outputAllocSize);
			// AllocHGlobal normally throws on failure instead of returning zero; a zero result
			// leaves the loop and ends in the OutOfMemoryException below.
			if (outputBuffer == nint.Zero) break;

			try
			{
				// The buffer is zeroed so any bytes the driver does not write read back as zero
				// rather than leftover heap contents.
				NativeMemory.Clear(outputBuffer.ToPointer(), (nuint)outputAllocSize);

				bool successFlag = Winbase.DeviceIoControl(
					handle.DangerousGetHandle(),
					unchecked((uint)ioctl),
					nint.Zero,
					0,
					outputBuffer,
					unchecked((uint)outputAllocSize),
					out uint bytesReturned,
					nint.Zero);

				if (successFlag)
				{
					// A successful call that fills less than the fixed part of the type cannot be
					// converted, so it is treated as an error rather than partly read.
					if (bytesReturned < output.FromSizeOf())
					{
						Logger.Debug("Cannot query DeviceIoControl, not enough data returned.");
						throw new InvalidOperationException("Not enough data returned.");
					}

					output.FromNative(outputBuffer);
					return output;
				}

				else
				{
					int errorCode = Marshal.GetLastWin32Error();
					// Both error codes mean the buffer was too small, so the loop retries. Any
					// other code ends the call with a Win32Exception.
					if (errorCode == Winerror.ERROR_INSUFFICIENT_BUFFER || errorCode == Winerror.ERROR_MORE_DATA)
					{
						// Loop will close and try again with bigger area.
					}
					else
					{
						// Any other errors mean failure to query file system.
						Logger.Debug("Cannot query DeviceIoControl. (ErrorCode={errorCode})", errorCode);
						throw new Win32Exception(errorCode);
					}
				}
			}
			finally
			{
				Marshal.FreeHGlobal(outputBuffer);
			}

			// Doubling grows the buffer geometrically, for example 1072, 2144, 4288 bytes. Checked
			// arithmetic turns a size that would pass int.MaxValue into an OverflowException, so
			// the loop cannot run forever.
			outputAllocSize = checked(outputAllocSize * 2);
		}

		Logger.Debug("Cannot query DeviceIoControl, not enough memory.");
		throw new OutOfMemoryException();
	}

	/// <summary>
	/// Performs a DeviceIoControl with a retry loop to accommodate variable-length return data.
	/// </summary>
	/// <typeparam name="OutputType">Output data type (implements <see cref="IFromNative"/>).</typeparam>
	/// <param name="handle">Safe handle to use.</param>
	/// <param name="ioctl">IOCTL code to send.</param>
	public static unsafe OutputType? DeviceIoControlGetNullable<OutputType>(SafeFileHandle handle, int ioctl, int allocationSlack = 1024) where OutputType : struct, IFromNative
	{
		// Wrapper method with output type only.
		// Ignores error if output buffer is too small.

		if (handle.IsInvalid)
		{
			Logger.Debug("Cannot query DeviceIoControl, handle invalid.");
			throw new InvalidOperationException("Handle invalid.");
		}

		OutputType output = new();
		// OutputSize may just be minimum, give some extra room in buffer.
		int outputAllocSize = checked(output.FromSizeOf() + allocationSlack);

		while (true)
		{
			// Allocate new buffer for each loop iteration in case Marshalling code uses unsafe pointers.
			nint outputBuffer = Marshal.AllocHGlobal(outputAllocSize);
			if (outputBuffer == nint.Zero) break;

			try
			{
				NativeMemory.Clear(outputBuffer.ToPointer(), (nuint)outputAllocSize);

				bool successFlag = Winbase.DeviceIoControl(
					handle.DangerousGetHandle(),
					unchecked((uint)ioctl),
					nint.Zero,
					0,
					outputBuffer,
					unchecked((uint)outputAllocSize),
					out uint bytesReturned,
					nint.Zero);

				if (successFlag)
				{
					// Zero bytes on success is treated as a property the device does not report,
					// and gives null. A short but nonzero reply still throws.
					if (bytesReturned == 0)
					{
						return null; // No data returned.
					}

					if (bytesReturned < output.FromSizeOf())
					{
						Logger.Debug("Cannot query DeviceIoControl, not enough data returned.");
						throw new InvalidOperationException("Not enough data returned.");
					}

					output.FromNative(outputBuffer);
					return output;
				}

				else
				{
					int errorCode = Marshal.GetLastWin32Error();
					// Unlike the non-nullable variant, ERROR_MORE_DATA is not retried here; it
					// ends in a Win32Exception.
					if (errorCode == Winerror.ERROR_INSUFFICIENT_BUFFER)
					{
						// Loop will close and try again with bigger area.
					}
					else
					{
						// Any other errors mean failure to query file system.
						Logger.Debug("Cannot query DeviceIoControl. (ErrorCode={errorCode})", errorCode);
						throw new Win32Exception(errorCode);
					}
				}
			}
			finally
			{
				Marshal.FreeHGlobal(outputBuffer);
			}

			outputAllocSize = checked(outputAllocSize * 2);
		}

		Logger.Debug("Cannot query DeviceIoControl, not enough memory.");
		throw new OutOfMemoryException();
	}

	/// <summary>
	/// Sends input data with a DeviceIoControl (not expecting any buffered output data).
	/// </summary>
	/// <typeparam name="InputType">Indicates the can be converted to native compatible data. (implements <see cref="IToNative"/>).</typeparam>
	/// <param name="handle">Safe handle to use.</param>
	/// <param name="ioctl">IOCTL code to send.</param>
	/// <param name="input">Input data.</param>
	public static unsafe void DeviceIoControlSend<InputType>(
		SafeFileHandle handle,
		int ioctl,
		InputType input
		) where InputType : struct, IToNative
	{
		if (handle.IsInvalid)
		{
			Logger.Debug("Cannot query DeviceIoControl, handle invalid.");
			throw new InvalidOperationException("Handle invalid.");
		}

		int inputAllocSize = input.ToSizeOf();

		nint inputBuffer = Marshal.AllocHGlobal(inputAllocSize);
		if (inputBuffer == nint.Zero)
		{
			Logger.Debug("Cannot query DeviceIoControl, not enough memory.");
			throw new OutOfMemoryException();
		}

		try
		{
			NativeMemory.Clear(inputBuffer.ToPointer(), (nuint)inputAllocSize);
			input.ToNative(inputBuffer);

			bool successFlag = Winbase.DeviceIoControl(
				handle.DangerousGetHandle(),
				unchecked((uint)ioctl),
				inputBuffer,
				unchecked((uint)inputAllocSize),
				nint.Zero,
				0,
				out uint bytesReturned,
				nint.Zero);

			if (!successFlag)
			{
				var errorCode = Marshal.GetLastWin32Error();
				Logger.Debug("Cannot query DeviceIoControl. (ErrorCode={errorCode})", errorCode);
				throw new Win32Exception(errorCode);
			}
			// This request is meant to produce no output, so any returned byte count is treated as
			// an error.
			if (bytesReturned != 0)
			{
				Logger.Debug("Cannot query DeviceIoControl, unexpected data returned.");
				throw new InvalidOperationException("Unexpected data returned.");
			}
		}
		finally
		{
			Marshal.FreeHGlobal(inputBuffer);
		}
	}

	/// <summary>
	/// Performs a DeviceIoControl with a retry loop to accommodate variable-length return data.
	/// </summary>
	/// <typeparam name="InputType">Indicates the can be converted to native compatible data. (implements <see cref="IToNative"/>).</typeparam>
	/// <typeparam name="OutputType">Indicates the can be converted from native compatible data to structured data. (implements <see cref="IFromNative"/>).</typeparam>
	/// <param name="handle">Safe handle to use.</param>
	/// <param name="ioctl">IOCTL code to send.</param>
	/// <param name="input">Input data.</param>
	public static unsafe OutputType DeviceIoControlGet<InputType, OutputType>(SafeFileHandle handle, int ioctl, InputType input, int allocationSlack = 1024) where InputType : struct, IToNative where OutputType : struct, IFromNative
	{
		// Wrapper method with input and output types.

		if (handle.IsInvalid)
		{
			Logger.Debug("Cannot query DeviceIoControl, handle invalid.");
			throw new InvalidOperationException("Handle invalid.");
		}

		OutputType output = new();
		// OutputSize may just be minimum, give some extra room in buffer.
		int outputAllocSize = checked(output.FromSizeOf() + allocationSlack);
		int inputAllocSize = input.ToSizeOf();
		// One buffer serves as both input and output, so it must be large enough for whichever is
		// bigger.
		int fullAllocSize = Math.Max(outputAllocSize, inputAllocSize);

		while (true)
		{
			// Allocate new buffer for each loop iteration in case Marshalling code uses unsafe pointers.
			nint buffer = Marshal.AllocHGlobal(fullAllocSize);
			if (buffer == nint.Zero) break;

			try
			{
				NativeMemory.Clear(buffer.ToPointer(), (nuint)fullAllocSize);
				// The input is written again on every attempt because a previous call may have
				// overwritten the shared buffer with output.
				input.ToNative(buffer);

				bool successFlag = Winbase.DeviceIoControl(
					handle.DangerousGetHandle(),
					unchecked((uint)ioctl),
					buffer,
					unchecked((uint)inputAllocSize),
					buffer,
					unchecked((uint)outputAllocSize),
					out uint bytesReturned,
					nint.Zero);

				if (successFlag)
				{
					if (bytesReturned < output.FromSizeOf())
					{
						Logger.Debug("Cannot query DeviceIoControl, not enough data returned.");
						throw new InvalidOperationException("Not enough data returned.");
					}

					output.FromNative(buffer);
					return output;
				}

				else
				{
					int errorCode = Marshal.GetLastWin32Error();
					if (errorCode == Winerror.ERROR_INSUFFICIENT_BUFFER || errorCode == Winerror.ERROR_MORE_DATA)
					{
						// Loop will close and try again with bigger area.
					}
					else
					{
						// Any other errors mean failure to query file system.
						Logger.Debug("Cannot query DeviceIoControl. (ErrorCode={errorCode})", errorCode);
						throw new Win32Exception(errorCode);
					}
				}
			}
			finally
			{
				Marshal.FreeHGlobal(buffer);
			}

			// After a retry, the output length tracks the whole doubled buffer instead of the
			// first size plus slack. The input length stays the same.
			fullAllocSize = checked(fullAllocSize * 2);
			outputAllocSize = fullAllocSize;
		}

		Logger.Debug("Cannot query DeviceIoControl, not enough memory.");
		throw new OutOfMemoryException();
	}

	/// <summary>
	/// Sends an IOCTL code with a DeviceIoControl (no input or output data).
	/// </summary>
	/// <param name="handle">Safe handle to use.</param>
	/// <param name="ioctl">IOCTL code to send.</param>
	public static void DeviceIoControl(SafeFileHandle handle, int ioctl)
	{
		// The handle is not checked for invalidity here; the Win32 call reports any failure
		// through the error code.
		bool successFlag = Winbase.DeviceIoControl(
					handle.DangerousGetHandle(),
					unchecked((uint)ioctl),
					nint.Zero,
					0,
					nint.Zero,
					0,
					out uint bytesReturned,
					nint.Zero);

		if (!successFlag)
		{
			var errorCode = Marshal.GetLastWin32Error();
			Logger.Debug("Cannot query DeviceIoControl. (ErrorCode={errorCode})", errorCode);
			throw new Win32Exception(errorCode);
		}
	}

	/// <summary>
	/// Performs a DeviceIoControl (single pass, no loop).
	/// </summary>
	/// <param name="handle">Safe handle to use.</param>
	/// <param name="ioctl">IOCTL code to send.</param>
	[SuppressMessage("Design", "CA1021:Avoid out parameters", Justification = "<Pending>")]
	public static void DeviceIoControl(
		SafeFileHandle handle,
		int ioctl,
		nint inputBuffer,
		int inputLength,
		nint outputBuffer,
		ref int outputLength)
	{
		bool successFlag = Winbase.DeviceIoControl(
			handle.DangerousGetHandle(),
			unchecked((uint)ioctl),
			inputBuffer,
			unchecked((uint)inputLength),
			outputBuffer,
			unchecked((uint)outputLength),
			out uint bytesReturned,
			nint.Zero);

		if (!successFlag)
		{
			var errorCode = Marshal.GetLastWin32Error();
			Logger.Debug("Cannot query DeviceIoControl. (ErrorCode={errorCode})", errorCode);
			throw new Win32Exception(errorCode);
		}

		// On return, outputLength holds the byte count the driver actually wrote, not the buffer
		// capacity that was passed in.
		outputLength = unchecked((int)bytesReturned);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.STORAGE_DEVICE_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="devicePath">Physical disk path</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetStorageDeviceDescriptor(string devicePath, out STORAGE_DEVICE_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(devicePath, STORAGE_PROPERTY_ID.StorageDeviceProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.STORAGE_DEVICE_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="driveIndex">Physical drive number.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetStorageDeviceDescriptor(int driveIndex, out STORAGE_DEVICE_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(driveIndex, STORAGE_PROPERTY_ID.StorageDeviceProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.STORAGE_DEVICE_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="handle">Device handle.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetStorageDeviceDescriptor(SafeFileHandle handle, out STORAGE_DEVICE_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(handle, STORAGE_PROPERTY_ID.StorageDeviceProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="devicePath">Physical disk path.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetStorageAccessAlignmentDescriptor(string devicePath, out STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(devicePath, STORAGE_PROPERTY_ID.StorageAccessAlignmentProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="driveIndex">Physical drive number.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetStorageAccessAlignmentDescriptor(int driveIndex, out STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(driveIndex, STORAGE_PROPERTY_ID.StorageAccessAlignmentProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="handle">Device handle.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetStorageAccessAlignmentDescriptor(SafeFileHandle handle, out STORAGE_ACCESS_ALIGNMENT_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(handle, STORAGE_PROPERTY_ID.StorageAccessAlignmentProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.DEVICE_TRIM_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="devicePath">Physical disk path.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetDeviceTrimDescriptor(string devicePath, out DEVICE_TRIM_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(devicePath, STORAGE_PROPERTY_ID.StorageDeviceTrimProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.DEVICE_TRIM_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="driveIndex">Physical drive number.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetDeviceTrimDescriptor(int driveIndex, out DEVICE_TRIM_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(driveIndex, STORAGE_PROPERTY_ID.StorageDeviceTrimProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<see cref="Winioctl.DEVICE_TRIM_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="handle">Device handle.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetDeviceTrimDescriptor(SafeFileHandle handle, out DEVICE_TRIM_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(handle, STORAGE_PROPERTY_ID.StorageDeviceTrimProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<seealso cref="STORAGE_DEVICE_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="devicePath">Physical disk path.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetDeviceSeekPenaltyDescriptor(string devicePath, out DEVICE_SEEK_PENALTY_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(devicePath, STORAGE_PROPERTY_ID.StorageDeviceSeekPenaltyProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<seealso cref="STORAGE_DEVICE_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="driveIndex">Physical drive number.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetDeviceSeekPenaltyDescriptor(int driveIndex, out DEVICE_SEEK_PENALTY_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(driveIndex, STORAGE_PROPERTY_ID.StorageDeviceSeekPenaltyProperty, out output);
	}

	/// <summary>
	///	Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (<seealso cref="STORAGE_DEVICE_DESCRIPTOR"/>).
	/// </summary>
	/// <param name="handle">Device handle.</param>
	/// <param name="output">Output data.</param>
	public static bool TryGetDeviceSeekPenaltyDescriptor(SafeFileHandle handle, out DEVICE_SEEK_PENALTY_DESCRIPTOR output)
	{
		return TryGetStorageQueryProperty(handle, STORAGE_PROPERTY_ID.StorageDeviceSeekPenaltyProperty, out output);
	}

	/// <summary>
	/// Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY (see overload with returned <paramref name="devicePath"/>).
	/// </summary>
	/// <typeparam name="OutputType">Output data type (implements <see cref="IFromNative"/>).</typeparam>
	/// <param name="driveIndex">Physical drive number.</param>
	/// <param name="propertyId">Property Id to query.</param>
	/// <param name="output">Output data.</param>
	private static bool TryGetStorageQueryProperty<outputType>(int driveIndex, STORAGE_PROPERTY_ID propertyId, out outputType output) where outputType : struct, IFromNative
	{
		// Builds the physical drive path from its number, for example 2 becomes
		// \\.\PhysicalDrive2.
		return TryGetStorageQueryProperty($@"\\.\PhysicalDrive{driveIndex}", propertyId, out output);
	}

	/// <summary>
	/// Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY.
	/// </summary>
	/// <typeparam name="OutputType">Output data type (implements <see cref="IFromNative"/>).</typeparam>
	/// <param name="devicePath">Physical disk path or volume path.</param>
	/// <param name="propertyId">Property Id to query.</param>
	/// <param name="output">Output data.</param>
	private static bool TryGetStorageQueryProperty<outputType>(string devicePath, STORAGE_PROPERTY_ID propertyId, out outputType output) where outputType : struct, IFromNative
	{
		// The handle opened for the path is closed when this method returns, including when the
		// query fails.
		using var deviceHandle = Handles.OpenDeviceHandle(devicePath);
		return TryGetStorageQueryProperty(deviceHandle, propertyId, out output);
	}

	/// <summary>
	/// Sends an STORAGE_PROPERTY_ID to get a STORAGE_PROPERTY_QUERY.
	/// </summary>
	/// <typeparam name="OutputType">Output data type (implements <see cref="IFromNative"/>).</typeparam>
	/// <param name="deviceHandle">Safe device handle to use.</param>
	/// <param name="propertyId">Property Id to query.</param>
	/// <param name="output">Output data.</param>
	private static bool TryGetStorageQueryProperty<OutputType>(SafeFileHandle deviceHandle, STORAGE_PROPERTY_ID propertyId, out OutputType output) where OutputType : struct, IFromNative
	{
		try
		{
			// Every query uses a standard property query with 10248 bytes of slack, because
			// storage descriptors can carry variable-length data after their fixed part.
			output = DeviceIoControlGet<STORAGE_PROPERTY_QUERY, OutputType>(deviceHandle, Winioctl.IOCTL_STORAGE_QUERY_PROPERTY, new STORAGE_PROPERTY_QUERY { PropertyId = propertyId, QueryType = STORAGE_QUERY_TYPE.PropertyStandardQuery }, allocationSlack: 10248);
			return true;
		}
		catch (Exception ex)
		{
			Logger.Debug(ex, "Error querying drive with IOCTL_STORAGE_QUERY_PROPERTY. (PropertyId={propertyId}, OutputType={outputType})", propertyId, typeof(OutputType).Name);

			output = default;
			return false;
		}
	}

	public static Winbase.STORAGE_DEVICE_NUMBER GetDeviceNumber(string ThePath)
	{
		Winbase.EFileAttributes dwFlagsAndAttributes = Winbase.EFileAttributes.FILE_ATTRIBUTE_DEVICE;
		Winbase.EFileAccess desiredAccess = Winbase.EFileAccess.GENERIC_READ | Winbase.EFileAccess.GENERIC_WRITE;

		// Opened for read and write with shared read and write, so drives that other processes
		// already have open can still be queried.
		using var _TheHandle = Winbase.CreateFile(ThePath, desiredAccess, Winbase.EFileShare.FILE_SHARE_READ | Winbase.EFileShare.FILE_SHARE_WRITE, nint.Zero, Winbase.ECreationDisposition.OPEN_EXISTING, dwFlagsAndAttributes, nint.Zero);
		// The last Win32 error is read right after CreateFile so the message reports why the open
		// failed.
		if (_TheHandle.IsInvalid)
		{
			throw new IOException("Device handle invalid. Error=" + Marshal.GetLastWin32Error().ToString());
		}

		int Size = Marshal.SizeOf(typeof(Winbase.STORAGE_DEVICE_NUMBER));
		IntPtr Buffer = Marshal.AllocHGlobal(Size);
		try
		{
			bool Result = Winbase.DeviceIoControl(
				_TheHandle.DangerousGetHandle(), unchecked((uint)Winioctl.IOCTL_STORAGE_GET_DEVICE_NUMBER),
				IntPtr.Zero,
				0,
				Buffer,
				unchecked((uint)Size),
				out uint BytesReturned,
				IntPtr.Zero);

			if (!Result)
			{
				throw new Win32Exception(Marshal.GetLastWin32Error());
			}

			// The result is copied out of the unmanaged buffer before the finally block frees it.
			var deviceNumber = Marshal.PtrToStructure<Winbase.STORAGE_DEVICE_NUMBER>(Buffer);

			return deviceNumber;
		}
		finally
		{
			Marshal.FreeHGlobal(Buffer);
		}
	}
}
