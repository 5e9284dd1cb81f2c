using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Numerics;
using System.Text;
using BelviRo.Extensions;

namespace CyriLio.Info.Nvme;

[DebuggerDisplay("={" + nameof(ToString) + "()}")]
public sealed class ControllerIdentifyInfo : BinaryDataInfo
{
    public ControllerIdentifyInfo(byte[] data)
        : base(data)
    {
        // Every fixed offset read below, up to the last power state descriptor ending at 0xBFF,
        // depends on this minimum length. Shorter buffers are rejected here so that no property
        // can index past the end later.
        if (data.Length < 4096)
            throw new Exception("NVMe controller identify data is too short.");
    }

    public ushort VendorID => ToUInt16(0x00);

    public ushort SubsystemVendorID => ToUInt16(0x02);

    /// <summary>
    /// Indicates the 20 bytes-long serial number for this NVMe device (ASCII).
    /// </summary>
    public string? SerialNumber => ToAsciiString(0x04, 23)?.TrimNonPrintableAscii();

    /// <summary>
    /// Indicates the 40 bytes-long model number for this NVMe device, left aligned padded with spaces (SPACE, 20h) (ASCII).
    /// </summary>
    public string? ModelNumber => ToAsciiString(0x18, 63)?.TrimNonPrintableAscii();

    /// <summary>
    /// Indicates the 8 bytes-long firmware revision for the firmware running on the controller, left aligned padded with spaces (SPACE, 20h) (ASCII).
    /// </summary>
    public string? FirmwareRevision => ToAsciiString(0x40, 71)?.TrimNonPrintableAscii();

    /// <summary>
    /// The exponent is a full byte, up to 255, so the result can exceed any fixed-size integer;
    /// BigInteger holds it. A stored value of 3 gives a burst of 8.
    /// </summary>
    public BigInteger RecommendedArbitrationBurst => BigInteger.Pow(2, Data[0x48]);

    public uint OrganizationUniqueIdentifier => ToUInt32(0x49) & 0xFFFFFF;

    [Flags]
    public enum ControllerMultiPathIoAndNamespaceSharingCapabilitiesEnum
    {
        ControllerIsAssociatedWithSrIovVirtualFunction = 0x04,
        NvmSubsystemMayContainTwoOrMoreControllers = 0x02,
        NvmSubsystemMayContainMoreThanOneNvmSubsystemPort = 0x01,
    }

    public ControllerMultiPathIoAndNamespaceSharingCapabilitiesEnum ControllerMultiPathIoAndNamespaceSharingCapabilities =>
        (ControllerMultiPathIoAndNamespaceSharingCapabilitiesEnum)Data[0x4C];

    /// <summary>
    /// Zero maps to null rather than 2^0 = 1. A double represents powers of two exactly, so the
    /// cast loses nothing. For example, 5 gives 32.
    /// </summary>
    public BigInteger? MaximumDataTransferSize =>
        Data[0x4D] != 0 ? (BigInteger)Math.Pow(2, Data[0x4D]) : null;

    public ushort ControllerId => ToUInt16(0x4E);

    public Version? Version
    {
        get
        {
            ushort year = ToUInt16(0x52);
            byte month = Data[0x51];
            byte day = Data[0x50];
            // Null is returned only when both year and month are zero; ToString then prints the
            // early-version text instead.
            if (year == 0 && month == 0)
                return null;
            return new Version(year, month, day);
        }
    }

    /// <summary>
    /// Zero means not reported and yields null.
    /// </summary>
    public TimeSpan? Rtd3ResumeLatency =>
        ToUInt32(0x54) != 0
            ? TimeSpan.FromMicroseconds(ToUInt32(0x54))
            : null;

    public TimeSpan? Rtd3EntryLatency =>
        ToUInt32(0x58) != 0
            ? TimeSpan.FromMicroseconds(ToUInt32(0x58))
            : null;

    [Flags]
    public enum OptionalAsynchronousEventsSupportedEnum : uint
    {
        FirmwareActivationNotices = 0x200,
        NamespaceAttributeNotices = 0x100,
    }

    public OptionalAsynchronousEventsSupportedEnum OptionalAsynchronousEventsSupported =>
        (OptionalAsynchronousEventsSupportedEnum)ToUInt32(0x5C);

