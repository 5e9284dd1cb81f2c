/*
 * Decodes the 512-byte ATA IDENTIFY DEVICE block into typed fields, and moves raw byte ranges
 * between managed arrays and native memory. ACS_IDENTIFY_DEVICE.FromNative first copies the block
 * into Data. It then reads each field at a fixed word index, through Word (which turns an index
 * into a byte offset) and the Ptr helpers, inside one Ptr.SwapWordBytesScope held until the method
 * returns. Raw words become enums either by direct casts or by the static To... helpers, which
 * mask bits or map value bands onto ordinal members. FromBytes pins a managed array and feeds it
 * to the same path, while DATA implements IFromNative and IToNative for a buffer slice given by
 * BufferOffset and LengthToTransmit.
 */
#pragma warning disable IDE0300

using System;
using System.Buffers.Binary;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;

using CyriLio.Interfaces;
using CyriLio.Util.Memory;

using BelviRo.Extensions;

namespace CyriLio.Acs;

/// <summary>
///     A <see langword="class"/> for wrapping a C-style structure for the Microsoft Windows Operating System native API.
/// </summary>
public class Native
{
	#region IoControlCode, Command, Features, and ReturnCode Enums

	/// <summary>
	/// Each member's value is the opcode byte itself, not an ordinal, so casting a member to byte
	/// yields the code to send; SetFeatures takes its subcommand from FEATURES below.
	/// </summary>
	public enum ATA_COMMANDS : byte
	{
		ReadSectors = 0x20,

		ReadSectorsNoRetry = 0x21,

		ReadLong = 0x22,

		ReadLongNoRetries = 0x23,

		ReadSectorsExt = 0x24,

		ReadDmaExt = 0x25,

		ReadMultipleExt = 0x29,

		ReadStreamDmaExt = 0x2A,

		ReadStreamExt = 0x2B,

		WriteSectors = 0x30,

		WriteLong = 0x32,

		WriteLongNoRetries = 0x33,

		WriteSectorsExt = 0x34,

		WriteDmaExt = 0x35,

		WriteMultipleExt = 0x39,

		WriteStreamDmaExt = 0x3A,

		WriteStreamExt = 0x3B,

		WriteDmaFuaExt = 0x3D,

		ReadVerifySectors = 0x40,

		ReadVerifySectorsExt = 0x42,

		WriteUncorrectableExt = 0x45,

		ReadFpdmaQueued = 0x60,

		WriteFpdmaQueued = 0x61,

		ReadMultiple = 0xC4,

		WriteMultiple = 0xC5,

		ReadDma = 0xC8,

		WriteDma = 0xCA,

		WriteMultipleFuaExt = 0xCE,

		StandbyImmediate = 0xE0,

		IdleImmediate = 0xE1,

		Standby = 0xE2,

		Idle = 0xE3,

		CheckPowerMode = 0xE5,

		SetFeatures = 0xEF,
	}

	/// <summary>
	/// Subcommand bytes for SetFeatures. Some enable/disable pairs differ only in bit 7
	/// (EnableWriteCache 0x02 and DisableWriteCache 0x82), but others do not (EnableReadLookAhead
	/// 0xAA and DisableReadLookAhead 0x55). Each direction must be looked up, not derived by
	/// flipping a bit.
	/// </summary>
	public enum FEATURES : byte
	{
		EnableWriteCache = 0x02,

		SetTransferMode = 0x03,

		EnableAutomaticDefectManagement = 0x04,

		EnableAdvancedPowerManagement = 0x05,

		DisableRetry = 0x33,

		EnableAutomaticAcousticManagement = 0x42,

		SetReadWriteLongVendorLength = 0x44,

		SetCacheSegments = 0x54,

		DisableReadLookAhead = 0x55,

		DisableRevertingToPowerOnDefaults = 0x66,

		DisableECC = 0x77,

		DisableWriteCache = 0x82,

		DisableAutomaticDefectManagement = 0x84,

		DisableAdvancedPowerManagement = 0x85,

		EnableECC = 0x88,

		EnableRetries = 0x99,

		SetDeviceMaximumAverageCurrent = 0x9A,

		EnableReadLookAhead = 0xAA,

		SetMaximumPrefetch = 0xAB,

		ResetReadWriteLongVendorLength = 0xBB,

		DisableAutomaticAcousticManagement = 0xC2,

		EnableRevertingToPowerOnDefaults = 0xCC,
	}

	#endregion

	#region Commands

	/// <summary>
	/// These are static readonly fields rather than const, so they cannot serve as switch case
	/// labels or attribute arguments.
	/// </summary>
	public static readonly byte IDE_ATAPI_IDENTIFY = 0xA1;

	public static readonly byte IDE_ATA_IDENTIFY = 0xEC;

	public static readonly int DFP_RECEIVE_DRIVE_DATA = 0x0007C088;

	#endregion

	#region Structs

	/// <summary>
	///     An abstraction of the <see langword="struct"/> 
	///     <see href="https://learn.microsoft.com/en-ca/windows/win32/api/winioctl/ns-winioctl-data">
	///         DATA
	///     </see>.
	///     This provides a simpler API for managed code.
	/// </summary>
	public struct DATA : IFromNative, IToNative
	{
		/// <summary>
		/// Byte count moved in either direction; FromNative and ToNative both throw
		/// ArgumentOutOfRangeException when it is negative.
		/// </summary>
		public int LengthToTransmit;

		/// <summary>
		/// May be null: FromNative then allocates it, and ToNative writes nothing.
		/// </summary>
		public byte[] Buffer;

		/// <summary>
		/// Index in Buffer where the transferred span starts; bytes before it are neither read by
		/// ToNative nor overwritten by FromNative.
		/// </summary>
		public int BufferOffset;

		/// <inheritdoc/>
		public void FromNative(IntPtr src)
		{
			// Both fields are validated before any size is computed, so the checked sum below only
			// ever sees non-negative operands.
			if (LengthToTransmit < 0)
			{
				throw new ArgumentOutOfRangeException(nameof(LengthToTransmit));
			}
			if (BufferOffset < 0)
			{
				throw new ArgumentOutOfRangeException(nameof(BufferOffset));
			}

			// The required Buffer length. checked turns an int overflow, such as BufferOffset
			// int.MaxValue plus a length of 1, into an OverflowException instead of a negative
			// size.
			int i = checked(BufferOffset + LengthToTransmit);
			// Array.Resize allocates when Buffer is null and otherwise grows it while keeping its
			// existing bytes, so data before BufferOffset survives. A Buffer that is already long
			// enough is reused as is and never shrunk.
			if (Buffer == null || Buffer.Length < i)
			{
				Array.Resize(ref Buffer, i);
			}
			// Copies exactly LengthToTransmit bytes, so src must point to at least that many
			// readable bytes; Marshal.Copy cannot check unmanaged memory.
			Marshal.Copy(source: src, destination: Buffer,
					startIndex: BufferOffset, length: LengthToTransmit);
		}

		/// <inheritdoc/>
		public int FromSizeOf() { return LengthToTransmit; }

		/// <inheritdoc/>
		public void ToNative(IntPtr dst)
		{
			if (LengthToTransmit < 0)
			{
				throw new ArgumentOutOfRangeException(nameof(LengthToTransmit));
			}
			if (BufferOffset < 0)
			{
				throw new ArgumentOutOfRangeException(nameof(BufferOffset));
			}

			// A null Buffer writes nothing to dst, which matches ToSizeOf returning 0 in that
			// case.
			if (Buffer == null) { return; }
			else
			{
				// Bytes available after the offset, floored at 0 when BufferOffset lies past the
				// end; for example, length 10 with offset 12 gives 0.
				int i = Math.Max(0, Buffer.Length - BufferOffset);
				// The copy is clipped to what Buffer holds. Length 10, offset 4 and
				// LengthToTransmit 8 give i = 6 and j = 6, so only six bytes reach dst.
				int j = Math.Min(LengthToTransmit, i);
				if (j > 0)
				{
					Marshal.Copy(source: Buffer, startIndex: BufferOffset, destination: dst, length: j);
				}
			}
		}

		/// <inheritdoc/>
		public int ToSizeOf()
		{
			if (Buffer == null) { return 0; }
			else
			{
				// Mirrors the clipping in ToNative, so a caller sizing native memory from this
				// value gets room for exactly the bytes ToNative writes.
				int i = Math.Max(0, Buffer.Length - BufferOffset);
				return Math.Min(LengthToTransmit, i);
			}
		}
	}

	/// <summary>
	///     A <see langword="struct"/> that resembles the form of a World-Wide Name as represented by bytes.
	/// </summary>
	public struct WorldWideNameStruct
	{
		/// <summary>
		/// The top four bits of the first byte, so the range is 0 to 15.
		/// </summary>
		public byte Authority;

		/// <summary>
		/// A 24-bit value built from the low nibble of byte 0, bytes 1 and 2, and the high nibble
		/// of byte 3; the upper 8 bits of the uint stay zero.
		/// </summary>
		public UInt32 OrganizationUniqueIdentifier;

		/// <summary>
		/// A 36-bit value built from the low nibble of byte 3 and bytes 4 to 7, which is why it
		/// needs a ulong.
		/// </summary>
		public UInt64 VendorUniqueIdentifier;

		/// <summary>
		/// All eight bytes read big-endian: the authority, OUI and vendor fields concatenated in
		/// that order.
		/// </summary>
		public UInt64 Value;

