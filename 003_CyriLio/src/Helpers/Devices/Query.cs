/*
 * Builds device descriptions from the Windows SetupAPI for one device interface class, covering
 * present devices that expose that class. GetClassDevs opens a device information set and always
 * destroys it after its callback runs. EnumDeviceInfo walks the devices in that set and
 * EnumDeviceInterfaces walks each device's interfaces. The two property helpers and
 * GetDeviceInterfaceDetail each call SetupAPI twice: once to learn the needed size, then with a
 * buffer. The public Get methods nest these callbacks, so every handle they use is valid only
 * inside the outer GetClassDevs call. DeviceRegistryInfo also has a small versioned binary format
 * for copying itself into and out of native memory.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.Win32;


using System.IO;
using CyriLio.Info.Registry;
using System.Text;
using CyriLio.Util.Memory;

namespace CyriLio.Helpers.Devices;

[SupportedOSPlatform("windows")]
public class Query
{
	/// <summary>
	/// Returns before opening anything when no callback is given. Otherwise the set is destroyed in
	/// the finally even if the callback throws, so the handle must not be kept or used after the
	/// callback returns.
	/// </summary>
	private static void GetClassDevs(Setupapi.DIGCF TheFlags, Guid? TheClassGuid = null, string? TheEnumerator = null, Action<IntPtr>? Action = null)
	{
		if (Action is null)
		{
			return;
		}

		// A null class GUID passes a null array, which asks SetupAPI for devices of all classes
		// rather than one.
		byte[]? classGuid = null;
		if (TheClassGuid != null)
		{
			classGuid = TheClassGuid.Value.ToByteArray();
		}

		// The Win32 error is read right after this call, before any other P/Invoke can overwrite
		// it.
		IntPtr h = Setupapi.SetupDiGetClassDevsW(classGuid, TheEnumerator, IntPtr.Zero, TheFlags);

		if (h == Winbase.INVALID_HANDLE_VALUE)
		{
			throw new Win32Exception(Marshal.GetLastWin32Error());
		}

		try
		{
			Action(h);
		}
		finally
		{
			Setupapi.SetupDiDestroyDeviceInfoList(h);
		}
	}

	/// <summary>
	/// Calls Action once per device in the set, in index order 0, 1, 2 and so on. It stops cleanly
	/// when SetupAPI reports ERROR_NO_MORE_ITEMS, and any other failure throws.
	/// </summary>
	private static void EnumDeviceInfo(IntPtr TheHDevInfo, Action<IntPtr, Setupapi.SP_DEVINFO_DATA>? Action = null)
	{
		if (Action == null)
		{
			return;
		}

		uint TheMemberIndex = 0u;
		Setupapi.SP_DEVINFO_DATA TheDevInfo = default;
		// One native buffer is reused for every index, and the managed struct is refreshed from it
		// after each successful call.
		IntPtr TheDevInfoPtr = Marshal.AllocHGlobal(TheDevInfo.ToSizeOf());

		try
		{
			// SetupAPI rejects the struct unless cbSize holds its size, so this must be set before
			// the struct is copied to native memory.
			TheDevInfo.cbSize = (uint)TheDevInfo.ToSizeOf();

			TheDevInfo.ToNative(TheDevInfoPtr);

			while (true)
			{
				if (Setupapi.SetupDiEnumDeviceInfo(TheHDevInfo, TheMemberIndex, TheDevInfoPtr))
				{
					TheDevInfo.FromNative(TheDevInfoPtr);

					Action(TheHDevInfo, TheDevInfo);
				}
				else
				{
					if (Marshal.GetLastWin32Error() != Winerror.ERROR_NO_MORE_ITEMS)
					{
						throw new Win32Exception(Marshal.GetLastWin32Error());
					}

					break;
				}

				// The checked add throws OverflowException instead of wrapping back to index 0
				// after uint.MaxValue.
				TheMemberIndex = checked( TheMemberIndex + 1u );
			}
		}
		finally
		{
			Marshal.FreeHGlobal(TheDevInfoPtr);
		}
	}

	/// <summary>
	/// TheDevInfo is a copy, so setting cbSize here does not touch the caller's struct. The finally
	/// blocks free both native buffers on success and on failure; the value buffer is freed right
	/// after the RegistryValueInfo is built from it.
	/// </summary>
	private static RegistryValueInfo GetDeviceRegistryProperty(nint TheHDevInfo, Setupapi.SP_DEVINFO_DATA TheDevInfo, Setupapi.SPDRP TheProperty)
	{
		IntPtr ptr = Marshal.AllocHGlobal(TheDevInfo.ToSizeOf());

		try
		{
			TheDevInfo.cbSize = (uint)TheDevInfo.ToSizeOf();
			TheDevInfo.ToNative(ptr);

			WinNt.REG regType;
			// The first call passes no buffer and a size of 0 only to get TheRequiredSize. Its
			// expected failure is ERROR_INSUFFICIENT_BUFFER, and any other error throws.
			if (!Setupapi.SetupDiGetDeviceRegistryPropertyW(TheHDevInfo, ptr, TheProperty, out regType, IntPtr.Zero, 0u, out var TheRequiredSize) && Marshal.GetLastWin32Error() != Winerror.ERROR_INSUFFICIENT_BUFFER)
			{
				throw new Win32Exception(Marshal.GetLastWin32Error());
			}

			// The buffer is twice the reported size: a required size of 40 gives 80 bytes. The
			// checked multiply throws if doubling overflows a uint.
			uint maxByteCount = checked(TheRequiredSize * 2);
			IntPtr ptrToUnmanaged = Marshal.AllocHGlobal((int)maxByteCount);

			if (ptrToUnmanaged == IntPtr.Zero)
			{
				throw new OutOfMemoryException();
			}

			try
			{
				if(Setupapi.SetupDiGetDeviceRegistryPropertyW(TheHDevInfo, ptr, TheProperty, out regType, ptrToUnmanaged, maxByteCount, out TheRequiredSize))
				{
					return new(regType, ptrToUnmanaged, TheRequiredSize);
				}

				throw new Win32Exception(Marshal.GetLastWin32Error());
			}
			finally
			{
				Marshal.FreeHGlobal(ptrToUnmanaged);
			}
		}
		finally
		{
			Marshal.FreeHGlobal(ptr);
		}
	}

	/// <summary>
	/// When TheDevInfo is given, only that device's interfaces of TheInterfaceClassGuid are
	/// enumerated. When it is null, TheDevInfoPtr stays IntPtr.Zero and SetupAPI receives a null
	/// device pointer.
	/// </summary>
	private static void EnumDeviceInterfaces(IntPtr TheHDevInfo, Guid TheInterfaceClassGuid, Setupapi.SP_DEVINFO_DATA? TheDevInfo = null, Action<IntPtr, Setupapi.SP_DEVICE_INTERFACE_DATA>? Action = null)
	{
		if (Action == null)
		{
			return;
		}

		IntPtr TheDevInfoPtr = IntPtr.Zero;
		if (TheDevInfo != null)
		{
			Setupapi.SP_DEVINFO_DATA devInfo = TheDevInfo.Value;

			TheDevInfoPtr = Marshal.AllocHGlobal(devInfo.ToSizeOf());
			// The outer try has not begun yet, so a failure while writing the struct frees the
			// buffer here before rethrowing.
			try
			{
				devInfo.cbSize = (uint)devInfo.ToSizeOf();
				devInfo.ToNative(TheDevInfoPtr);
			}
			catch (Exception)
			{
				Marshal.FreeHGlobal(TheDevInfoPtr);
				throw;
			}
		}

		try
		{
			uint TheMemberIndex = 0u;
			Setupapi.SP_DEVICE_INTERFACE_DATA TheDevInterface;
			TheDevInterface = new Setupapi.SP_DEVICE_INTERFACE_DATA();
			// cbSize is set before the one-time copy to ptr. Later iterations reuse that buffer
			// and read each result back into TheDevInterface.
			TheDevInterface.cbSize = (uint)Marshal.SizeOf(typeof(Setupapi.SP_DEVICE_INTERFACE_DATA));
			IntPtr ptr = Marshal.AllocHGlobal(TheDevInterface.ToSizeOf());
			try
			{
				TheDevInterface.ToNative(ptr);

				while (true)
				{
					// The class GUID is turned into a fresh 16-byte array on every call. The loop
					// ends on ERROR_NO_MORE_ITEMS exactly as in EnumDeviceInfo.
					if (Setupapi.SetupDiEnumDeviceInterfaces(TheHDevInfo, TheDevInfoPtr, TheInterfaceClassGuid.ToByteArray(), TheMemberIndex, ptr))
					{
						TheDevInterface.FromNative(ptr);
						Action(TheHDevInfo, TheDevInterface);
					}
					else
					{
						if (Marshal.GetLastWin32Error() != Winerror.ERROR_NO_MORE_ITEMS)
						{
							throw new Win32Exception(Marshal.GetLastWin32Error());
						}

						break;
					}

					TheMemberIndex = checked(TheMemberIndex + 1u);
				}
			}
			finally
			{
				Marshal.FreeHGlobal(ptr);
			}
		}
		finally
		{
			if (TheDevInfoPtr != IntPtr.Zero)
			{
				Marshal.FreeHGlobal(TheDevInfoPtr);
			}
		}
	}

	//This function gets the information of a device
	private static DeviceInterfaceDetails GetDeviceInterfaceDetail(IntPtr TheHDevInfo, Setupapi.SP_DEVICE_INTERFACE_DATA TheDeviceInterface)
	{
		// Resolves one interface to its device path and to the SP_DEVINFO_DATA the second detail
		// call returns. It uses the same size-then-fill sequence as GetDeviceRegistryProperty.
		var DeviceInfo = new Setupapi.SP_DEVINFO_DATA();
		DeviceInfo.cbSize = (uint)Marshal.SizeOf(typeof(Setupapi.SP_DEVINFO_DATA));
		IntPtr ptr = Marshal.AllocHGlobal(TheDeviceInterface.ToSizeOf());
		try
		{
			TheDeviceInterface.ToNative(ptr);

			// Failing with ERROR_INSUFFICIENT_BUFFER is the expected result of this sizing call.
			if (!Setupapi.SetupDiGetDeviceInterfaceDetailW(TheHDevInfo, ptr, IntPtr.Zero, 0u, out var TheRequiredSize, out DeviceInfo))
			{
				int lastWin32Error = Marshal.GetLastWin32Error();
				if (lastWin32Error != Winerror.ERROR_INSUFFICIENT_BUFFER)
				{
					throw new Win32Exception(Marshal.GetLastWin32Error());
				}
			}

			var data = new Setupapi.SP_DEVICE_INTERFACE_DETAIL_DATA_W();
			// The header's cbSize holds the detail struct's own size, not the buffer size. It is
			// written into the start of the buffer before the second call.
			data.cbSize = (uint)data.ToSizeOf();

			// The doubled size follows the same pattern as the registry read: a required size of
			// 100 gives a 200-byte buffer.
			uint maxByteCount = checked(TheRequiredSize * 2);
			IntPtr ptrToData = Marshal.AllocHGlobal((int)maxByteCount);
			if (ptrToData == IntPtr.Zero)
			{
				throw new OutOfMemoryException();
			}

			data.ToNative(ptrToData);

			try
			{
				if (Setupapi.SetupDiGetDeviceInterfaceDetailW(TheHDevInfo, ptr, ptrToData, maxByteCount, out TheRequiredSize, out DeviceInfo))
				{
					var result = default(DeviceInterfaceDetails);

					result.Data.cbSize = Util.Memory.Ptr.GetUIntegerAt(ptrToData, 0);
					// The path starts after the 4-byte cbSize field. The count passed is
					// TheRequiredSize minus 4, so a required size of 100 reads from offset 4 with
					// a count of 96.
					result.Data.DevicePath = Util.Memory.Ptr.GetWCharStringAt(ptrToData, Marshal.SizeOf<uint>(), checked((int)TheRequiredSize - 4));
					result.DeviceInfo = DeviceInfo;

					return result;
				}

				throw new Win32Exception(Marshal.GetLastWin32Error());
			}
			finally
			{
				Marshal.FreeHGlobal(ptrToData);
			}
		}
		finally
		{
			Marshal.FreeHGlobal(ptr);
		}
	}

	/// <summary>
	/// The list follows SetupAPI enumeration order, with one DeviceInfo per present device that
	/// exposes TheInterfaceClass. A Win32 error at any step propagates, and the partly built list
	/// is discarded.
	/// </summary>
	public static IList<DeviceInfo> GetDeviceInfos(Guid TheInterfaceClass)
	{
		List<DeviceInfo> list = new();

		var theFlags = Setupapi.DIGCF.PRESENT;
		theFlags |= Setupapi.DIGCF.DEVICEINTERFACE;
		// All later calls receive the set handle through the nested callbacks, so they all run
		// before GetClassDevs destroys it.
		GetClassDevs(theFlags, TheInterfaceClass, null, TheH =>
		{
			EnumDeviceInfo(TheH, (TheH2, DevInfo) =>
			{
				DeviceInfo deviceInfo = new()
				{
					DeviceInst = DevInfo.DevInst,
				};

				DeviceRegistryInfo registryInfo = new()
				{
					HardwareIDs = GetDeviceRegistryProperty(TheH2, DevInfo, Setupapi.SPDRP.HARDWAREID).Values,
					DeviceDescription = GetDeviceRegistryProperty(TheH2, DevInfo, Setupapi.SPDRP.DEVICEDESC).Value
				};

				deviceInfo.RegistryInfo = registryInfo;

				// Only interfaces of the requested class that belong to this device are added,
				// each with its path resolved while the set is still open.
				EnumDeviceInterfaces(TheH2, TheInterfaceClass, DevInfo, (TheH3, DevInt) =>
				{
					var deviceInterfaceDetail = GetDeviceInterfaceDetail(TheH2, DevInt);

					DeviceInterfaceInfo deviceInterfaceInfo = new()
					{
						InterfaceClass = DevInt.InterfaceClassGuid,
						DevicePath = deviceInterfaceDetail.Data.DevicePath,
					};

					deviceInfo.DeviceInterfaces.Add(deviceInterfaceInfo);
				});

				list.Add(deviceInfo);
			});
		});

		return list;
	}

	/// <summary>
	/// Every device is visited with no early exit. If several devices share devInst, the last match
	/// wins, and null is returned when none match.
	/// </summary>
	public static DeviceInfo? GetDeviceInfo(uint devInst, Guid TheInterfaceClass)
	{
		DeviceInfo? result = null;

		var theFlags = Setupapi.DIGCF.PRESENT;
		theFlags |= Setupapi.DIGCF.DEVICEINTERFACE;

		GetClassDevs(theFlags, TheInterfaceClass, null, TheH =>
		{
			EnumDeviceInfo(TheH, (TheH2, DevInfo) =>
			{
				// ReSharper disable once InconsistentNaming
				if (DevInfo.DevInst == devInst)
				{
					var deviceInfo = new DeviceInfo()
					{
						DeviceInst = DevInfo.DevInst,
					};

					var registryInfo = new DeviceRegistryInfo
					{
						HardwareIDs = GetDeviceRegistryProperty(TheH2, DevInfo, Setupapi.SPDRP.HARDWAREID).Values,
						DeviceDescription = GetDeviceRegistryProperty(TheH2, DevInfo, Setupapi.SPDRP.DEVICEDESC).Value
					};

					deviceInfo.RegistryInfo = registryInfo;

					EnumDeviceInterfaces(TheH2, TheInterfaceClass, DevInfo, (TheH3, DevInt) =>
					{
						var deviceInterfaceInfo = new DeviceInterfaceInfo
						{
							InterfaceClass = DevInt.InterfaceClassGuid
						};

						deviceInterfaceInfo.DevicePath = GetDeviceInterfaceDetail(TheH2, DevInt).Data.DevicePath;

						deviceInfo.DeviceInterfaces.Add(deviceInterfaceInfo);
					});

					result = deviceInfo;
				}
			});
		});

		return result;
	}

	/// <summary>
	/// Each device's instance ID is fetched and compared with ordinal, case-insensitive equality. A
	/// device whose ID cannot be read is skipped, and the last match wins.
	/// </summary>
	public static DeviceInfo? GetDeviceInfoByInstanceId(string targetInstanceId, Guid theInterfaceClass)
	{
		DeviceInfo? result = null;

		var theFlags = Setupapi.DIGCF.PRESENT | Setupapi.DIGCF.DEVICEINTERFACE;

		GetClassDevs(theFlags, theInterfaceClass, null, hDevInfo =>
		{
			EnumDeviceInfo(hDevInfo, (hDevInfoInside, devInfoData) =>
			{
				var instanceId = GetDeviceInstanceId(hDevInfoInside, devInfoData);
				if (instanceId is not null && 
				    string.Equals(instanceId, targetInstanceId, StringComparison.OrdinalIgnoreCase))
				{
					var deviceInfo = new DeviceInfo
					{
						DeviceInst = devInfoData.DevInst,
						RegistryInfo = new()
						{
							HardwareIDs = GetDeviceRegistryProperty(hDevInfoInside, devInfoData, Setupapi.SPDRP.HARDWAREID).Values,
							DeviceDescription = GetDeviceRegistryProperty(hDevInfoInside, devInfoData, Setupapi.SPDRP.DEVICEDESC).Value
						}
					};

					EnumDeviceInterfaces(hDevInfoInside, theInterfaceClass, devInfoData, (hDevInfoInt, devInt) =>
					{
						var deviceInterfaceInfo = new DeviceInterfaceInfo
						{
							InterfaceClass = devInt.InterfaceClassGuid,
							DevicePath = GetDeviceInterfaceDetail(hDevInfoInside, devInt).Data.DevicePath
						};

						deviceInfo.DeviceInterfaces.Add(deviceInterfaceInfo);
					});

					result = deviceInfo;
				}
			});
		});

		return result;
	}

	/// <summary>
	/// Returns null instead of throwing when the ID cannot be read, unlike the other helpers here.
	/// </summary>
	public static string? GetDeviceInstanceId(nint hDevInfo, Setupapi.SP_DEVINFO_DATA devInfoData)
	{
		uint requiredSize = 0;
		// This sizing call's own result is ignored. Only the returned requiredSize matters.
		Setupapi.SetupDiGetDeviceInstanceId(hDevInfo, ref devInfoData, null, 0, out requiredSize);

		if (requiredSize == 0)
		{
			return null;
		}

		// The builder's capacity is requiredSize characters, which matches the size passed to the
		// second call.
		var instanceIdBuilder = new StringBuilder((int)requiredSize);

		if (Setupapi.SetupDiGetDeviceInstanceId(hDevInfo, ref devInfoData, instanceIdBuilder, requiredSize, out _))
		{
			return instanceIdBuilder.ToString();
		}

		return null;
	}

	/// <summary>
	/// The serialized layout is, in order: an int version, an int total byte length, an int count,
	/// that many length-prefixed strings, and the description string. FromNative relies on the
	/// length sitting at byte offset 4.
	/// </summary>
	[Serializable]
	public class DeviceRegistryInfo : Interfaces.IToNative, Interfaces.IFromNative
	{
		public List<String>? HardwareIDs;

		public string? DeviceDescription;

		private static readonly int Version = 1;

		public void ToNative(IntPtr ThePtr)
		{
			byte[] data = Serialize();

			Util.Memory.Ptr.Copy(data, ThePtr, data.Length);
		}

		public int ToSizeOf()
		{
			return Serialize().Length;
		}

		/// <summary>
		/// Each ToSizeOf and ToNative call serializes again, so a buffer sized by ToSizeOf matches
		/// the bytes ToNative writes only if the fields do not change between the two calls.
		/// </summary>
		private byte[] Serialize()
		{
			using var stream = new MemoryStream();
			using var writer = new BinaryWriter(stream);

			writer.Write(Version);
			writer.Write(0); // will be total length of data set, only valid after flush

			// A null list is written as count 0. Deserialize then gives an empty list, not null.
			if (HardwareIDs is not null) // exists
			{
				writer.Write(HardwareIDs.Count);         // count
				foreach (string id in HardwareIDs)       // data
				{
					writer.Write(id);
				}
			}
			else // exists
			{
				writer.Write(0); // count 0
			}

			writer.Write(DeviceDescription);

			writer.Flush();

			// The length is taken after the flush, so it counts every byte including the 8-byte
			// header.
			long len = stream.Length;

			// first number in the stream is the version
			// second number is the length of the stream buffer
			writer.Seek(4, SeekOrigin.Begin);
			writer.Write((int)len);
			writer.Flush();

			return stream.ToArray();
		}

		/// <summary>
		/// Reads the version and length from the native header first, then copies exactly that many
		/// bytes and parses them. Deserialize checks the version a second time.
		/// </summary>
		public void FromNative(IntPtr ThePtr)
		{
			int version = Marshal.ReadInt32(ThePtr);

			if (version != Version)
			{
				throw new Exception("Incorrect version.");
			}

			int len = Marshal.ReadInt32(ThePtr, 4);

			byte[] data = new byte[len];
			Util.Memory.Ptr.Copy(ThePtr, data, len);

			DeviceRegistryInfo info = Deserialize(data);

			HardwareIDs = info.HardwareIDs;
			DeviceDescription = info.DeviceDescription;
		}

		public int FromSizeOf()
		{
			return 0;
		}

		private DeviceRegistryInfo Deserialize(byte[] TheBytes)
		{
			var deviceRegistryInfo = new DeviceRegistryInfo();

			var stream = new MemoryStream(TheBytes);

			using (var reader = new BinaryReader(stream))
			{
				int version = reader.ReadInt32();
				if (version != Version)
				{
					throw new Exception("Incorrect version.");
				}

				reader.ReadInt32(); // total length

				// For example, a count of 2 reads two strings, and the next string read is the
				// description.
				int count = reader.ReadInt32();
				deviceRegistryInfo.HardwareIDs = new(count);
				for (int i = 0; i < count; ++i)
				{
					deviceRegistryInfo.HardwareIDs.Add(reader.ReadString());
				}

				deviceRegistryInfo.DeviceDescription = reader.ReadString();
			}

			return deviceRegistryInfo;
		}
	}
	
	/// <summary>
	/// The constructor creates DeviceInterfaces so callers can Add to it right away. RegistryInfo
	/// stays null until it is assigned.
	/// </summary>
	public class DeviceInfo
	{
		public uint DeviceInst;

		public List<DeviceInterfaceInfo> DeviceInterfaces;

		public DeviceRegistryInfo RegistryInfo;

		public DeviceInfo()
		{
			DeviceInterfaces = new List<DeviceInterfaceInfo>();
		}
	}

	/// <summary>
	/// Holds the parsed detail header together with the device data returned by the same detail
	/// call.
	/// </summary>
	private struct DeviceInterfaceDetails
	{
		public Setupapi.SP_DEVICE_INTERFACE_DETAIL_DATA_W Data;
		public Setupapi.SP_DEVINFO_DATA DeviceInfo;
	}

	public struct DeviceInterfaceInfo
	{
		public Guid InterfaceClass;
		public string DevicePath;
	}
}