    [Flags]
    public enum ControllerAttributesEnum : uint
    {
        NonOperationalPowerStatePermissiveMode = 0x02,
        A128BitHostIdentifier = 0x01
    }

    public ControllerAttributesEnum ControllerAttributes => (ControllerAttributesEnum)ToUInt32(0x60);

    /// <summary>
    /// Specifies the FRU globally unique identifier (FGUID) for the IEEE assigned FRU identifier.
    /// If the controller does not report a FGUID, then this field shall be cleared to 0h.
    /// If reporting a FGUID, this field may contain an identifier registered with the EUI-64
    /// or IEEE CID databases, maintained by the IEEE Registration Authority, or may contain
    /// an identifier obtained from the IEEE Registration Authority by the vendor. If the FGUID
    /// represents a 64-bit EUI-64 identifier, the identifier shall be in the most significant
    /// bytes and the remaining least significant bytes are cleared.
    /// </summary>
    public bool HasFruGloballyUniqueIdentifier => new BigInteger(ToData(0x70, 0x7f)) != 0;

    public byte[] FruGloballyUniqueIdentifier => ToData(0x70, 0x7f);

    [Flags]
    public enum OptionalAdminCommandSupportEnum : ushort
    {
        DoorbellBufferConfigCommand = 0x100,
        VirtualizationManagementCommand = 0x80,
        NVMe_MISendAndNVMe_MIReceiveCommands = 0x40,
        Directives = 0x20,
        DeviceSelfTestCommand = 0x10,
        NamespaceManagementAndNamespaceAttachmentCommands = 0x08,
        FirmwareCommitAndFirmwareImageDownloadCommands = 0x04,
        FormatNvmCommand = 0x02,
        SecuritySendAndSecurityReceiveCommands = 0x01
    }

    public OptionalAdminCommandSupportEnum OptionalAdminCommandSupport =>
        (OptionalAdminCommandSupportEnum)ToUInt16(0x100);

    public byte AbortCommandLimit => Data[0x102];

    public byte AsynchronousEventRequestLimit => Data[0x103];

    [Flags]
    public enum FirmwareUpdatesEnum : byte
    {
        FirmwareActivationWithoutAReset = 0x10,
        FirstFirmwareSlot1IsReadOnly = 0x01
    }

    public FirmwareUpdatesEnum FirmwareUpdates => (FirmwareUpdatesEnum)Data[0x104];

    /// <summary>
    /// Bits 1 to 3 hold the slot count. For example, 0x06 gives (0x06 &gt;&gt; 1) &amp; 7 = 3.
    /// The FirmwareUpdates flags read bits 0 and 4 of the same byte.
    /// </summary>
    public byte FirmwareSlotCount => (byte)((Data[0x104] >> 1) & 0x07);

    [Flags]
    public enum LogPageAttributesEnum : byte
    {
        SupportsTelemetryHostInitiatedAndTelemetryControllerInitiatedLogPagesAndSendingTelemetryLogNotices = 0x08,
        SupportsExtendedDataForGetLogPage = 0x04,
        SupportsCommandsSupportedAndEffectsLogPage = 0x02,
        SupportsSmartPerNamespace = 0x01
    }

    public LogPageAttributesEnum LogPageAttributes => (LogPageAttributesEnum)Data[0x105];

    public byte ErrorLogPageEntries => Data[0x106];

    public byte NumberOfPowerStatesSupported => Data[0x107];

    [Flags]
    public enum AdminVendorSpecificCommandConfigurationEnum : byte
    {
        StandardAdminVendorSpecificCommands = 0x01
    }

    public AdminVendorSpecificCommandConfigurationEnum AdminVendorSpecificCommandConfiguration =>
        (AdminVendorSpecificCommandConfigurationEnum)Data[0x108];

    [Flags]
    public enum AutonomousPowerStateTransitionAttributesEnum : byte
    {
        ControllerSupportsAutonomousPowerStateTransitions = 0x01,
    }

    public AutonomousPowerStateTransitionAttributesEnum AutonomousPowerStateTransitionAttributes =>
        (AutonomousPowerStateTransitionAttributesEnum)Data[0x109];

    /// <summary>
    /// Zero means no threshold is reported, so null is returned instead of a zero value.
    /// </summary>
    public ushort? WarningCompositeTemperatureThreshold =>
        ToUInt16(0x10A) != 0 ? ToUInt16(0x10A) : null;