		/// <summary>
		/// Throws ArgumentException unless exactly 8 bytes are given; a null array fails on the
		/// Length check. Example: bytes 50 01 23 45 67 89 AB CD give Authority 0x5, OUI 0x001234,
		/// vendor 0x56789ABCD and Value 0x500123456789ABCD.
		/// </summary>
		public static WorldWideNameStruct FromBytes(byte[] bytes)
		{
			if (!(bytes.Length == 8))
			{
				throw new ArgumentException(paramName: nameof(bytes),
						message: "Input array must be 8 bytes long.");
			}

			WorldWideNameStruct result = new()
			{
				// The first byte, which contains the authority (top 4 bits) and the high 4 bits of the organization unique identifier
				Authority = (byte)(bytes[0] >> 4),
				OrganizationUniqueIdentifier = (((uint)(bytes[0] & 0xF)) << 20) |
						(((uint)bytes[1]) << 12) | (((uint)bytes[2]) << 4) | (((uint)bytes[3]) >> 4),
				VendorUniqueIdentifier = (((ulong)(bytes[3] & 0xF)) << 32) | (((ulong)bytes[4]) << 24) |
						(((ulong)bytes[5]) << 16) | (((ulong)bytes[6]) << 8) | bytes[7],

				// The value of the whole 64-bit number
				Value = BinaryPrimitives.ReadUInt64BigEndian(bytes),
			};
			return result;
		}

		public override string ToString()
		{
			// Hex is printed without a minimum width, so leading zeros are dropped; an OUI of
			// 0x001234 shows as 0x1234.
			return $"0x{Value:X} (Authority=0x{Authority:X}, OUI=0x{OrganizationUniqueIdentifier:X}, Vendor=0x{VendorUniqueIdentifier:X})";
		}
	}

	/// <summary>
	/// Size = 512 matches one identify block, but FromNative fills the fields by reading fixed word
	/// offsets, not by marshalling this layout.
	/// </summary>
	[StructLayout(layoutKind: LayoutKind.Sequential, Size = 512)]
	public struct ACS_IDENTIFY_DEVICE : IFromNative
	{
		public ushort LogicalCylinders;

		public SpecificConfiguration SpecificConfig;

		public ushort LogicalHeads;

		public ushort LogicalSectorsPerTrack;

		/// <summary>
		/// Twenty bytes from words 10 to 19, passed through Str.TrimNonPrintableAscii.
		/// </summary>
		public string SerialNumber;

		public ushort ReadWriteLongVendorByteCount;

		public string Firmware;

		public string Model;

		public byte MultipleCount;

		public CapabilityFlags1 Capabilities1;

		public LongPhysicalSectorAlignmentErrorReportingSettingValues LongPhysicalSectorAlignmentErrorReportingSetting;

		public CapabilityFlags2 Capabilities2;

		public FieldValidityFlags FieldValidity;

		public byte FreeFallControlSensitivity;

		public SanitizeSupportFlags SanitizeSupport;

		public TrustedComputingOptions TrustedComputing;

		/// <summary>
		/// Words 60 and 61 read as one 32-bit count.
		/// </summary>
		public uint MaximumLogicalSectors;

		public MultiwordDmaModes MultiwordDma;

		public PioModesSupported PioModesSupported;

		public ushort MinMultiwordDmaCycleTimeNs;

		public ushort RecMultiwordDmaCycleTimeNs;

		public ushort MinPioCycleTimeNs;

		public ushort MinPioIordyCycleTimeNs;

		public AdditionalSupportedFlags AdditionalSupported;

		/// <summary>
		/// Range 1 to 32: the low five bits of word 75, plus one.
		/// </summary>
		public byte QueueDepth;

		/// <summary>
		/// True only when word 76 is neither 0 nor 0xFFFF and its bit 0 is clear. It gates the
		/// decoding of words 77 to 79.
		/// </summary>
		public bool SataCapabilitiesKnown;

		public SataCapabilityFlags SataCapabilities;

		/// <summary>
		/// Word 77 with its low nibble masked off. It is assigned only when SataCapabilitiesKnown
		/// is true and word 77 is nonzero; otherwise it keeps whatever value the struct held
		/// before.
		/// </summary>
		public SataCapability2Flags SataCapabilities2;

		public SataNegotiatedSignalingSpeeds SataNegotiatedSignalingSpeed;

		public SataFeatureFlags SataFeaturesSupported;

		/// <summary>
		/// Read from word 79 only when the SATA words are known and word 78 is also nonzero.
		/// </summary>
		public SataFeatureFlagsEnabled SataFeaturesEnabled;

		public MajorVersions MajorVersion;

		public ushort MinorVersion;

		public CommandSets1 CommandSetSupported1;

		public CommandSetsSupported2 CommandSetSupported2;

		public CommandSets3 CommandSetSupported3;

		public CommandSets1 CommandSetEnabled1;

		public CommandSetsEnabled2 CommandSetEnabled2;

		public CommandSets3 CommandSetEnabled3;

		public UltraDmaModes UltraDma;

		public ushort SecurityEraseTimeMinutes;

		public ushort EnhancedSecurityEraseTimeMinutes;

		/// <summary>
		/// Raw word 91, kept next to the AdvancedPowerManagement level derived from it.
		/// </summary>
		public ushort AdvancedPowerManagementValue;

		public AdvancedPowerManagementLevels AdvancedPowerManagement;

		public ushort MasterPasswordIdentifierValue;

		public ushort HardwareResetResultWord;

		public AutomaticAcousticManagementLevels VendorRecommendedAcousticManagement;

		public byte VendorRecommendedAcousticManagementValue;

		public AutomaticAcousticManagementLevels CurrentAcousticManagement;

		public byte CurrentAcousticManagementValue;

		public ushort StreamMinimumRequestSize;

		public ushort StreamingTransferTimeDma;

		public ushort StreamingAccessLatencyDmaPio;

		public uint StreamingPerformanceGranularityUs;

		/// <summary>
		/// Words 100 to 103 read as one ulong.
		/// </summary>
		public ulong NumberOfUserAddressableSectors;

		public ushort StreamingTransferTimePio;

		public ushort Maximum512ByteBlocksPerDataSetManagement;

		/// <summary>
		/// A power of two from 1 to 32768, derived from the low nibble of word 106.
		/// </summary>
		public int LogicalSectorsPerPhysicalSector;

		public LogicalSectorsPerPhysicalSectorFlags LogicalSectorsPerPhysicalSectorFlags;

		public ushort InterSeekDelayForStandardAcousticTestingUs;

		public WorldWideNameStruct WorldWideName;

		public uint WordsPerLogicalSector;

		public CommandSets4 CommandSetSupported4;

		public CommandSets4 CommandSetEnabled4;

		public SecurityStatusFlags SecurityStatus;

		public DeviceNominalFormFactors DeviceNominalFormFactor;

		public DataSetManagementSupport DataSetManagement;

		public string AdditionalProductIdentifier;

		public string CurrentMediaSerialNumber;

		public SctCommandTransportFlags SctCommandTransport;

		public ushort AlignmentOfLogicalBlocksWithinLargerPhysicalBlocksValue;

		public AlignmentOfLogicalBlocksWithinPhysicalBlocksFlags AlignmentOfLogicalBlocksWithinLargerPhysicalBlocks;

		public uint WriteReadVerifySectorCountMode3;

		public uint VerifySectorCountMode2;

		public NvCacheCapabilitiesFlags NvCacheCapabilities;

		public byte NvCachePowerModeFeatureVersion;

		public byte NvCacheFeatureVersion;

		public uint NvCacheSizeInLogicalBlocks;

		public NominalMediaRotationRateFlags NominalRotationRate;

		/// <summary>
		/// Written only when word 217 falls in 0x0401 to 0xFFFE; otherwise it keeps its previous
		/// value.
		/// </summary>
		public ushort NominalRotationRateValue;

		public byte NvCacheEstimatedTimeToSpinUpS;

		public byte WriteReadVerifyFeatureCurrentMode;

		/// <summary>
		/// False for a word 222 of 0 or 0xFFFF, but the transport fields are decoded either way.
		/// </summary>
		public bool TransportKnown;

		public TransportMajorTypes TransportType;

		/// <summary>
		/// Only the detail field that matches TransportType is assigned; the other one keeps its
		/// previous value.
		/// </summary>
		public TransportMajorTypesSerialPcie TransportSerialPcie;

		public TransportMajorTypesParallel TransportParallel;

		public TransportMinorRevisions TransportMinorRevision;

		/// <summary>
		/// Clamped to 48 bits by FromNative.
		/// </summary>
		public ulong ExtendedUserAddressableSectors;

		public ushort MinimumBlocksPerDownloadMicrocodeCommand;

		public ushort MaximumBlocksPerDownloadMicrocodeCommand;

		/// <summary>
		/// Byte 511 of the block, read whether or not the signature byte is present.
		/// </summary>
		public byte ChecksumByte;

		/// <summary>
		/// Null until a block whose signature byte is 0xA5 is decoded. FromNative does not reset
		/// it, so a struct reused for a block without a signature keeps the earlier result.
		/// </summary>
		public bool? IsChecksumValid;

		/// <summary>
		/// True when all 256 words are zero; the other fields are still decoded from such a block.
		/// </summary>
		public bool IsAllZeros;

		/// <summary>
		/// Stopwatch ticks taken at the end of decoding. They compare only with other
		/// Stopwatch.GetTimestamp values and are not a wall-clock time.
		/// </summary>
		public long UpdatedTimeStamp;

		/// <summary>
		/// A copy of the 512 raw bytes, taken before any word is decoded, so it does not depend on
		/// the source memory after FromNative returns.
		/// </summary>
		public byte[] Data;

