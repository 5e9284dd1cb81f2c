using CyriLio.Interfaces;

using Microsoft.Win32.SafeHandles;

using Serilog;

using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.windows.Helpers;

/// <summary>
/// Opens handles for physical drives.
/// </summary>
[SupportedOSPlatform("windows")]
public static class Handles
{
	private static readonly ILogger Logger = Log.ForContext(typeof(Handles));

	/// <summary>
	/// Opens a handle to a device with read/write access.
	/// </summary>
	/// <param name="devicePath">Device path (\\.\PhysicalDriveX).</param>
	public static SafeFileHandle OpenDeviceHandle(string devicePath)
	{
		// The device is opened for read and write with shared read and write access and must
		// already exist, because of OPEN_EXISTING.
		Winbase.EFileAttributes flagsAndAttributes = Winbase.EFileAttributes.FILE_ATTRIBUTE_DEVICE;
		Winbase.EFileAccess access = Winbase.EFileAccess.GENERIC_READ | Winbase.EFileAccess.GENERIC_WRITE;
		SafeFileHandle? handle = Winbase.CreateFile(devicePath, access, Winbase.EFileShare.FILE_SHARE_READ | Winbase.EFileShare.FILE_SHARE_WRITE, 0, Winbase.ECreationDisposition.OPEN_EXISTING, flagsAndAttributes, 0);
		if (handle.IsInvalid)
		{
			Logger.Warning("Error opening handle to {path}. (ErrorCode={errorCode})", devicePath, Marshal.GetLastWin32Error());
			// The invalid handle is disposed before throwing, because ownership does not pass to
			// the caller on this path.
			handle.Dispose();
			throw new Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open handle to '{devicePath}' (ErrorCode={Marshal.GetLastWin32Error()}).");
		}

		// The caller owns the returned handle and must dispose it.
		return handle;
	}

	/// <summary>
	/// Opens standard handle with overlap, read/write shared access.
	/// </summary>
	/// <param name="bypassCache">Data is not read into orwritten through the cache.</param>
	/// <param name="isReadOnly">Open the handle for read only access.</param>
	/// <param name="isOverlappedIo">Indicates an overlapped IO (otherwise forces synchronous IO).</param>
	public static SafeFileHandle OpenHandle(string physicalPath, bool bypassCache = false, bool isReadOnly = true, bool isOverlappedIo = false)
	{
		Winbase.EFileAttributes flagsAndAttributes = Winbase.EFileAttributes.FILE_ATTRIBUTE_NORMAL;
		if (bypassCache)
		{
			// With no buffering, reads and writes on this handle usually must be aligned to the
			// device sector size.
			flagsAndAttributes |= Winbase.EFileAttributes.FILE_FLAG_NO_BUFFERING;
		}
		if (isOverlappedIo)
		{
			// With overlapped IO, every read and write on this handle must supply an overlapped
			// structure.
			flagsAndAttributes |= Winbase.EFileAttributes.FILE_FLAG_OVERLAPPED;
		}

		// Read access is always requested; write access is added only when isReadOnly is false.
		Winbase.EFileAccess access = Winbase.EFileAccess.GENERIC_READ;
		if (!isReadOnly)
		{
			access |= Winbase.EFileAccess.GENERIC_WRITE;
		}

		SafeFileHandle? handle = Winbase.CreateFile(physicalPath, access, Winbase.EFileShare.FILE_SHARE_READ | Winbase.EFileShare.FILE_SHARE_WRITE, 0, Winbase.ECreationDisposition.OPEN_EXISTING, flagsAndAttributes, 0);
		if (handle.IsInvalid)
		{
			throw new Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open handle to '{physicalPath}' (ErrorCode={Marshal.GetLastWin32Error()}).");
		}

		return handle;
	}

	/// <summary>
	/// Gets a safe file handle for a physical disk with full control using <paramref name="eFileAccess"/> and <paramref name="eFileAttributes"/>
	/// </summary>
	/// <param name="physicalPath">Physical disk path to open.</param>
	/// <param name="eFileAccess">File access.</param>
	/// <param name="eFileAttributes">File attributes.</param>
	/// <returns><seealso cref="SafeFileHandle"/></returns>
	/// <exception cref="Win32Exception">Handle returned with error.</exception>
	public static SafeFileHandle OpenHandle(string physicalPath, Winbase.EFileAccess eFileAccess, Winbase.EFileAttributes eFileAttributes)
	{
		// Sharing is fixed to read and write, so only the access and attribute flags come from the
		// caller.
		SafeFileHandle? handle = Winbase.CreateFile(physicalPath, eFileAccess, Winbase.EFileShare.FILE_SHARE_READ | Winbase.EFileShare.FILE_SHARE_WRITE, 0, Winbase.ECreationDisposition.OPEN_EXISTING, eFileAttributes, 0);
		if (handle.IsInvalid)
		{
			throw new Win32Exception(Marshal.GetLastWin32Error(), $"Failed to open handle to '{physicalPath}' (ErrorCode={Marshal.GetLastWin32Error()}).");
		}

		return handle;
	}
}