    public ushort? CriticalCompositeTemperatureThreshold =>
        ToUInt16(0x10C) != 0 ? ToUInt16(0x10C) : null;

    /// <summary>
    /// The field counts 100 ms units. For example, 50 gives 5 seconds. Zero yields null.
    /// </summary>
    public TimeSpan? MaximumTimeForFirmwareActivation =>
        ToUInt16(0x10E) != 0 ? TimeSpan.FromMilliseconds(ToUInt16(0x10E) * 100) : null;

    /// <summary>
    /// This field indicates whether the controller supports the host memory buffer feature.
    /// If the controller supports the host memory buffer feature, then this field
    /// shall be set to a non-zero value.
    /// </summary>
    public bool HostMemoryBufferSupported => ToUInt32(0x110) != 0;

    /// <summary>
    /// This field indicates the preferred host memory buffer size in 4 KiB units.
    /// If the host memory buffer is supported, then this field shall be set to a non-zero value.
    /// Host software should not set this field to a value larger than the HMMAX field.
    /// </summary>
    public uint? HostMemoryBufferPreferredSize => ToUInt32(0x110) != 0 ? ToUInt32(0x110) : null;

    /// <summary>
    /// This field indicates the minimum host memory buffer size in 4 KiB units.
    /// If the host memory buffer is supported, then this field shall be set to a non-zero value.
    /// If the host memory buffer is supported, then the controller may use the entire size for performance reasons.
    /// Host software should not set this field to a value larger than the HMMAX field.
    /// </summary>
    public uint? HostMemoryBufferMinimumSize => ToUInt32(0x114) != 0 ? ToUInt32(0x114) : null;

    /// <summary>
    /// Contains the total non-volatile memory capacity of the NVM subsystem in bytes.
    /// This field is supported only if the Namespace Management and Namespace Attachment commands are supported
    /// (refer to Figure 110). If this page is for an NVMe Discovery controller,
    /// areas that are marked as reserved may contain information such as Entry Counter (EC).
    /// </summary>
    public BigInteger? TotalNvmCapacity
    {
        get
        {
            // Capacity is reported only when namespace management is flagged as supported;
            // otherwise null is returned, whatever the bytes hold.
            if (OptionalAdminCommandSupport
                .HasFlag(OptionalAdminCommandSupportEnum.NamespaceManagementAndNamespaceAttachmentCommands))
            {
                return ToBigInteger(0x118, 0x127);
            }

            return null;
        }
    }

    public BigInteger? UnallocatedNvmCapacity
    {
        get
        {
            // Gated on the same flag as TotalNvmCapacity.
            if (OptionalAdminCommandSupport
                .HasFlag(OptionalAdminCommandSupportEnum.NamespaceManagementAndNamespaceAttachmentCommands))
            {
                return ToBigInteger(0x128, 0x137);
            }

            return null;
        }
    }

    public class ReplayProtectedMemoryBlockSupportInfo : BinaryDataInfo
    {
        internal ReplayProtectedMemoryBlockSupportInfo(byte[] data)
            : base(data)
        {
        }

        /// <summary>
        /// Support depends only on the unit count held in bits 0 to 2.
        /// </summary>
        public bool IsSupported => NumberOfRpmbUnits > 0;

        public byte NumberOfRpmbUnits => (byte)(Data[0] & 0b0000_0111);

        public enum AuthenticationMethodsEnum : byte
        {
            HmacSha512 = 0b000,
        }

        public AuthenticationMethodsEnum AuthenticationMethod =>
            (AuthenticationMethodsEnum)((Data[0] & 0b0011_1000) >> 3);

        public bool TotalSizeSpecified => Data[2] != 0;

        /// <summary>
        /// Multiples of 128KiB
        /// </summary>
        public uint TotalSize
        {
            get
            {
                // A zero byte still reports one 128 KiB unit rather than zero; TotalSizeSpecified
                // distinguishes the two cases. A byte of 4 gives 4 * 131072 = 524288.
                if (Data[2] == 0)
                    return 128 * 1024;
                return Data[2] * 128u * 1024;
            }
        }

        public bool AccessSizeSpecified => Data[3] != 0;