		/// <inheritdoc/>
		unsafe public void FromNative(IntPtr ptr)
		{
			// ptr must point to at least FromSizeOf() readable bytes; ToArray copies them into
			// Data.
			ReadOnlySpan<byte> span = new(ptr.ToPointer(), FromSizeOf());
			Data = span.ToArray();

			//would be much easier just to make the structure the right
			//layout from the start.

			using Ptr.SwapWordBytesScope _ = Ptr.SwapWordBytesScope.Create(true);

			// The loop stops at the first nonzero word, so a full scan of all 256 words happens
			// only for an all-zero block.
			IsAllZeros = true;
			for (int i = 0; i < 256; i++)
			{
				ushort word = Ptr.GetUShortAt(ptr, Word(i));
				if (word != 0)
				{
					IsAllZeros = false;
					break;
				}
			}

			// Word(i) turns a word index into a byte offset (Word(27) is 54), and every read below
			// addresses the block this way inside the scope opened above.
			LogicalCylinders = Ptr.GetUShortAt(ptr, Word(1));
			SpecificConfig = (SpecificConfiguration)Ptr.GetUShortAt(ptr, Word(2));
			LogicalHeads = Ptr.GetUShortAt(ptr, Word(3));
			LogicalSectorsPerTrack = Ptr.GetUShortAt(ptr, Word(6));
			// String lengths are in bytes, two characters per word: 20 for the serial, 8 for the
			// firmware from word 23, and 40 for the model from word 27.
			SerialNumber = Str.TrimNonPrintableAscii(
					Ptr.GetAsciiStringAt(ptr, Word(10), 20), true);

			ReadWriteLongVendorByteCount = Ptr.GetUShortAt(ptr, Word(22));
			Firmware = Str.TrimNonPrintableAscii(
					Ptr.GetAsciiStringAt(ptr, Word(23), 8), true);
			Model = Str.TrimNonPrintableAscii(
					Ptr.GetAsciiStringAt(ptr, Word(27), 40), true);

			// Only the single byte at offset 94 is read, not the full word 47.
			MultipleCount = Ptr.GetByteAt(ptr, Word(47));

			TrustedComputing = (TrustedComputingOptions)Ptr.GetUShortAt(ptr, Word(48));

			// The low two bits of word 49 become the setting. The same word is then cast whole to
			// Capabilities1, so those two bits also sit there without a named member.
			LongPhysicalSectorAlignmentErrorReportingSetting = (LongPhysicalSectorAlignmentErrorReportingSettingValues)
					(Ptr.GetUShortAt(ptr, Word(49)) & 0b00000000_00000011);

			Capabilities1 = (CapabilityFlags1)Ptr.GetUShortAt(ptr, Word(49));
			Capabilities2 = (CapabilityFlags2)Ptr.GetUShortAt(ptr, Word(50));

			// Only the low byte of word 53 becomes flags, because the byte at offset 107 carries
			// the free-fall sensitivity read next.
			FieldValidity = ToFieldValidityFlags(Ptr.GetUShortAt(ptr, Word(53)));

			//The free-fall control sensitivity field specifies the
			//current device sensitivity for responding to a
			//free-fall event
			FreeFallControlSensitivity = Ptr.GetByteAt(ptr, Word(53) + 1);

			// The mask keeps bits 10 to 15, so the Obsolete and Reserved members of
			// SanitizeSupportFlags are never set by this read.
			SanitizeSupport = (SanitizeSupportFlags)(
					Ptr.GetUShortAt(ptr, Word(59)) & 0b11111100_00000000);

			MaximumLogicalSectors = Ptr.GetUIntegerAt(ptr, Word(60));

			MultiwordDma = (MultiwordDmaModes)Ptr.GetUShortAt(ptr, Word(63));
			PioModesSupported = (PioModesSupported)Ptr.GetUShortAt(ptr, Word(64));
			MinMultiwordDmaCycleTimeNs = Ptr.GetUShortAt(ptr, Word(65));
			RecMultiwordDmaCycleTimeNs = Ptr.GetUShortAt(ptr, Word(66));
			MinPioCycleTimeNs = Ptr.GetUShortAt(ptr, Word(67));
			MinPioIordyCycleTimeNs = Ptr.GetUShortAt(ptr, Word(68));
			AdditionalSupported = (AdditionalSupportedFlags)Ptr.GetUShortAt(ptr, Word(69));

			//add 1 to get the actual queue depth.
			//the value stored in this field is the actual queue depth - 1
			QueueDepth = (byte)((Ptr.GetByteAt(ptr, Word(75)) & 0b00011111) + 1);

			ushort SataCapabilitiesU16 = Ptr.GetUShortAt(ptr, Word(76));
			SataCapabilities = (SataCapabilityFlags)(SataCapabilitiesU16);
			// A word of 0 or 0xFFFF, or one with bit 0 set, marks the SATA words as absent, and
			// the block below is then skipped.
			SataCapabilitiesKnown = SataCapabilitiesU16 != 0 && SataCapabilitiesU16 != 0xFFFF
					&& !Ptr.IsFlagSet((ushort)SataCapabilities, (ushort)SataCapabilityFlags.NeverPresent);

			// The local variable is reused here for word 77.
			SataCapabilitiesU16 = Ptr.GetUShortAt(ptr, Word(77));
			if (SataCapabilitiesKnown && SataCapabilitiesU16 > 0)
			{
				// Bits 4 to 15 carry the capability flags, so the low nibble is dropped before the
				// cast.
				SataCapabilities2 = (SataCapability2Flags)(
						SataCapabilitiesU16 & 0b11111111_11110000);
				// Bits 1 to 3 hold the speed. A low nibble of 0b0110 shifts to 3, which is
				// SataGen3SignalingSpeed_6_0_Gbs; bit 0 is discarded by the shift.
				SataNegotiatedSignalingSpeed = (SataNegotiatedSignalingSpeeds)
						((SataCapabilitiesU16 & 0b00000000_00001111) >>> 1);
				SataFeaturesSupported = (SataFeatureFlags)Ptr.GetUShortAt(ptr, Word(78));
				// Word 79 is read only when word 78 reports some supported feature.
				if (Ptr.GetUShortAt(ptr, Word(78)) > 0)
				{
					SataFeaturesEnabled = (SataFeatureFlagsEnabled)Ptr.GetUShortAt(ptr, Word(79));
				}
			}

			MajorVersion = (MajorVersions)Ptr.GetUShortAt(ptr, Word(80));
			MinorVersion = Ptr.GetUShortAt(ptr, Word(81));
			CommandSetSupported1 = (CommandSets1)Ptr.GetUShortAt(ptr, Word(82));
			CommandSetSupported2 = (CommandSetsSupported2)Ptr.GetUShortAt(ptr, Word(83));
			CommandSetSupported3 = (CommandSets3)Ptr.GetUShortAt(ptr, Word(84));
			CommandSetEnabled1 = (CommandSets1)Ptr.GetUShortAt(ptr, Word(85));
			CommandSetEnabled2 = (CommandSetsEnabled2)Ptr.GetUShortAt(ptr, Word(86));
			CommandSetEnabled3 = (CommandSets3)Ptr.GetUShortAt(ptr, Word(87));
			UltraDma = (UltraDmaModes)Ptr.GetUShortAt(ptr, Word(88));
			SecurityEraseTimeMinutes = Ptr.GetUShortAt(ptr, Word(89));
			EnhancedSecurityEraseTimeMinutes = Ptr.GetUShortAt(ptr, Word(90));
			AdvancedPowerManagementValue = Ptr.GetUShortAt(ptr, Word(91));
			// The whole of word 91 is mapped, including its high byte.
			AdvancedPowerManagement = ToAdvancedPowerManagementLevels(AdvancedPowerManagementValue);
			MasterPasswordIdentifierValue = Ptr.GetUShortAt(ptr, Word(92));

			HardwareResetResultWord = Ptr.GetUShortAt(ptr, Word(93));

			//high byte is the vendor recommended acoustic management value
			VendorRecommendedAcousticManagementValue = Ptr.GetByteAt(ptr, Word(94) + 1);
			// The byte is converted to a level band, while the raw byte is kept in the Value field
			// alongside it.
			VendorRecommendedAcousticManagement = ToAutomaticAcousticManagementLevels(VendorRecommendedAcousticManagementValue);

			//low byte is the current acoustic management value
			CurrentAcousticManagementValue = Ptr.GetByteAt(ptr, Word(94));
			CurrentAcousticManagement = ToAutomaticAcousticManagementLevels(CurrentAcousticManagementValue);

			StreamMinimumRequestSize = Ptr.GetUShortAt(ptr, Word(95));
			StreamingTransferTimeDma = Ptr.GetUShortAt(ptr, Word(96));
			StreamingAccessLatencyDmaPio = Ptr.GetUShortAt(ptr, Word(97));
			StreamingPerformanceGranularityUs = Ptr.GetUIntegerAt(ptr, Word(98));
			NumberOfUserAddressableSectors = Ptr.GetULongAt(ptr, Word(100));
			StreamingTransferTimePio = Ptr.GetUShortAt(ptr, Word(104));
			Maximum512ByteBlocksPerDataSetManagement = Ptr.GetUShortAt(ptr, Word(105));
			// The exponent comes from the low nibble of word 106: a nibble of 3 gives 2^3 = 8.
			// Math.Round keeps the double result exact before the int cast.
			LogicalSectorsPerPhysicalSector = (int)Math.Round(
					Math.Pow(2, Ptr.GetNibbleAt(ptr, Word(106), 0)));
			// The flags drop that same low nibble, so exponent bits never show up as Reserved
			// flags.
			LogicalSectorsPerPhysicalSectorFlags = ToLogicalSectorsPerPhysicalSectorFlags(
					Ptr.GetUShortAt(ptr, Word(106)));
			InterSeekDelayForStandardAcousticTestingUs = Ptr.GetUShortAt(ptr, Word(107));
			// The eight bytes starting at word 108 go to WorldWideNameStruct.FromBytes, which
			// requires exactly that length.
			WorldWideName = WorldWideNameStruct.FromBytes(
					Ptr.GetBytes(ptr, Word(108), 8, true));

			// Words 117 and 118 read as one uint.
			WordsPerLogicalSector = Ptr.GetUIntegerAt(ptr, Word(117));

			CommandSetSupported4 = (CommandSets4)Ptr.GetUShortAt(ptr, Word(119));
			CommandSetEnabled4 = (CommandSets4)Ptr.GetUShortAt(ptr, Word(120));
			SecurityStatus = (SecurityStatusFlags)Ptr.GetUShortAt(ptr, Word(128));

			// The form factor is the low nibble of the low byte of word 168, so values 6 to 15
			// all map to Reserved.
			DeviceNominalFormFactor = ToDeviceNominalFormFactors(
					Ptr.GetNibbleAt(ptr, Word(168), 0));

			// Only the low byte of word 169 is read.
			DataSetManagement = (DataSetManagementSupport)Ptr.GetByteAt(ptr, Word(169));
			AdditionalProductIdentifier = Str.TrimNonPrintableAscii(
					Ptr.GetAsciiStringAt(ptr, Word(170), 8), true);
			// Unlike the other strings, this 60-byte field is stored as read, without
			// TrimNonPrintableAscii.
			CurrentMediaSerialNumber = Ptr.GetAsciiStringAt(ptr, Word(176), 60);

			SctCommandTransport = (SctCommandTransportFlags)Ptr.GetUShortAt(ptr, Word(206));

			// The low 14 bits are the alignment value; the top two bits go to the flags field
			// below.
			AlignmentOfLogicalBlocksWithinLargerPhysicalBlocksValue =
					(ushort)(Ptr.GetUShortAt(ptr, Word(209)) & 0b00111111_11111111);

			AlignmentOfLogicalBlocksWithinLargerPhysicalBlocks =
					ToAlignmentOfLogicalBlocksWithinPhysicalBlocksFlags(
							Ptr.GetUShortAt(ptr, Word(209)));

			WriteReadVerifySectorCountMode3 = Ptr.GetUIntegerAt(ptr, Word(210));
			VerifySectorCountMode2 = Ptr.GetUIntegerAt(ptr, Word(212));
			NvCacheCapabilities = ToNvCacheCapabilitiesFlags(Ptr.GetUShortAt(ptr, Word(214)));
			// Both versions come from the second byte of word 214 (offset 429): its low nibble is
			// the power-mode version and its high nibble the feature version.
			NvCachePowerModeFeatureVersion = Ptr.GetNibbleAt(ptr, Word(214) + 1, 0);
			NvCacheFeatureVersion = Ptr.GetNibbleAt(ptr, Word(214) + 1, 4);
			NvCacheSizeInLogicalBlocks = Ptr.GetUIntegerAt(ptr, Word(215));
			NominalRotationRate = ToNominalMediaRotationRateFlags(Ptr.GetUShortAt(ptr, Word(217)));
			// The rate value is set only for 0x0401 to 0xFFFE, for example 7200 (0x1C20). A 1 maps
			// to NonRotatingMedia and leaves the value untouched.
			if (NominalRotationRate == NominalMediaRotationRateFlags.ReportedInRpm)
			{
				NominalRotationRateValue = Ptr.GetUShortAt(ptr, Word(217));
			}
			NvCacheEstimatedTimeToSpinUpS = Ptr.GetByteAt(ptr, Word(219));

			WriteReadVerifyFeatureCurrentMode = Ptr.GetByteAt(ptr, Word(220));

			// The local variable is reused again, here for word 222.
			SataCapabilitiesU16 = Ptr.GetUShortAt(ptr, Word(222));
			// TransportKnown does not gate decoding: a word of 0 still yields TransportType
			// Parallel and is decoded as parallel.
			TransportKnown = SataCapabilitiesU16 != 0 && SataCapabilitiesU16 != 0xFFFF;
			// The top nibble selects the type. For example, 0x101F gives 1 (Serial), and its low
			// 12 bits, 0x01F, become the serial flags.
			TransportType = ToTransportMajorTypes(SataCapabilitiesU16);
			// Types other than Parallel, Serial and PCIe assign neither detail field.
			switch (TransportType)
			{
				case TransportMajorTypes.Parallel:
					{
						TransportParallel = ToTransportMajorTypesParallel(SataCapabilitiesU16);
						break;
					}
				case TransportMajorTypes.Serial:
				case TransportMajorTypes.PCIe:
					{
						TransportSerialPcie = ToTransportMajorTypesSerialPcie(SataCapabilitiesU16);
						break;
					}
			}
			TransportMinorRevision = ToTransportMinorRevisions(Ptr.GetUShortAt(ptr, Word(223)));

			// Words 230 to 233; any value above 48 bits is clamped to 0x0000FFFF_FFFFFFFF.
			ExtendedUserAddressableSectors = Ptr.GetULongAt(ptr, Word(230));
			if (ExtendedUserAddressableSectors > 0x0000FFFF_FFFFFFFF)
			{
				ExtendedUserAddressableSectors = 0x0000FFFF_FFFFFFFF;
			}
			MinimumBlocksPerDownloadMicrocodeCommand = Ptr.GetUShortAt(ptr, Word(234));
			MaximumBlocksPerDownloadMicrocodeCommand = Ptr.GetUShortAt(ptr, Word(235));

			// Byte 510 is the signature and byte 511 the checksum.
			byte SignatureByte = Ptr.GetByteAt(ptr, Word(255));
			ChecksumByte = Ptr.GetByteAt(ptr, Word(255) + 1);

			// Without signature 0xA5 no checksum check runs, and IsChecksumValid keeps its
			// previous value.
			if (SignatureByte == 0xA5)
			{
				// Sums all 512 bytes, the checksum byte included. The block is valid when the low
				// byte of the sum is 0, so a sum of 0x5A00 passes; the largest possible sum, 512
				// times 255, fits in a uint.
				byte[] allBytes = Ptr.GetBytes(ptr, 0, 512);
				uint cksum = 0;
				foreach (byte b in allBytes)
				{
					cksum += b;
				}
				IsChecksumValid = (cksum & 0xFF) == 0;
			}

			UpdatedTimeStamp = Stopwatch.GetTimestamp();
		}

