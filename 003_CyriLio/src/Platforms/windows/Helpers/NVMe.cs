/*
 * Reads NVMe Identify Controller data and log pages on Windows by sending
 * IOCTL_STORAGE_QUERY_PROPERTY with a protocol-specific query. Each method builds a single zeroed
 * byte array, pins it, and uses it as both the input and the output buffer. The array holds a
 * STORAGE_PROPERTY_QUERY header, then STORAGE_PROTOCOL_SPECIFIC_DATA, then 4096 bytes of room.
 * After the call, the same bytes are read back as a STORAGE_PROTOCOL_DATA_DESCRIPTOR and checked.
 * The result is a ReadOnlyMemory slice over that array, so no copy is made.
 */
using System.ComponentModel;
using CyriLio.Helpers;
using Microsoft.Win32.SafeHandles;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.windows.Helpers;

/// <summary>
/// Provides helper methods for obtaining NVMe Identify Controller data and log pages.
/// </summary>
[SupportedOSPlatform("windows")]
public static class NVMe
{
	/// <summary>
	/// cntlid goes into ProtocolDataRequestSubValue, and the query targets the adapter property
	/// rather than the device property.
	/// </summary>
	public static unsafe ReadOnlyMemory<byte> GetIdentifyController(string devicePath, ushort cntlid = 0)
	{
		// The protocol-specific block starts where AdditionalParameters begins, so the header's
		// one-byte placeholder is overwritten when the block is written at pIn + offset.
		int offset = (int)Marshal.OffsetOf<Winioctl.STORAGE_PROPERTY_QUERY>(nameof(Winioctl.STORAGE_PROPERTY_QUERY.AdditionalParameters));
		// Example: if the header offset is 8 and the specific-data struct is 40 bytes, the buffer
		// is 8 + 40 + 4096 = 4144 bytes.
		int inputSize = offset + Marshal.SizeOf<Winioctl.STORAGE_PROTOCOL_SPECIFIC_DATA>() + 4096;
		byte[] inputBuf = new byte[inputSize];
		inputBuf.AsSpan().Clear();

		fixed (byte* p = inputBuf)
		{
			IntPtr pIn = (IntPtr)p;        // base of the whole buffer

			// 1) Build the query header (starts at pIn)
			var query = new Winioctl.STORAGE_PROPERTY_QUERY
			{
				PropertyId = Winioctl.STORAGE_PROPERTY_ID.StorageAdapterProtocolSpecificProperty,
				QueryType = Winioctl.STORAGE_QUERY_TYPE.PropertyStandardQuery,
				AdditionalParameters = new byte[1],
			};
			Marshal.StructureToPtr(query, pIn, false);

			// 2) Build the NVMe SpecificData for Identify Controller (at pIn + offset)
			var specific = new Winioctl.STORAGE_PROTOCOL_SPECIFIC_DATA
			{
				ProtocolType = Winioctl.STORAGE_PROTOCOL_TYPE.ProtocolTypeNvme,
				DataType = Winioctl.STORAGE_PROTOCOL_NVME_DATA_TYPE.NVMeDataTypeIdentify,
				ProtocolDataRequestValue = 1u,        // CNS = 0x01 (controller)
				ProtocolDataRequestSubValue = cntlid,
				ProtocolDataOffset = (uint)Marshal.SizeOf<Winioctl.STORAGE_PROTOCOL_SPECIFIC_DATA>(),
				ProtocolDataLength = 4096u,
			};
			IntPtr pSpecific = pIn + offset;
			Marshal.StructureToPtr(specific, pSpecific, false);

			// 3) Kickoff the IOCTL
			using SafeFileHandle hDevice = Handles.OpenDeviceHandle(devicePath);

			// outBytes starts as the output capacity. Because input and output share pIn, the
			// request is overwritten by the response, and the checks below treat the value after
			// the call as the returned byte count.
			int outBytes = inputSize;

			// Note the BufferSize must be the full STORAGE_PROPERTY_QUERY size
			Devices.DeviceIoControl(
				hDevice,
				Winioctl.IOCTL_STORAGE_QUERY_PROPERTY,
				pIn,
				inputSize,
				pIn,
				ref outBytes);

			// basic sanity checks
			if (outBytes < Marshal.SizeOf<Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR>())
				throw new Win32Exception(1117, "Returned buffer shorter than descriptor header.");

			// A negative count or one past the buffer would make the later bounds checks and the
			// slice meaningless.
			if (outBytes < 0 || outBytes > inputSize)
				throw new Win32Exception(1117, "Invalid returned length.");

			// read what we got back
			var desc = Marshal.PtrToStructure<Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR>(pIn);

			int headerSize = Marshal.SizeOf<Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR>();
			// Version and Size must both equal the descriptor's own marshalled size, which catches
			// a mismatch between this struct layout and what the driver wrote.
			if (desc.Version != (uint)headerSize
			 || desc.Size != (uint)headerSize)
				throw new Win32Exception(1117, "Data descriptor header not valid.");

			var spec = desc.ProtocolSpecificData;
			if (spec.ProtocolType != Winioctl.STORAGE_PROTOCOL_TYPE.ProtocolTypeNvme
			 || spec.DataType != Winioctl.STORAGE_PROTOCOL_NVME_DATA_TYPE.NVMeDataTypeIdentify)
				throw new Win32Exception(1117, "Unexpected protocol/data type in response.");

			// ProtocolDataOffset is counted from the start of ProtocolSpecificData, not from the
			// buffer start, and it must be a multiple of 4.
			if ((spec.ProtocolDataOffset & 3u) != 0)
				throw new Win32Exception(1117, "ProtocolDataOffset not DWORD-aligned.");

			if (spec.ProtocolDataLength == 0)
				throw new Win32Exception(1117, "No protocol data returned.");

			// The comparisons are unsigned. Because each term is first checked to be at most
			// outBytes, the sum stays below twice outBytes and cannot wrap.
			if (spec.ProtocolDataOffset > (uint)outBytes ||
				spec.ProtocolDataLength > (uint)outBytes ||
				spec.ProtocolDataOffset + spec.ProtocolDataLength > (uint)outBytes)
				throw new Win32Exception(1117, "ProtocolData out of bounds.");

			// copy out the Identify structure
			int protocolDataOffset = (int)Marshal.OffsetOf<Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR>(nameof(Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR.ProtocolSpecificData));
			// Example: if ProtocolSpecificData sits at byte 8 of the descriptor and
			// ProtocolDataOffset is 40, the data starts at byte 48 of inputBuf and runs for
			// ProtocolDataLength bytes.
			int copyOffset = protocolDataOffset + (int)spec.ProtocolDataOffset;
			int count = (int)spec.ProtocolDataLength;

			// The slice keeps inputBuf alive after the fixed block ends, so the returned memory
			// stays valid while the caller holds it; the device handle is closed on leaving this
			// scope.
			return new ReadOnlyMemory<byte>(inputBuf, copyOffset, count);
		}
	}