        /// <summary>
        /// Multiples of 512B
        /// </summary>
        public uint AccessSize
        {
            get
            {
                // As with TotalSize, zero falls back to one 512-byte unit. A byte of 8 gives 4096.
                if (Data[3] == 0)
                    return 512;
                return Data[3] * 512u;
            }
        }
    }

    public ReplayProtectedMemoryBlockSupportInfo ReplayProtectedMemoryBlockSupport => new(ToData(0x138, 0x13B));

    /// <summary>
    /// This field contains a value that indicates the NVMe qualified name string for the NVM subsystem
    /// using UTF-8 character codes. The NVMe Qualified Name string is defined in NVMe Base Specification.
    /// The host shall not make any assumption about a minimum or maximum size of this value.
    /// If SUBNQN field contains an NVMe Qualified Name string provided by an enterprise defining
    /// the component, then the host shall consider this component unique.                      Otherwise,
    /// if SUBNQN is clear to zero or contains anything else, but does not contain a SerialNumber,
    /// the host shall use the combination of the PCI Vendor ID, Subsystem PCI Vendor ID, Serial Number;
    /// as identifying attributes.
    /// </summary>
    public string? NvmSubsystemNvmeQualifiedName => Encoding.UTF8.GetString(ToNullTerminatedData(0x300, 0x3FF));

    /// <summary>
    /// This region is reserved for queue elements used in an implementation specific manner.
    /// <b>Undocumented: appears to contain OS information</b>
    /// </summary>
    public byte[] NvmeOverFabrics => ToData(0x700, 0x7FF);

    /// <summary>
    /// Contains the power state descriptor array.
    /// Each power state descriptor is 32 bytes in size.
    /// Defined in Figure 134.
    /// The fields related to NOP in this data structure are defined relative to the NVMe Management Interface (NVMe-MI).
    /// NVMe-MI Power States: Refer to the NVMe Management Interface (NVMe-MI)
    /// for mappings from the power state fields of this data structure to related command parameters.
    /// </summary>
    [DebuggerDisplay("={" + nameof(ToString) + "()}")]
    public class PowerStateDescriptorInfo : BinaryDataInfo
    {
        public PowerStateDescriptorInfo(byte[] data)
            : base(data)
        {
        }

        public double? ActivePowerScaleWatts => ToDataBits(182, 183)[0] switch
        {
            1 => 0.0001,
            2 => 0.01,
            _ => null,
        };

        public byte ActivePowerWorkload => ToDataBits(176, 178)[0];

        public double? ActivePowerWatts
        {
            get
            {
                // The raw value is multiplied by the scale from bits 182 and 183. For example, 250
                // at scale 0.01 gives 2.5 W. A zero value or an unknown scale yields null.
                var activePower = ToUInt16(0, ToDataBits(160, 175));
                if (activePower == 0 || ActivePowerScaleWatts == null)
                    return null;
                return activePower * ActivePowerScaleWatts.Value;
            }
        }

        public double? IdlePowerScaleWatts => ToDataBits(150, 151)[0] switch
        {
            1 => 0.0001,
            2 => 0.01,
            _ => null,
        };

        public double? IdlePowerWatts
        {
            get
            {
                // Same scaling as active power, using the scale bits 150 and 151.
                var idlePower = ToUInt16(0, ToDataBits(128, 143));
                if (idlePower == 0 || IdlePowerScaleWatts == null)
                    return null;
                return idlePower * IdlePowerScaleWatts.Value;
            }
        }

        /// <summary>
        /// 0 highest, 31 lowest
        /// </summary>
        public byte RelativeWriteLatency => ToDataBits(120, 124)[0];

        /// <summary>
        /// 0 highest, 31 lowest
        /// </summary>
        public byte RelativeWriteThroughput => ToDataBits(112, 116)[0];

        /// <summary>
        /// 0 highest, 31 lowest
        /// </summary>
        public byte RelativeReadLatency => ToDataBits(104, 108)[0];

        /// <summary>
        /// 0 highest, 31 lowest
        /// </summary>
        public byte RelativeReadThroughput => ToDataBits(96, 100)[0];

        public TimeSpan? ExitLatency
        {
            get
            {
                // The raw value counts microseconds. For example, 1500 gives 1.5 ms. Zero means
                // not reported and yields null.
                var result = ToUInt32(0, ToDataBits(64, 95));
                if (result == 0)
                    return null;
                return TimeSpan.FromMilliseconds(0.001 * result);
            }
        }