		/// <inheritdoc/>
		public int FromSizeOf()
		{
			// The fixed block length, which FromNative and FromBytes both rely on.
			return 512;
		}

		/// <inheritdoc/>
		unsafe public void FromBytes(byte[] B)
		{
			const int offset = 0;
			// A shorter array is ignored silently and leaves every field unchanged; a null array
			// throws on Length.
			if (B.Length < FromSizeOf())
			{
				return;
			}
			ReadOnlySpan<byte> pSpan = new(B);
			// Pinning keeps the array from moving while FromNative reads it through a raw pointer,
			// which is valid only inside this block.
			fixed (byte* ptr = &pSpan.GetPinnableReference())
			{
				FromNative((IntPtr)(ptr + offset));
			}
		}

		/// <summary>
		/// Byte offset of a 16-bit word index; for example, Word(255) is 510.
		/// </summary>
		internal static int Word(int wordIndex)
		{
			return wordIndex * 2;
		}
	}

	#endregion

	/// <summary>
	/// Ordinal levels, not raw values of word 91; ToAdvancedPowerManagementLevels maps raw values
	/// onto them.
	/// </summary>
	public enum AdvancedPowerManagementLevels : int
	{
		Reserved1 = 0b00000000,
		Reserved2 = 0b00000001,
		MinimumPowerConsumptionWithStandby = 0b00000010,
		IntermediatePowerManagementLevelsWithStandby = 0b00000011,
		MinimumPowerConsumptionWithoutStandby = 0b00000100,
		IntermediatePowerManagementLevelsWithoutStandby = 0b00000101,
		MaximumPerformance = 0b00000110,
	}

	/// <summary>
	/// Compares the whole word. 0 gives Reserved1, 1 gives MinimumPowerConsumptionWithStandby, 0x80
	/// gives MinimumPowerConsumptionWithoutStandby and 0xFF gives Reserved2. Both 0xFE and any
	/// value above 0xFF, such as 0x0100, fall to the default, MaximumPerformance.
	/// </summary>
	public static AdvancedPowerManagementLevels ToAdvancedPowerManagementLevels(ushort word)
	{
		ushort BoundByte = word;
		switch (BoundByte)
		{
			case 0b_00000000_00000000: return AdvancedPowerManagementLevels.Reserved1;
			case 0b_00000000_00000001: return AdvancedPowerManagementLevels.MinimumPowerConsumptionWithStandby;
			case >= 0b_00000000_00000010 and <= 0b_00000000_01111111: return AdvancedPowerManagementLevels.IntermediatePowerManagementLevelsWithStandby;
			case 0b_00000000_10000000: return AdvancedPowerManagementLevels.MinimumPowerConsumptionWithoutStandby;
			case >= 0b_00000000_10000001 and <= 0b_00000000_11111101: return AdvancedPowerManagementLevels.IntermediatePowerManagementLevelsWithoutStandby;
			case 0b_00000000_11111111: return AdvancedPowerManagementLevels.Reserved2;
			default: return AdvancedPowerManagementLevels.MaximumPerformance;
		}
	}