	/// <summary>
	/// Uses the same layout and checks as GetIdentifyController but queries the device property for
	/// the log page whose id is logPage, with sub-value 0. The 4096-byte data area means a larger
	/// page cannot be returned whole.
	/// </summary>
	public static unsafe ReadOnlyMemory<byte> GetLog(string devicePath, universal.Helpers.NVMe.NVME_LOG_PAGE logPage)
	{
		int offset = (int)Marshal.OffsetOf<Winioctl.STORAGE_PROPERTY_QUERY>(nameof(Winioctl.STORAGE_PROPERTY_QUERY.AdditionalParameters));
		int inputSize = offset + Marshal.SizeOf<Winioctl.STORAGE_PROTOCOL_SPECIFIC_DATA>() + 4096;
		byte[] inputBuf = new byte[inputSize];
		inputBuf.AsSpan().Clear();

		fixed (byte* p = inputBuf)
		{
			IntPtr pIn = (IntPtr)p;        // base of the whole buffer

			// 1) Build the query header (starts at pIn)
			var query = new Winioctl.STORAGE_PROPERTY_QUERY
			{
				PropertyId = Winioctl.STORAGE_PROPERTY_ID.StorageDeviceProtocolSpecificProperty,
				QueryType = Winioctl.STORAGE_QUERY_TYPE.PropertyStandardQuery,
				AdditionalParameters = new byte[1],
			};
			Marshal.StructureToPtr(query, pIn, false);

			// 2) Build the NVMe SpecificData for the log page (at pIn + offset)
			var specific = new Winioctl.STORAGE_PROTOCOL_SPECIFIC_DATA
			{
				ProtocolType = Winioctl.STORAGE_PROTOCOL_TYPE.ProtocolTypeNvme,
				DataType = Winioctl.STORAGE_PROTOCOL_NVME_DATA_TYPE.NVMeDataTypeLogPage,
				ProtocolDataRequestValue = (uint)logPage,
				ProtocolDataRequestSubValue = 0,
				ProtocolDataOffset = (uint)Marshal.SizeOf<Winioctl.STORAGE_PROTOCOL_SPECIFIC_DATA>(),
				ProtocolDataLength = 4096u,
			};
			IntPtr pSpecific = pIn + offset;
			Marshal.StructureToPtr(specific, pSpecific, false);

			// 3) Kickoff the IOCTL
			using SafeFileHandle hDevice = Handles.OpenDeviceHandle(devicePath);

			int outBytes = inputSize;

			// Note the BufferSize must be the full STORAGE_PROPERTY_QUERY size
			Devices.DeviceIoControl(
				hDevice,
				Winioctl.IOCTL_STORAGE_QUERY_PROPERTY,
				pIn,
				inputSize,
				pIn,
				ref outBytes);

			// basic sanity checks
			if (outBytes < Marshal.SizeOf<Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR>())
				throw new Win32Exception(1117, "Returned buffer shorter than descriptor header.");

			if (outBytes < 0 || outBytes > inputSize)
				throw new Win32Exception(1117, "Invalid returned length.");

			// read what we got back
			var desc = Marshal.PtrToStructure<Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR>(pIn);

			int headerSize = Marshal.SizeOf<Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR>();
			if (desc.Version != (uint)headerSize
				 || desc.Size != (uint)headerSize)
				throw new Win32Exception(1117, "Data descriptor header not valid.");

			var spec = desc.ProtocolSpecificData;
			if (spec.ProtocolType != Winioctl.STORAGE_PROTOCOL_TYPE.ProtocolTypeNvme
				 || spec.DataType != Winioctl.STORAGE_PROTOCOL_NVME_DATA_TYPE.NVMeDataTypeLogPage)
				throw new Win32Exception(1117, "Unexpected protocol/data type in response.");

			if ((spec.ProtocolDataOffset & 3u) != 0)
				throw new Win32Exception(1117, "ProtocolDataOffset not DWORD-aligned.");

			if (spec.ProtocolDataLength == 0)
				throw new Win32Exception(1117, "No protocol data returned.");

			if (spec.ProtocolDataOffset > (uint)outBytes ||
				spec.ProtocolDataLength > (uint)outBytes ||
				spec.ProtocolDataOffset + spec.ProtocolDataLength > (uint)outBytes)
				throw new Win32Exception(1117, "ProtocolData out of bounds.");

			// copy out the log page
			int protocolDataOffset = (int)Marshal.OffsetOf<Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR>(nameof(Winioctl.STORAGE_PROTOCOL_DATA_DESCRIPTOR.ProtocolSpecificData));
			int copyOffset = protocolDataOffset + (int)spec.ProtocolDataOffset;
			int count = (int)spec.ProtocolDataLength;

			return new ReadOnlyMemory<byte>(inputBuf, copyOffset, count);
		}
	}
}