        public TimeSpan? EntryLatency
        {
            get
            {
                var result = ToUInt32(0, ToDataBits(32, 63));
                if (result == 0)
                    return null;
                return TimeSpan.FromMilliseconds(0.001 * result);
            }
        }

        public bool NonOperationalState => IsBitSet(25);

        public double MaxPowerScale => IsBitSet(24) ? 0.0001 : 0.01;

        public double? MaximumPowerWatts
        {
            get
            {
                // Bit 24 picks the scale. For example, 900 at 0.01 gives 9 W.
                var maxPower = ToUInt16(0);
                if (maxPower == 0)
                    return null;
                return maxPower * MaxPowerScale;
            }
        }

        public override string ToString()
        {
            var result = new StringBuilder();
            if (NonOperationalState)
            {
                result.Append("(Non-operating)");
            }
            else
            {
                result.Append("(Operating)");
            }

            if (ActivePowerWatts.HasValue)
            {
                result.Append($" Active: {ActivePowerWatts} W");
            }

            if (IdlePowerWatts.HasValue)
            {
                result.Append($" Idle: {IdlePowerWatts} W");
            }

            if (MaximumPowerWatts.HasValue)
            {
                result.Append($" Maximum: {MaximumPowerWatts} W");
            }

            return result.ToString();
        }
    }

    public IEnumerable<PowerStateDescriptorInfo> PowerStates
    {
        get
        {
            // The stored count is zero-based, so one is added. For example, a stored value of 4
            // yields 5 descriptors. The count is capped at 32 because the descriptor array holds
            // 32 entries of 32 bytes (0x800 to 0xBFF), which the length check in the constructor
            // keeps inside the buffer.
            var count = NumberOfPowerStatesSupported + 1;
            if (count > 32)
            {
                count = 32;
            }

            var start = 0x800;
            var len = 32;
            // Descriptors are built lazily, only as the caller enumerates. The second descriptor
            // spans 0x820 to 0x83F, since each end offset is inclusive (start + 31).
            for (int i = 0; i < count; i++)
            {
                var end = start + len - 1;
                yield return new PowerStateDescriptorInfo(ToData(start, end));
                start += len;
            }
        }
    }

    public enum SglSupportEnum : byte
    {
        NotSupported = 0,
        SupportedNoAlignmentNoGranularity = 1,
        SupportedWithAlignmentAndGranularity = 2,
    }

    /// <summary>
    /// Indicates the scatter gather list support.
    /// </summary>
    public SglSupportEnum SglSupport => (SglSupportEnum)(Data[0x0218] & 0b11);


    [Flags]
    public enum SglSupportAttributesEnum : uint
    {
        /// <summary>
        /// The use of this address offset in the SGL Data Block descriptor is Reserved.
        /// </summary>
        SupportsAddressFieldSpecifyingOffset = 0b0001_0000_0000_0000_0000_0000,

        SupportsUseOfMptrContainingSglDescriptor = 0b0000_1000_0000_0000_0000_0000,

        /// <summary>
        /// SGLs are not restricted to describe the exact amount of data required; additional capacity is allowed.
        /// This is a positive statement of reserved bit 18.
        /// </summary>
        SglLengthCanBeGreaterThanTheAmountOfDataToTransfer = 0b0000_0100_0000_0000_0000_0000,

        SupportedUseOfByteAlignedContiguousPhysicalBufferOfMetadata = 0b0000_0010_0000_0000_0000_0000,

        SupportedSglBitBucketDescriptor = 0b0000_0001_0000_0000_0000_0000,

        KeyedSglDataBlockDescriptor = 0b0000_0000_0000_0000_0100,
    }

    /// <summary>
    /// The full 32 bits at 0x218 are cast, so the two low bits read by SglSupport are included here
    /// too.
    /// </summary>
    public SglSupportAttributesEnum SglSupportAttributes => (SglSupportAttributesEnum)ToUInt32(0x0218);

    public ushort? AtomicWriteUnitNormal => ToUInt16(0x20E) != 0 ? ToUInt16(0x20E) : null;

    /// <summary>
    /// When this is true, AtomicWriteUnitNormal also returns 65535, because only zero maps to null.
    /// </summary>
    public bool AtomicWritesAllCommands => ToUInt16(0x20E) == 0xFFFF;