	/// <summary>
	/// Ordinal levels, not raw acoustic management bytes; ToAutomaticAcousticManagementLevels maps
	/// bytes onto them.
	/// </summary>
	public enum AutomaticAcousticManagementLevels : int
	{
		VendorSpecific = 0b00000000,

		Retired = 0b00000001,

		MinimumAcousticEmanationLevel = 0b00000010,

		IntermediateAcousticManagementLevels = 0b00000011,

		MaximumPerformance = 0b00000100,

		Reserved = 0b00000101
	}

	/// <summary>
	/// The bands are 0 VendorSpecific, 0x01 to 0x7F Retired, 0x80 minimum emanation, 0x81 to 0xFD
	/// intermediate and 0xFE maximum performance; only 0xFF reaches Reserved. For example, 0xC0
	/// gives IntermediateAcousticManagementLevels.
	/// </summary>
	public static AutomaticAcousticManagementLevels ToAutomaticAcousticManagementLevels(byte TheValue)
	{
		byte BoundValue = TheValue;
		switch (BoundValue)
		{
			case 0b00000000: return AutomaticAcousticManagementLevels.VendorSpecific;
			case >= 0b00000001 and <= 0b01111111: return AutomaticAcousticManagementLevels.Retired;
			case 0b10000000: return AutomaticAcousticManagementLevels.MinimumAcousticEmanationLevel;
			case >= 0b10000001 and <= 0b11111101: return AutomaticAcousticManagementLevels.IntermediateAcousticManagementLevels;
			case 0b11111110: return AutomaticAcousticManagementLevels.MaximumPerformance;
			default: return AutomaticAcousticManagementLevels.Reserved;
		}
	}

	/// <summary>
	/// Bits of word 83. Here the top two bits are named AlwaysPresent and NeverPresent, while
	/// CommandSetsEnabled2 names bit 15 of word 86 CommandSet4Valid instead.
	/// </summary>
	[Flags]
	public enum CommandSetsSupported2 : ushort
	{
		DownloadMicrocode = 0b00000000_00000001,

		ReadWriteDmaQueued =0b00000000_00000010,

		Cfa = 0b00000000_00000100,

		AdvancedPowerManagement = 0b00000000_00001000,

		RemovableMediaStatusNotification = 0b00000000_00010000,

		PowerUpInStandby = 0b00000000_00100000,

		SetFeaturesSubCommandRequiredToSpinupAfterPowerup = 0b00000000_01000000,

		AddressOffsetReservedAreaBoot = 0b00000000_10000000,

		SetMaxSecurityExtension = 0b00000001_00000000,

		AutomaticAcousticManagement = 0b00000010_00000000,

		_48BitAddress = 0b00000100_00000000,

		DeviceConfigurationOverlay = 0b00001000_00000000,

		MandatoryFlushCache = 0b00010000_00000000,

		FlushCacheExt = 0b00100000_00000000,

		AlwaysPresent = 0b01000000_00000000,

		NeverPresent = 0b10000000_00000000,
	}

	/// <summary>
	/// The same low 14 bits as CommandSetsSupported2, applied to word 86.
	/// </summary>
	[Flags]
	public enum CommandSetsEnabled2 : ushort
	{
		DownloadMicrocode = 0b00000000_00000001,

		ReadWriteDmaQueued = 0b00000000_00000010,

		Cfa = 0b00000000_00000100,

		AdvancedPowerManagement = 0b00000000_00001000,

		RemovableMediaStatusNotification = 0b00000000_00010000,

		PowerUpInStandby = 0b00000000_00100000,

		SetFeaturesSubCommandRequiredToSpinupAfterPowerup = 0b00000000_01000000,

		AddressOffsetReservedAreaBoot = 0b00000000_10000000,

		SetMaxSecurityExtension = 0b00000001_00000000,

		AutomaticAcousticManagement = 0b00000010_00000000,

		_48BitAddress = 0b00000100_00000000,

		DeviceConfigurationOverlay = 0b00001000_00000000,

		MandatoryFlushCache = 0b00010000_00000000,

		FlushCacheExt = 0b00100000_00000000,

		Reserved1 = 0b01000000_00000000,

		CommandSet4Valid = 0b10000000_00000000,
	}

	/// <summary>
	/// Bits of word 80. NotReported1 (0) and NotReported2 (0xFFFF) are whole-word values, so
	/// HasFlag does not test them: HasFlag(NotReported1) is true for any value.
	/// </summary>
	[Flags]
	public enum MajorVersions : ushort
	{
		NotReported1 = 0b00000000_00000000,

		Reserved1 = 0b00000000_00000001,

		ATA_1 = 0b00000000_00000010,

		ATA_2 = 0b00000000_00000100,

		ATA_3 = 0b00000000_00001000,

		ATA_ATAPI_4 = 0b00000000_00010000,

		ATA_ATAPI_5 = 0b00000000_00100000,

		ATA_ATAPI_6 = 0b00000000_01000000,

		ATA_ATAPI_7 = 0b00000000_10000000,

		ATA8_ACS = 0b00000001_00000000,

		ACS_2 = 0b00000010_00000000,

		ACS_3 = 0b00000100_00000000,

		ACS_4 = 0b00001000_00000000,

		Reserved4 = 0b00010000_00000000,

		Reserved5 = 0b00100000_00000000,

		Reserved6 = 0b01000000_00000000,

		Reserved7 = 0b10000000_00000000,

		NotReported2 = 0b11111111_11111111,
	}

	/// <summary>
	/// Bits of word 84, and also of word 87 for the enabled set.
	/// </summary>
	[Flags]
	public enum CommandSets3 : ushort
	{
		SmartErrorLogging = 0b00000000_00000001,

		SmartSelfTest = 0b00000000_00000010,

		/// <summary>
		///     84
		/// </summary>
		MediaSerialNumber = 0b00000000_00000100,

		MediaCardPassThroughCommand = 0b00000000_00001000,

		Streaming = 0b00000000_00010000,

		GeneralPurposeLoggingFeature = 0b00000000_00100000,

		WriteDmaFuaExtAndWriteMultipleFuaExt = 0b00000000_01000000,

		WriteDmaQueuedFuaExt = 0b00000000_10000000,

		_64BitWorldWideName = 0b00000001_00000000,

		UrgForReadStreamExt = 0b00000010_00000000,

		UrgForWriteStreamExt = 0b00000100_00000000,

		ReservedTlc1 = 0b00001000_00000000,

		ReservedTlc2 = 0b00010000_00000000,

		IdleImmediateWithUnload = 0b00100000_00000000,

		AlwaysPresent = 0b01000000_00000000,

		NeverPresent = 0b10000000_00000000,
	}

	/// <summary>
	/// Only Unknown is defined; FromNative keeps word 93 raw in HardwareResetResultWord.
	/// </summary>
	public enum HardwareResetResult : ushort
	{
		Unknown = 0x0000
	}

	/// <summary>
	/// Bits of words 119 and 120.
	/// </summary>
	[Flags]
	public enum CommandSets4 : ushort
	{
		ReservedDt1825 = 0b00000000_00000001,

		WriteReadVerify = 0b00000000_00000010,

		WriteUncorrectable = 0b00000000_00000100,

		ReadWriteDmaExtGplOptional = 0b00000000_00001000,

		SegmentForDownloadMicrocode = 0b00000000_00010000,

		FreeFallControl = 0b00000000_00100000,

		SenseDataReporting = 0b00000000_01000000,

		ExtendedPowerConditions = 0b00000000_10000000,
		Reserved1 = 0b00000001_00000000,
		Reserved2 = 0b00000010_00000000,
		Reserved3 = 0b00000100_00000000,
		Reserved4 = 0b00001000_00000000,
		Reserved5 = 0b00010000_00000000,
		Reserved6 = 0b00100000_00000000,
		AlwaysPresent = 0b01000000_00000000,
		NeverPresent = 0b10000000_00000000,
	}

	/// <summary>
	/// Word 64; only bits 0 and 1 name modes.
	/// </summary>
	[Flags]
	public enum PioModesSupported : ushort
	{
		PioMode3Supported = 0b00000000_00000001,

		PioMode4Supported = 0b00000000_00000010,

		Reserved1 = 0b00000000_00000100,

		Reserved2 = 0b00000000_00001000,

		Reserved3 = 0b00000000_00010000,

		Reserved4 = 0b00000000_00100000,

		Reserved5 = 0b00000000_01000000,

		Reserved6 = 0b00000000_10000000,

		Reserved7 = 0b00000001_00000000,

		Reserved8 = 0b00000010_00000000,
		Reserved10 = 0b00000100_00000000,
		Reserved11 = 0b00001000_00000000,
		Reserved12 = 0b00010000_00000000,
		Reserved13 = 0b00100000_00000000,
		Reserved14 = 0b01000000_00000000,
		Reserved15 = 0b10000000_00000000
	}

	/// <summary>
	/// Used for words 82 and 85 alike.
	/// </summary>
	[Flags]
	public enum CommandSets1 : ushort
	{
		Smart = 0b00000000_00000001,

		SecurityMode = 0b00000000_00000010,

		RemovableMedia = 0b00000000_00000100,

		MandatoryPowerManagement = 0b00000000_00001000,

		Packet = 0b00000000_00010000,

		WriteCache = 0b00000000_00100000,

		LookAhead = 0b00000000_01000000,

		ReleaseInterrupt = 0b00000000_10000000,

		ServiceInterrupt = 0b00000001_00000000,

		DeviceReset = 0b00000010_00000000,

		HostProtectedArea = 0b00000100_00000000,

		Obsolete1 = 0b00001000_00000000,

		WriteBuffer = 0b00010000_00000000,

		ReadBuffer = 0b00100000_00000000,

		Nop = 0b01000000_00000000,

		Obsolete2 = 0b10000000_00000000,
	}

	/// <summary>
	/// Bits of word 128.
	/// </summary>
	[Flags]
	public enum SecurityStatusFlags : ushort
	{
		SecuritySupported = 0b00000000_00000001,

		SecurityEnabled = 0b00000000_00000010,

		SecurityLocked = 0b00000000_00000100,

		SecurityFrozen = 0b00000000_00001000,

		SecurityCountExpired = 0b00000000_00010000,

		EnhancedSecurityEraseSupported = 0b00000000_00100000,

		Reserved1 = 0b00000000_01000000,

		Reserved2 = 0b00000000_10000000,

		SecurityLevelMaximum = 0b00000001_00000000,
		Reserved3 = 0b00000010_00000000,

		Reserved4 = 0b00000100_00000000,
		Reserved5 = 0b00001000_00000000,
		Reserved6 = 0b00010000_00000000,
		Reserved7 = 0b00100000_00000000,
		Reserved8 = 0b01000000_00000000,
		Reserved9 = 0b10000000_00000000,
	}

	/// <summary>
	/// Raw nibble values 0 to 5; ToDeviceNominalFormFactors converts 6 to 15 to Reserved.
	/// </summary>
	public enum DeviceNominalFormFactors : ushort
	{
		NotReported = 0b0_000,
		_5_25in = 0b0001,
		_3_5in = 0b0010,
		_2_5in = 0b0011,
		_1_8in = 0b0100,
		LessThan_1_8in = 0b0101,
		Reserved = 0b0110,
	}

	public static DeviceNominalFormFactors ToDeviceNominalFormFactors(byte TheValue)
	{
		switch (TheValue)
		{
			case 0b0000: return DeviceNominalFormFactors.NotReported;
			case 0b0001: return DeviceNominalFormFactors._5_25in;
			case 0b0010: return DeviceNominalFormFactors._3_5in;
			case 0b0011: return DeviceNominalFormFactors._2_5in;
			case 0b0100: return DeviceNominalFormFactors._1_8in;
			case 0b0101: return DeviceNominalFormFactors.LessThan_1_8in;
			default: return DeviceNominalFormFactors.Reserved;
		}
	}

	/// <summary>
	/// Word 69. FromNative reads words 230 to 233 whether or not
	/// ExtendedUserAddressableSectorsValid is set.
	/// </summary>
	[Flags]
	public enum AdditionalSupportedFlags : ushort
	{
		HostAwareZonesSupported = 0b00000000_00000001,

		DeviceManagedZonesSupported = 0b00000000_00000010,

		NonVolatileWriteCache = 0b00000000_00000100,

		ExtendedUserAddressableSectorsValid = 0b00000000_00001000,

		EncryptAllSupported = 0b00000000_00010000,

		RzatSupported = 0b00000000_00100000,

		Address28BitSupported = 0b00000000_01000000,

		ReservedIeee1667 = 0b00000000_10000000,

		DownloadMicrocodeDmaSupported = 0b00000001_00000000,

		Obsolete9 = 0b00000010_00000000,

		WriteBufferDmaSupported = 0b00000100_00000000,

		ReadBufferDmaSupported = 0b00001000_00000000,

		Obsolete12 = 0b00010000_00000000,

		LpsMisalignmentReportingSupported = 0b00100000_00000000,

		DratSupported = 0b01000000_00000000,

		ReservedCfa = 0b10000000_00000000,
	}

	/// <summary>
	/// Word 76. When bit 0, NeverPresent, is set, FromNative treats the SATA words as unknown;
	/// NotReported1 and NotReported2 are whole-word values.
	/// </summary>
	[Flags]
	public enum SataCapabilityFlags : ushort
	{
		NotReported1 = 0b00000000_00000000,

		NeverPresent = 0b00000000_00000001,

		SataGen1SignalingSpeed_1_5_Gbs = 0b00000000_00000010,

		SataGen2SignalingSpeed_3_0_Gbs = 0b00000000_00000100,

		SataGen3SignalingSpeed_6_0_Gbs = 0b00000000_00001000,

		ReservedSata2 = 0b00000000_00010000,

		ReservedSata3 = 0b00000000_00100000,

		ReservedSata4 = 0b00000000_01000000,

		ReservedSata5 = 0b00000000_10000000,

		Ncq = 0b00000001_00000000,

		ReceiptOfHostInitiatedPowerManagement = 0b00000010_00000000,

		SataPhyEventCountersLog = 0b00000100_00000000,

		UnloadWhileNcqCommandsOutstanding = 0b00001000_00000000,

		NcqPriorityInformation = 0b00010000_00000000,

		HostAutomaticPartialToSlumberTransitions = 0b00100000_00000000,

		DeviceAutomaticPartialToSlumberTransitions = 0b01000000_00000000,

		ReadLogDmaExtAsEquivalentOfReadLogExt = 0b10000000_00000000,

		NotReported2 = 0b11111111_11111111,
	}

	/// <summary>
	/// Word 77 after bits 0 to 3 have been masked out.
	/// </summary>
	[Flags]
	public enum SataCapability2Flags : ushort
	{
		NotReported1 = 0b00000000_00000000,
		NotReported2 = 0b11111111_11111111,
		NcqStreaming = 0b00000000_00010000,
		NcqQueueManagement = 0b00000000_00100000,
		SendReceiveFpdmaQueued = 0b00000000_01000000,
		DevSleepToReducePowerState = 0b00000000_10000000,
		PowerDisableAlwaysEnabled = 0b00000001_00000000,
		OutOfBandManagementInterface = 0b00000010_00000000,
		ReservedSata5 = 0b00000100_00000000,
		ReservedSata6 = 0b00001000_00000000,
		ReservedSata7 = 0b00010000_00000000,
		ReservedSata8 = 0b00100000_00000000,
		ReservedSata9 = 0b01000000_00000000,
		ReservedSata10 = 0b10000000_00000000,
	};

	/// <summary>
	/// An ordinal taken from bits 1 to 3 of word 77.
	/// </summary>
	public enum SataNegotiatedSignalingSpeeds : ushort
	{
		NotReported = 0b00000000,
		SataGen1SignalingSpeed_1_5_Gbs = 0b00000001,
		SataGen2SignalingSpeed_3_0_Gbs = 0b00000010,
		SataGen3SignalingSpeed_6_0_Gbs = 0b00000011,
	}

	/// <summary>
	/// Bits of word 78.
	/// </summary>
	[Flags]
	public enum SataFeatureFlags : ushort
	{
		NeverPresent = 0b00000000_00000001,
		NonZeroBufferOffsets = 0b00000000_00000010,
		DmaSetupAutoActivation = 0b00000000_00000100,
		InitiatingPowerManagement = 0b00000000_00001000,
		InOrderDataDelivery = 0b00000000_00010000,
		HardwareFeatureControl = 0b00000000_00100000,
		SoftwareSettingsPreservation = 0b00000000_01000000,
		NcqAutosense = 0b00000000_10000000,
		DeviceSleep = 0b00000001_00000000,
		HybridInformation = 0b00000010_00000000,
		DeviceInitiatedInterfacePowerManagementSoftwareSettingsPreservation = 0b00000100_00000000,
		RebuildAssist = 0b00001000_00000000,
		PowerDisable = 0b00010000_00000000,
		ReservedSata8 = 0b00100000_00000000,
		ReservedSata9 = 0b01000000_00000000,
		ReservedSata10 = 0b10000000_00000000,
	}

	/// <summary>
	/// Bits of word 79, read only when word 78 is nonzero.
	/// </summary>
	[Flags]
	public enum SataFeatureFlagsEnabled : ushort
	{
		NeverPresent = 0b00000000_00000001,
		NonzeroBufferOffsetsEnabled = 0b00000000_00000010,
		DmaSetupAutoActivationEnabled = 0b00000000_00000100,
		DeviceInitiatedPowerManagementEnabled = 0b00000000_00001000,
		InOrderDataDeliveryEnabled = 0b00000000_00010000,
		HardwareFeatureControlEnabled = 0b00000000_00100000,
		SoftwareSettingsPreservationEnabled = 0b00000000_01000000,
		AutomaticPartialToSlumberTransitionsEnabled = 0b00000000_10000000,
		DeviceSleepEnabled = 0b00000001_00000000,
		HybridInformationEnabled = 0b00000010_00000000,
		PowerDisableFeatureEnabled = 0b00000100_00000000,
		RebuildAssistEnabled = 0b00001000_00000000,
		Reserved1 = 0b00010000_00000000,
		Reserved2 = 0b00100000_00000000,
		Reserved3 = 0b01000000_00000000,
		Reserved4 = 0b10000000_00000000,
	}