    public ushort? AtomicWriteUnitPowerFail => ToUInt16(0x210) != 0 ? ToUInt16(0x210) : null;

    public bool NvmVendorSpecificCommandsAreStandard => IsBitSet(0x212, 0);

    public ushort? AtomicCompareAndWriteUnit => ToUInt16(0x214) != 0 ? ToUInt16(0x214) : null;

    public bool CompareAndWriteSupported => ToUInt16(0x214) > 0;

    [Flags]
    public enum SanitizeCapabilitiesEnum : int
    {
        ControllerSupportsTheOverwriteSanitize = 0x04,
        ControllerSupportsTheBlockEraseSanitizeOperation = 0x02,
        ControllerSupportsTheCryptoEraseSanitizeOperation = 0x01
    }

    /// <summary>
    /// Any non-zero value in the 32-bit field counts as support, including bits the enum does not
    /// name.
    /// </summary>
    public bool SanitizeSupported => ToUInt32(0x148) != 0;

    public SanitizeCapabilitiesEnum SanitizeCapabilities => (SanitizeCapabilitiesEnum)ToUInt32(0x148);

    [DebuggerDisplay("={" + nameof(ToString) + "()}")]
    public class EntrySizeInfo
    {
        private readonly byte _value;

        internal EntrySizeInfo(byte value)
        {
            _value = value;
        }

        /// <summary>
        /// Two to the power of this is the max entry size
        /// </summary>
        public ushort Maximum
        {
            get
            {
                // The high nibble is the exponent of the maximum size and the low nibble the
                // exponent of the required size. For example, 0x64 gives Maximum 64 and Required
                // 16. A nibble's largest value, 15, gives 32768, which still fits a ushort.
                var maximum = (_value & 0b1111_0000) >> 4;
                return (ushort)Math.Pow(2, maximum);
            }
        }

        /// <summary>
        /// Two to the power of this is the required size
        /// </summary>
        public ushort Required
        {
            get
            {
                var required = _value & 0b0000_1111;
                return (ushort)Math.Pow(2, required);
            }
        }

        public override string ToString()
        {
            return $"Maximum: {Maximum}, Required: {Required}";
        }
    }

    public EntrySizeInfo SubmissionQueueEntrySize => new(Data[512]);

    public EntrySizeInfo CompletionQueueEntrySize => new(Data[513]);

    /// <summary>
    /// This field defines the command queueing capabilities of the NVM subsystem.
    /// This field indicates the maximum number of commands that should be outstanding
    /// for an I/O Submission Queue at any point in time. The host may violate this limit
    /// when requests are aborted (refer to section 1.3.29), to enable expedited completions.
    /// This field only applies to I/O Submission Queues created with the High Priority
    /// queue scheduling mechanism defined in section 1.1.4.1. The value provided may depend
    /// on whether the host is using Weighted Round Robin with Urgent Priority Class for scheduling queues.
    /// A value of 0h indicates that no information is provided about this limit.
    /// </summary>
    public ushort? MaximumOutstandingCommands => ToUInt16(0x0202) != 0 ? ToUInt16(0x0202) : null;

    public uint NumberOfNamespaces => ToUInt32(0x204);

    [Flags]
    public enum OptionalNvmCommandSupportEnum : ushort
    {
        ControllerSupportsTimestampFeature = 0b0100_0000,

        ControllerSupportsReservations = 0b0010_0000,

        ControllerSupportsSaveFieldNonZeroInSetFeaturesAndSelectFieldNonZeroInGetFeatures = 0b0001_0000,

        ControllerSupportsWriteZeroesCommand = 0b0000_1000,

        ControllerSupportsDatasetManagementCommand = 0b0000_0100,

        ControllerSupportsWriteUncorrectableCommand = 0b0000_0010,

        ControllerSupportsCompareCommand = 0b0000_0001,
    }

    public OptionalNvmCommandSupportEnum OptionalNvmCommandSupport => (OptionalNvmCommandSupportEnum)ToUInt16(520);

    public bool FusedOperationSupported => IsBitSet(0x20A, 0x20B, 0);

    [Flags]
    public enum FormatNvmAttributesEnum : byte
    {
        CryptographicEraseSupportedPartOfSecureErase = 0b0000_0100,

        SecureEraseFunctionalityAppliesToAllNamespaces = 0b0000_0010,