	/// <summary>
	/// Whole-word values of word 2. FromNative casts the raw word, so any other value stays an
	/// unnamed number, and 0 reads as Reserved.
	/// </summary>
	public enum SpecificConfiguration : ushort
	{
		RequiresSetFeaturesSpinupAndIncomplete = 0b00110111_11001000,
		RequiresSetFeaturesSpinupAndComplete = 0b01110011_10001100,
		NoSetFeaturesSpinupAndIncomplete = 0b10001100_01110011,
		NoSetFeaturesSpinupAndComplete = 0b11001000_00110111,
		Reserved = 0x0000,
	}

	/// <summary>
	/// Bits of word 48.
	/// </summary>
	[Flags]
	public enum TrustedComputingOptions : ushort
	{
		TrustedComputingFeatureSetSupported = 0b00000000_00000001,
		Reserved1 = 0b00000000_00000010,
		Reserved2 = 0b00000000_00000100,
		Reserved3 = 0b00000000_00001000,
		Reserved4 = 0b00000000_00010000,
		Reserved5 = 0b00000000_00100000,
		Reserved6 = 0b00000000_01000000,
		Reserved7 = 0b00000000_10000000,
		Reserved8 = 0b00000001_00000000,
		Reserved9 = 0b00000010_00000000,
		Reserved10 = 0b00000100_00000000,
		Reserved11 = 0b00001000_00000000,
		Reserved12 = 0b00010000_00000000,
		Reserved13 = 0b00100000_00000000,
		AlwaysSet = 0b01000000_00000000,
		NeverSet = 0b10000000_00000000,
	}

	/// <summary>
	/// The low two bits of word 49.
	/// </summary>
	public enum LongPhysicalSectorAlignmentErrorReportingSettingValues : byte
	{
		Disable = 0b00,

		Enabled = 0b01,

		DeviceReportsCommandAbortedIfAlignmentErrorOccurs = 0b10,

		Reserved = 0b11
	}

	/// <summary>
	/// Bits of word 49; bits 0 and 1 have no member because they hold the setting above.
	/// </summary>
	[Flags]
	public enum CapabilityFlags1 : ushort
	{
		Reserved2 = 0b00000000_00000100,
		Reserved3 = 0b00000000_00001000,
		Reserved4 = 0b00000000_00010000,
		Reserved5 = 0b00000000_00100000,
		Reserved6 = 0b00000000_01000000,
		Reserved7 = 0b00000000_10000000,
		DmaSupported = 0b00000001_00000000,
		LbaSupported = 0b00000010_00000000,
		IordyMayBeDisabled = 0b00000100_00000000,
		IordySupported = 0b00001000_00000000,
		Reserved12 = 0b00010000_00000000,
		StandbyTimerValuesSupported = 0b00100000_00000000,
		Reserved14 = 0b01000000_00000000,
		Reserved15 = 0b10000000_00000000
	}

	/// <summary>
	/// Bits of word 50.
	/// </summary>
	[Flags]
	public enum CapabilityFlags2 : ushort
	{
		VendorSpecificStandbyTimerValueMinimum = 0b00000000_00000001,

		Obsolete1 = 0b00000000_00000010,

		Reserved2 = 0b00000000_00000100,

		Reserved3 = 0b00000000_00001000,

		Reserved4 = 0b00000000_00010000,

		Reserved5 = 0b00000000_00100000,

		Reserved6 = 0b00000000_01000000,

		Reserved7 = 0b00000000_10000000,

		Reserved8 = 0b00000001_00000000,

		Reserved9 = 0b00000010_00000000,

		Reserved10 = 0b00000100_00000000,

		Reserved11 = 0b00001000_00000000,

		Reserved12 = 0b00010000_00000000,

		Reserved13 = 0b00100000_00000000,

		AlwaysPresent = 0b01000000_00000000,

		NeverPresent = 0b10000000_00000000,
	}

	/// <summary>
	/// Word 63: the low byte marks supported modes and the high byte the selected mode.
	/// </summary>
	[Flags]
	public enum MultiwordDmaModes : ushort
	{
		MultiwordDma0Supported = 0b00000000_00000001,

		MultiwordDma1Supported = 0b00000000_00000010,

		MultiwordDma2Supported = 0b00000000_00000100,

		Reserved1 = 0b00000000_00001000,

		Reserved2 = 0b00000000_00010000,

		Reserved3 = 0b00000000_00100000,

		Reserved4 = 0b00000000_01000000,

		Reserved5 = 0b00000000_10000000,

		MultiwordDmaMode0Selected = 0b00000001_00000000,

		MultiwordDmaMode1Selected = 0b00000010_00000000,

		MultiwordDmaMode2Selected = 0b00000100_00000000,

		Reserved6 = 0b00001000_00000000,

		Reserved7 = 0b00010000_00000000,

		Reserved8 = 0b00100000_00000000,

		Reserved9 = 0b01000000_00000000,

		Reserved10 = 0b10000000_00000000,
	}

	/// <summary>
	/// Ordinal bands, not raw values of word 217.
	/// </summary>
	public enum NominalMediaRotationRateFlags : int
	{
		NotReported =				0b0_0000_0000_0000_0000,
		NonRotatingMedia =			0b0_0000_0000_0000_0001,
		ReportedInRpm =				0b0_0000_0000_0000_0010,
		Reserved1 =					0b0_0000_0000_0000_0011,
		Reserved2 =					0b0_0000_0000_0000_0100,
	}

	/// <summary>
	/// The bands are 0 NotReported, 1 NonRotatingMedia, 0x0002 to 0x0400 Reserved1 and 0x0401 to
	/// 0xFFFE ReportedInRpm; only 0xFFFF reaches Reserved2. For example, 5400 gives ReportedInRpm.
	/// </summary>
	public static NominalMediaRotationRateFlags ToNominalMediaRotationRateFlags(ushort value)
	{
		switch (value)
		{
			case 0x0000: return NominalMediaRotationRateFlags.NotReported;
			case 0x0001: return NominalMediaRotationRateFlags.NonRotatingMedia;
			case >= 0x0002 and <= 0x0400: return NominalMediaRotationRateFlags.Reserved1;
			case >= 0x0401 and <= 0xFFFE: return NominalMediaRotationRateFlags.ReportedInRpm;
			default: return NominalMediaRotationRateFlags.Reserved2;
		}
	}

	/// <summary>
	/// Low byte of word 169; only bit 0 is named.
	/// </summary>
	[Flags]
	public enum DataSetManagementSupport : byte
	{
		Trim = 0b00000001,
	}

	/// <summary>
	/// Raw byte values, not ordinals: 0x00, 0x80 and 0xFF.
	/// </summary>
	public enum PowerModes : byte
	{
		Standby = 0b00000000,

		Idle = 0b_10000000,

		ActiveOrIdle = 0b11111111
	}

	/// <summary>
	/// Low byte of word 214.
	/// </summary>
	[Flags]
	public enum NvCacheCapabilitiesFlags : ushort
	{
		NvCachePowerModeFeatureSupported = 			0b0000000_00000001,

		NvCachePowerModeFeatureEnabled =			0b0000000_00000010,

		Reserved1 =									0b0000000_00000100,

		Reserved2 =									0b0000000_00001000,

		NvCacheFeatureEnabled =						0b0000000_00010000,

		Reserved3 =									0b0000000_00100000,

		Reserved4 =									0b0000000_01000000,

		Reserved5 =									0b0000000_10000000,
	}

	/// <summary>
	/// Drops the high byte, which holds the two version nibbles that FromNative reads separately.
	/// </summary>
	public static NvCacheCapabilitiesFlags ToNvCacheCapabilitiesFlags(ushort value)
	{
		return (NvCacheCapabilitiesFlags)(value & 0b00000000_11111111);
	}

	/// <summary>
	/// Bits of word 106 above its low nibble, which holds the sector exponent.
	/// </summary>
	[Flags]
	public enum LogicalSectorsPerPhysicalSectorFlags : ushort
	{
		Reserved1 = 										0b00000000_000_10000,

		Reserved2 = 										0b00000000_00_100000,

		Reserved3 = 										0b00000000_0_1000000,

		Reserved4 = 										0b00000000_10000000,

		Reserved5 = 										0b00000001_00000000,

		Reserved6 = 										0b00000010_00000000,

		Reserved7 = 										0b00000100_00000000,

		Reserved8 = 										0b00001000_00000000,

		DeviceLogicalSectorLongerThan256Words = 			0b00010000_00000000,

		DeviceHasMultipleLogicalSectorsPerPhysicalSector = 	0b00100000_00000000,

		AlwaysSet =											0b01000000_00000000,

		NeverSet  =											0b10000000_00000000,
	}

	/// <summary>
	/// Clears the low nibble, so 0x4003 gives AlwaysSet alone.
	/// </summary>
	public static LogicalSectorsPerPhysicalSectorFlags ToLogicalSectorsPerPhysicalSectorFlags(ushort TheValue)
	{
		return (LogicalSectorsPerPhysicalSectorFlags)(TheValue & 0b11111111_11110000);
	}

	/// <summary>
	/// Bits of word 206.
	/// </summary>
	[Flags]
	public enum SctCommandTransportFlags : ushort
	{
		SctCommandTransport = 0b00000000_00000001,

		SctCommandTransportLongSectorAccess = 0b00000000_00000010,

		SctCommandTransportWriteSame = 0b00000000_00000100,

		SctCommandTransportErrorRecoveryControl = 0b00000000_00001000,

		SctCommandTransportFeatureControl = 0b00000000_00010000,

		SctCommandTransportDataTables = 0b00000000_00100000,

		Reserved1 = 0b00000000_01000000,

		Reserved2 = 0b00000000_10000000,

		Reserved3 = 0b00000001_00000000,

		Reserved4 = 0b00000010_00000000,