        FormatOperationAppliesToAllNamespaces = 0b0000_0001,
    }

    public FormatNvmAttributesEnum FormatNvmAttributes => (FormatNvmAttributesEnum)Data[0x20C];

    public bool VolatileWriteCache => IsBitSet(0x20D, 0);

    [Flags]
    public enum HostControlledThermalManagementAttributesEnum : byte
    {
        ControllerSupportsHostControlledThermalManagement = 0x01
    }

    public HostControlledThermalManagementAttributesEnum HostControlledThermalManagementAttributes =>
        (HostControlledThermalManagementAttributesEnum)ToUInt16(0x142);

    public ushort? MinimumThermalManagementTemperatureKelvin =>
        ToUInt16(0x144) != 0 ? ToUInt16(0x144) : null;

    public ushort? MaximumThermalManagementTemperatureKelvin =>
        ToUInt16(0x146) != 0 ? ToUInt16(0x146) : null;

    /// <summary>
    /// The field counts minutes. It is reported only when the self-test command is flagged as
    /// supported.
    /// </summary>
    public TimeSpan? ExtendedDeviceSelfTestTime =>
        OptionalAdminCommandSupport.HasFlag(OptionalAdminCommandSupportEnum.DeviceSelfTestCommand)
            ? TimeSpan.FromMinutes(ToUInt16(0x13C))
            : null;

    public enum DeviceSelfTestOptionEnum : int
    {
        OneDeviceSelfTestOperationInProgressAtATime = 0b0000_000_0,

        OneDeviceSelfTestOperationPerControllerAtATime = 0b0000_000_1,
    }

    public DeviceSelfTestOptionEnum? DeviceSelfTestOption
    {
        get
        {
            // Without self-test support, the option byte is not interpreted.
            if (!OptionalAdminCommandSupport.HasFlag(OptionalAdminCommandSupportEnum.DeviceSelfTestCommand))
                return null;

            if (IsBitSet(0x13E, 0))
            {
                return DeviceSelfTestOptionEnum.OneDeviceSelfTestOperationInProgressAtATime;
            }
            else
            {
                return DeviceSelfTestOptionEnum.OneDeviceSelfTestOperationPerControllerAtATime;
            }
        }
    }

    public enum FirmwareUpdateGranularityOptionsEnum : int
    {
        NoInformationProvided = 0b0000_0000,

        GranularityInformationProvided = 0b0000_0001,

        NoRestriction = 0b0000_0010,
    }

    /// <summary>
    /// The raw byte is folded into three cases. 0x00 and 0xFF are the two special values, and any
    /// other value means the byte itself is a granularity count.
    /// </summary>
    public FirmwareUpdateGranularityOptionsEnum FirmwareUpdateGranularityOptions => Data[0x13F] switch
    {
        0b0000_0000 => FirmwareUpdateGranularityOptionsEnum.NoInformationProvided,
        0b1111_1111 => FirmwareUpdateGranularityOptionsEnum.NoRestriction,
        _ => FirmwareUpdateGranularityOptionsEnum.GranularityInformationProvided,
    };

    public uint? FirmwareUpdateGranularity =>
        FirmwareUpdateGranularityOptions.HasFlag(FirmwareUpdateGranularityOptionsEnum
                .GranularityInformationProvided)
            ? Data[0x13F] * 4096u
            : null;

    /// <summary>
    /// This field indicates whether the controller supports the keep alive feature.
    /// If the controller supports keep alive, then this field shall be a
    /// non-zero value and indicate the granularity in 100ms units.
    /// If the controller does not support the keep alive feature,
    /// then this field shall be cleared to 0h.
    /// </summary>
    public bool KeepAliveSupported => ToUInt16(0x140) > 0;

    /// <summary>
    /// The field counts 100 ms units. For example, 10 gives 1 second.
    /// </summary>
    public TimeSpan? KeepAliveSupportGranularity =>
        KeepAliveSupported ? TimeSpan.FromMilliseconds(ToUInt16(0x140) * 100) : null;

    public override string ToString()
    {
        // A null model or serial is concatenated as empty text.
        var result = ModelNumber + " - " + SerialNumber;
        if (Version == null)
        {
            result += " (v1.0 or v1.1)";
        }
        else
        {
            result = result + " (v" + Version + ")";
        }

        return result;
    }
}