		Reserved5 = 0b00000100_00000000,

		Reserved6 = 0b00001000_00000000,
		Vendor1 = 0b00010000_00000000,
		Vendor2 = 0b00100000_00000000,
		Vendor3 = 0b01000000_00000000,
		Vendor4 = 0b10000000_00000000,
	}

	/// <summary>
	/// Only the top two bits of word 209 are named; the low 14 bits are a separate value.
	/// </summary>
	[Flags]
	public enum AlignmentOfLogicalBlocksWithinPhysicalBlocksFlags : ushort
	{
		AlwaysSet = 	0b01000000_00000000,

		NeverSet = 		0b10000000_00000000,
	}

	/// <summary>
	/// Keeps bits 14 and 15, so for example 0x4005 gives AlwaysSet.
	/// </summary>
	public static AlignmentOfLogicalBlocksWithinPhysicalBlocksFlags ToAlignmentOfLogicalBlocksWithinPhysicalBlocksFlags(ushort TheValue)
	{
		return (AlignmentOfLogicalBlocksWithinPhysicalBlocksFlags)(TheValue & 0b11000000_00000000);
	}

	/// <summary>
	/// Top nibble of word 222. Each value from 0 to 15 has a member, so the cast from
	/// ToTransportMajorTypes always yields a named member.
	/// </summary>
	public enum TransportMajorTypes : byte
	{
		Parallel = 0b_0000,

		Serial = 0b_0001,

		Reserved1 = 0b_0010,

		Reserved2 = 0b_0011,

		Reserved3 = 0b_0100,
		Reserved4 = 0b_0101,
		Reserved5 = 0b_0110,
		Reserved6 = 0b_0111,
		Reserved7 = 0b_1000,
		Reserved8 = 0b_1001,
		Reserved9 = 0b_1010,
		Reserved10 = 0b_1011,
		Reserved11 = 0b_1100,
		Reserved12 = 0b_1101,
		PCIe = 0b_1110,
		Reserved14 = 0b_1111,
	}

	/// <summary>
	/// The shift keeps bits 12 to 15, range 0 to 15, so the byte cast loses nothing.
	/// </summary>
	public static TransportMajorTypes ToTransportMajorTypes(ushort value)
	{
		return (TransportMajorTypes)(byte)(value >> 12);
	}

	/// <summary>
	/// Low 12 bits of word 222 when the major type is Parallel.
	/// </summary>
	[Flags]
	public enum TransportMajorTypesParallel : ushort
	{
		Ata8Apt = 0b_0000_0000_0000_0001,

		Ata_Atapi_7 = 0b_0000_0000_0000_0010,

		Reserved1 = 0b_0000_0000_0000_0100,
		Reserved2 = 0b_0000_0000_0000_1000,
		Reserved3 = 0b_0000_0000_0001_0000,
		Reserved4 = 0b_0000_0000_0010_0000,
		Reserved5 = 0b_0000_0000_0100_0000,
		Reserved6 = 0b_0000_0000_1000_0000,
		Reserved7 = 0b_0000_0001_0000_0000,
		Reserved8 = 0b_0000_0010_0000_0000,
		Reserved9 = 0b_0000_0100_0000_0000,
		Reserved10 = 0b_0000_1000_0000_0000,
	}

	/// <summary>
	/// The mask drops the top nibble, which holds the major type.
	/// </summary>
	public static TransportMajorTypesParallel ToTransportMajorTypesParallel(ushort value)
	{
		return (TransportMajorTypesParallel)(value & 0b_0000_1111_1111_1111);
	}

	/// <summary>
	/// Low 12 bits of word 222 when the major type is Serial or PCIe.
	/// </summary>
	[Flags]
	public enum TransportMajorTypesSerialPcie : ushort
	{
		Ata8Ast = 0b_0000_0000_0000_0001,

		Sata1_0a = 0b_0000_0000_0000_0010,

		SataII_Extension = 0b_0000_0000_0000_0100,
		SataRev2_5 = 0b_0000_0000_0000_1000,
		SataRev2_6 = 0b_0000_0000_0001_0000,
		SataRev3_0 = 0b_0000_0000_0010_0000,
		SataRev3_1 = 0b_0000_0000_0100_0000,
		SataRev3_2 = 0b_0000_0000_1000_0000,
		SataRev3_3 = 0b_0000_0001_0000_0000,
		SataRev3_4 = 0b_0000_0010_0000_0000,
		SataRev3_5 = 0b_0000_0100_0000_0000,
		Reserved6 = 0b_0000_1000_0000_0000,
	}

	/// <summary>
	/// The mask drops the top nibble, which holds the major type.
	/// </summary>
	public static TransportMajorTypesSerialPcie ToTransportMajorTypesSerialPcie(ushort value)
	{
		return (TransportMajorTypesSerialPcie)(value & 0b_0000_1111_1111_1111);
	}

	/// <summary>
	/// Ordinal members, not raw values of word 223.
	/// </summary>
	public enum TransportMinorRevisions : int
	{
		NotReported1 = 0b_0000000000000000,
		NotReported2 = 0b_0000000000000001,
		Reserved1 = 0b_0000000000000010,
		Ata8AstT13ProjectD1697Version0b = 0b_0000000000000011,
		Ata8AstT13ProjectD1697Version1 = 0b0000000000000100,
		Reserved2 = 0b0000000000000101,
	}

	/// <summary>
	/// 0x0021 gives Version0b and 0x0051 gives Version1. Values 0x0022 to 0x0050, and 0xFFFF, reach
	/// the default and return NotReported2.
	/// </summary>
	public static TransportMinorRevisions ToTransportMinorRevisions(ushort value)
	{
		switch (value)
		{
			case 0x0000: return TransportMinorRevisions.NotReported1;
			case >= 0x0001 and <= 0x0020: return TransportMinorRevisions.Reserved1;
			case 0x0021: return TransportMinorRevisions.Ata8AstT13ProjectD1697Version0b;
			case 0x0051: return TransportMinorRevisions.Ata8AstT13ProjectD1697Version1;
			case >= 0x0052 and <= 0xFFFE: return TransportMinorRevisions.Reserved2;
			default: return TransportMinorRevisions.NotReported2;
		}
	}

	/// <summary>
	/// Low byte of word 53.
	/// </summary>
	[Flags]
	public enum FieldValidityFlags : ushort
	{
		Obsolete1 =					0b0000_0000_0000_0001,

		Words70_64Valid =			0b0000_0000_0000_0010,

		Word88Valid =				0b0000_0000_0000_0100,

		Reserved1 =					0b0000_0000_0000_1000,

		Reserved2 =					0b0000_0000_0001_0000,

		Reserved3 =					0b0000_0000_0010_0000,

		Reserved4 =					0b0000_0000_0100_0000,

		Reserved5 =					0b0000_0000_1000_0000,
	}

	/// <summary>
	/// Drops the high byte, which FromNative reads as the free-fall sensitivity.
	/// </summary>
	public static FieldValidityFlags ToFieldValidityFlags(ushort TheValue)
	{
		return (FieldValidityFlags)(TheValue & 0b0000_0000_1111_1111);
	}

	/// <summary>
	/// Word 88: the low byte marks supported modes and the high byte the selected mode.
	/// </summary>
	[Flags]
	public enum UltraDmaModes : ushort
	{
		UdmaMode0Supported = 0b_0000_000_00000_0001,

		UdmaMode1Supported = 0b_0000_000_00000_0010,

		UdmaMode2Supported = 0b_0000_000_00000_0100,

		UdmaMode3Supported = 0b_0000_000_00000_1000,

		UdmaMode4Supported = 0b_0000_000_00001_0000,

		UdmaMode5Supported = 0b_0000_000_00010_0000,

		UdmaMode6Supported = 0b_0000_000_00100_0000,

		Reserved1 = 				0b_0000_000_01000_0000,

		UdmaMode0Selected = 		0b_0000_000_10000_0000,

		UdmaMode1Selected = 		0b_0000_0010_0000_0000,

		UdmaMode2Selected = 		0b_0000_0100_0000_0000,

		UdmaMode3Selected =			0b_0000_1000_0000_0000,

		UdmaMode4Selected =			0b_0001_0000_0000_0000,

		UdmaMode5Selected =			0b_0010_0000_0000_0000,

		UdmaMode6Selected =			0b_0100_0000_0000_0000,

		Reserved2 =					0b_1000_0000_0000_0000,
	}

	/// <summary>
	/// Word 59 after masking; FromNative lets only bits 10 to 15 reach this enum.
	/// </summary>
	[Flags]
	public enum SanitizeSupportFlags : ushort
	{
		Obsolete1 = 0b00000000_00000001,

		Obsolete2 = 0b00000000_00000010,

		Obsolete3 = 0b00000000_00000100,

		Obsolete4 = 0b00000000_00001000,

		Obsolete5 = 0b00000000_00010000,

		Obsolete6 = 0b00000000_00100000,

		Obsolete7 = 0b00000000_01000000,

		Obsolete8 = 0b00000000_10000000,

		Obsolete9 = 0b00000001_00000000,

		Reserved = 0b00000010_00000000,

		SanitizeAntifreezeLockSupported = 0b00000100_00000000,

		Acs3CommandsAllowedBySanitize = 0b00001000_00000000,

		SanitizeSupported = 0b00010000_00000000,

		CryptoScrambleSupported = 0b00100000_00000000,

		OverwriteSupported = 0b01000000_00000000,

		BlockEraseSupported = 0b10000000_00000000,
	}
}
