/*
 * Decodes the fixed 512-byte SMART data, threshold and summary error log blocks into managed
 * structures, and encodes the summary error log back into a block. Each public block struct has a
 * private or internal *_Marshal twin whose packed layout mirrors the bytes. FromNative maps the
 * block onto that twin with Marshal.PtrToStructure, converts codes into enums and TimeSpans, and
 * sums all 512 bytes to check the checksum. FromBytes pins a managed array and passes its address
 * to FromNative. Nested error-log records convert field by field through ToManaged and
 * FromManaged, and two static helpers turn raw status bytes into enum values.
 */
using CyriLio.Interfaces;
using CyriLio.Util;
using CyriLio.Util.Memory;
using BelviRo.Extensions;
using Serilog;
using Serilog.Context;
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace CyriLio
{
    public partial class Smart
    {
        #region Private Fields

        /// <summary>
        /// Logger shared by every Smart instance and nested struct, tagged with the Smart source
        /// context; the device statistics parser writes its revision warning through it.
        /// </summary>
        private static readonly ILogger _logger = Log.ForContext<Smart>();
        #endregion

        #region Enums
        /// <summary>
        /// Bits taken directly from the offline data collection capability byte; each named bit can
        /// be tested on its own with a mask or HasFlag.
        /// </summary>
        [Serializable]
        [Flags]
        public enum OfflineDataCollectionCapabilities : byte
        {
            ExecuteOffLineImmediate = 0x01,
            Vendor1 = 0x02,
            AbortRestartOfflineByHost = 0x04,
            OffLineReadScanning = 0x08,
            SelfTest = 0x10,
            ConveyanceSelfTest = 0x20,
            SelectiveSelfTest = 0x40,
            Reserved = 0x80
        }

        /// <summary>
        /// Members are sequential status codes, not independent bits. A raw byte reaches this type
        /// only through ToOfflineDataCollectionStatusFlags, which folds several byte values onto
        /// some members.
        /// </summary>
        [Serializable]
        [Flags]
        public enum OfflineDataCollectionStatusFlags
        {
            NeverStartted = 0,
            Reserved1 = 1,
            CompletedWithoutError = 2,
            InProgress = 3,
            SuspendedByInterruptingCommand = 4,
            AbortedByInterruptingCommand = 5,
            AbortedByDeviceWithFatalError = 6,
            Reserved2 = 7,
            Vendor1 = 8,
            Reserved3 = 9,
            Reserved4 = 10,
            Reserved5 = 11,
            Vendor2 = 12
        }

        /// <summary>
        /// Four-bit self-test result codes. FromNative casts one nibble of the status byte straight
        /// to this type, so every value from 0x00 to 0x0F has a named member.
        /// </summary>
        [Serializable]
        [Flags]
        public enum SelfTestExecutionStatusValues : byte
        {
            PreviousCompletedNoErorrOrNoTestRun = 0x00,
            AbortedByHost = 0x01,
            InterruptedWithHardwareSoftwareReset = 0x02,
            FatalErrorTestAborted = 0x03,
            CompletedWithUnknownTestElementFailure = 0x04,
            CompletedWithElectricalElementFailure = 0x05,
            CompletedWithServoElementFailure = 0x06,
            CompletedWithReadElementFailure = 0x07,
            CompletedWithTestElementFailureAndHandlingDamage = 0x08,
            Reserved1 = 0x09,
            Reserved2 = 0x0A,
            Reserved3 = 0x0B,
            Reserved4 = 0x0C,
            Reserved5 = 0x0D,
            Reserved6 = 0x0E,
            InProgress = 0x0F
        }

        /// <summary>
        /// Two-byte capability word copied unchanged from the SmartCapability field; only its two
        /// lowest bits have a named meaning other than reserved.
        /// </summary>
        [Serializable]
        [Flags]
        public enum SmartCapabilityFlags : ushort
        {
            SmartAutoSaveOnPowerModeSwitch = 0x0001,
            SmartEnableDisableAndAttributeAutosaveSupported = 0x0002,
            Reserved1 = 0x0004,
            Reserved2 = 0x0008,
            Reserved3 = 0x0010,
            Reserved4 = 0x0020,
            Reserved5 = 0x0040,
            Reserved6 = 0x0080,
            Reserved7 = 0x0100,
            Reserved8 = 0x0200,
            Reserved9 = 0x0400,
            Reserved10 = 0x0800,
            Reserved11 = 0x1000,
            Reserved12 = 0x2000,
            Reserved13 = 0x4000,
            Reserved14 = 0x8000
        }

        /// <summary>
        /// Log addresses used with the SMART log commands; several share numeric values with
        /// GeneralPurposeLogAddresses further down.
        /// </summary>
        public enum SmartLogAddresses : byte
        {
            LogDirectory = 0x00,
            SummarySmartErrorLog = 0x01,
            ComprehensiveSmartErrorLog = 0x02,
            DeviceStatisticsLog = 0x04,
            SmartSelfTestLog = 0x06,
            SelectiveSelfTestLog = 0x09,
            LpsMisalignmentLog = 0x0D,
            IdentifyDeviceData = 0x30,
            SctCommandStatus = 0xE0,
            SctDataTransfer = 0xE1
        }

        /// <summary>
        /// Per-attribute status word, read from the two bytes that follow the attribute ID in each
        /// slot.
        /// </summary>
        [Serializable]
        [Flags]
        public enum StatusFlags : ushort
        {
            PreFailAdvisory = 0x0001,
            OnLineDataCollection = 0x0002,
            Vendor1_Performance = 0x0004,
            Vendor2_ErrorRate = 0x0008,
            Vendor3_EventCount = 0x0010,
            Vendor4_SelfPreserving = 0x0020,
            Reserved1 = 0x0040,
            Reserved2 = 0x0080,
            Reserved3 = 0x0100,
            Reserved4 = 0x0200,
            Reserved5 = 0x0400,
            Reserved6 = 0x0800,
            Reserved7 = 0x1000,
            Reserved8 = 0x2000,
            Reserved9 = 0x4000,
            Reserved10 = 0x8000
        }
        #endregion Enums

        #region Smart

        #region Vendor Attributes
        /// <summary>
        /// One 12-byte attribute slot: ID (1), Status (2), Value (1), Minimum (1), Raw (6) and
        /// Reserved (1). The slot is packed with no padding, so 30 slots fill exactly bytes 2 to
        /// 361 of the data block.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        [System.Diagnostics.DebuggerDisplay("{ID}: {Value} [RAW = {RawValue}]")]
        public struct SMART_VENDOR_ATTRIBUTE
        {
            public byte ID;
            public StatusFlags Status;
            public byte Value;
            public byte Minimum;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
            public byte[] Raw;
            public byte Reserved;
        }

        /// <summary>
        /// One 12-byte threshold slot, matched to an attribute by ID; 30 of them follow the
        /// two-byte version in the threshold block.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        [System.Diagnostics.DebuggerDisplay("{ID}: {Value} [RAW = {RawValue}]")]
        public struct SMART_VENDOR_THRESHOLD
        {
            public byte ID;
            public byte Value;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public byte[] Reserved;
        }
        #endregion Vendor Attributes

        #region Data
        /// <summary>
        /// Byte-exact image of the SMART data block, used only as a PtrToStructure target. Its
        /// offsets are VendorVersion at 0, attributes at 2..361 (2 + 30 × 12 = 362), offline status
        /// at 362, self-test status at 363, completion seconds at 364, capability byte at 367,
        /// capability word at 368 and error logging byte at 370. FromNative also reads the 363 and
        /// 370 offsets directly from the pointer.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct SMART_ATTRIBUTE_DATA_Marshal
        {
            public ushort VendorVersion;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
            public SMART_VENDOR_ATTRIBUTE[] VendorAttributes;

            public byte OfflineDataCollectionStatus;
            public byte SelfTestExecutionStatus;
            public ushort ToCompleteOfflineDataCollectionSeconds;
            public byte Vendor1;
            public byte OfflineDataCollectionCapability;
            public ushort SmartCapability;
            public byte ErrorLogging;
            public byte Vendor2;
            public byte ShortSelfTestPollingTimeMinutes;
            public byte ExtendedSelfTestPollingTimeMinutes1;
            public byte ConveyanceSelfTestPollingTimeMinutes;
            public ushort ExtendedSelfTestPollingTimeMinutes2;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public byte[] Reserved1;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 124)]
            public byte[] Vendor3;

            public byte Checksum;
        }

        /// <summary>
        /// Managed view of the SMART data block. Only FromNative or FromBytes fill it, and the
        /// struct has no path that writes it back to a block.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Size = 512)]
        public struct SMART_ATTRIBUTE_DATA : IFromNative
        {
            public ushort VendorVersion;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
            public SMART_VENDOR_ATTRIBUTE[] VendorAttributes;

            public OfflineDataCollectionStatusFlags OfflineDataCollectionStatus;
            public float SelfTestPercentRemaining;
            public SelfTestExecutionStatusValues SelfTestExecutionStatus;
            public TimeSpan ToCompleteOfflineDataCollection;
            public byte Vendor1;
            public OfflineDataCollectionCapabilities OfflineDataCollectionCapability;
            public SmartCapabilityFlags SmartCapability;

            /// <summary>
            /// Set if SMART Error Logging supported
            /// </summary>
            public bool ErrorLoggingSupported;

            public byte Vendor2;
            public TimeSpan ShortSelfTestRecommendedPolling;
            public TimeSpan ExtendedSelfTestRecommendedPolling;
            public TimeSpan ConveyanceSelfTestRecommendedPolling;
            public byte[] Reserved1;
            public byte[] Vendor3;

            public bool IsChecksumValid;
            public bool IsAllZeros;
            /// <summary>
            /// Copy of the full 512 input bytes, so callers can inspect fields this struct does not
            /// decode.
            /// </summary>
            public byte[] FromRawData { get; set; }

            #region IFromNative Members
            public void FromNative(IntPtr ThePtr)
            {
                // ThePtr must address at least 512 readable bytes, because besides this structured
                // copy the method reads bytes 363, 370 and all 512 bytes directly.
                var TheValue = Marshal.PtrToStructure<SMART_ATTRIBUTE_DATA_Marshal>(ThePtr);
                this.VendorVersion = TheValue.VendorVersion;
                // Slots with ID 0 are empty and are dropped. The array length is therefore the
                // number of populated attributes (0 to 30), and the original slot positions are
                // not kept.
                this.VendorAttributes = TheValue.VendorAttributes.Where(va => va.ID != 0x00).ToArray();
                this.OfflineDataCollectionStatus = ToOfflineDataCollectionStatusFlags(TheValue.OfflineDataCollectionStatus);
                // Byte 363 is the self-test status byte. One nibble of it, times ten, gives the
                // percentage (a nibble of 3 becomes 30.0), and the next line casts its other
                // nibble to the execution status code.
                this.SelfTestPercentRemaining = (ThePtr.GetNibbleAt(363, 0) * 10.0f);
                this.SelfTestExecutionStatus = (SelfTestExecutionStatusValues)ThePtr.GetNibbleAt(363, 4);
                this.ToCompleteOfflineDataCollection = TimeSpan.FromSeconds(TheValue.ToCompleteOfflineDataCollectionSeconds);
                this.OfflineDataCollectionCapability = (OfflineDataCollectionCapabilities)TheValue.OfflineDataCollectionCapability;
                this.SmartCapability = (SmartCapabilityFlags)TheValue.SmartCapability;
                // Only bit 0 of the error logging byte at offset 370 is tested; the other seven
                // bits are ignored.
                this.ErrorLoggingSupported = ((ThePtr.GetByteAt(370) & 0x01) == 0x01);
                this.ShortSelfTestRecommendedPolling = TimeSpan.FromMinutes(TheValue.ShortSelfTestPollingTimeMinutes);
                // The one-byte extended polling time uses 0xFF to defer to the 16-bit field. A
                // byte of 0x5A gives 90 minutes, while a byte of 0xFF with a 16-bit value of 300
                // gives 300 minutes.
                this.ExtendedSelfTestRecommendedPolling = (TheValue.ExtendedSelfTestPollingTimeMinutes1 != 0xFF
                    ? TimeSpan.FromMinutes(TheValue.ExtendedSelfTestPollingTimeMinutes1)
                    : TimeSpan.FromMinutes(TheValue.ExtendedSelfTestPollingTimeMinutes2));
                this.ConveyanceSelfTestRecommendedPolling = TimeSpan.FromMinutes(TheValue.ConveyanceSelfTestPollingTimeMinutes);
                this.Reserved1 = TheValue.Reserved1;
                this.Vendor3 = TheValue.Vendor3;
                // Starts true and is cleared by the first non-zero byte below. An unpopulated
                // all-zero buffer, which also passes the checksum test, can then be told apart
                // from real data.
                this.IsAllZeros = true;

                uint Sum = 0;
                var TheBytes = ThePtr.GetBytes(0, 512);
                this.FromRawData = TheBytes;
                foreach (var i in TheBytes)
                {
                    if (i > 0) this.IsAllZeros = false;

                    Sum += i;
                }

                // The block passes when all 512 bytes, checksum byte included, sum to a multiple
                // of 256. For example, a total of 0x7E00 passes and 0x7E01 fails.
                this.IsChecksumValid = ((Sum & 0xFF) == 0x00);
            }

            /// <summary>
            /// Accepts arrays of 512 bytes or more and decodes only the first 512. The array is
            /// pinned so its address stays fixed while FromNative reads it, and the handle is freed
            /// even if decoding throws.
            /// </summary>
            public void FromBytes(byte[] TheBytes)
            {
                if (TheBytes.Length >= this.SizeOf())
                {
                    var TheGcHandle = GCHandle.Alloc(TheBytes, GCHandleType.Pinned);

                    try
                    {
                        var Ptr = Marshal.UnsafeAddrOfPinnedArrayElement(TheBytes, 0);
                        this.FromNative(Ptr);
                    }
                    finally
                    {
                        TheGcHandle.Free();
                    }
                }
                else
                {
                    // A shorter array is not decoded. The three arrays become empty rather than
                    // null, every other field keeps its current value, and IsChecksumValid is not
                    // recomputed.
                    this.VendorAttributes = new SMART_VENDOR_ATTRIBUTE[0];
                    this.Reserved1 = new byte[0];
                    this.Vendor3 = new byte[0];
                }
            }

            /// <summary>
            /// The explicit interface member forwards to SizeOf, so both report the same 512.
            /// </summary>
            int IFromNative.FromSizeOf()
            {
                return this.SizeOf();
            }

            #endregion IFromNative Members

            public int SizeOf() => 512;
        }
        #endregion Data

        #region Threshold
        /// <summary>
        /// Byte image of the threshold block: 2 + 30 × 12 + 18 + 131 + 1 = 512, with the checksum
        /// on the last byte.
        /// </summary>
        private struct SMART_THRESHOLD_DATA_Marshal
        {
            public ushort VendorVersion;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
            public SMART_VENDOR_THRESHOLD[] VendorThresholds;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 18)]
            public byte[] Reserved1;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 131)]
            public byte[] Vendor1;

            public byte Checksum;
        }

        [Serializable]
        [StructLayout(LayoutKind.Sequential, Size = 512)]
        public struct SMART_THRESHOLD_DATA : IFromNative
        {
            public ushort VendorVersion;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
            public SMART_VENDOR_THRESHOLD[] VendorThresholds;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 18)]
            public byte[] Reserved1;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 131)]
            public byte[] Vendor1;

            [MarshalAs(UnmanagedType.I1)]
            public bool IsChecksumValid;
            public byte[] FromRawData { get; set; }

            /// <summary>
            /// Same decoding pattern as the data block, without all-zero tracking; ThePtr must
            /// cover 512 readable bytes.
            /// </summary>
            public void FromNative(IntPtr ThePtr)
            {
                var TheValue = Marshal.PtrToStructure<SMART_THRESHOLD_DATA_Marshal>(ThePtr);
                this.VendorVersion = TheValue.VendorVersion;
                // Thresholds with ID 0 are unused and removed, so entries have to be matched to
                // attributes by ID, not by array position.
                this.VendorThresholds = TheValue.VendorThresholds.Where(vt => vt.ID > 0x00).ToArray();
                this.Reserved1 = TheValue.Reserved1;
                this.Vendor1 = TheValue.Vendor1;

                uint Sum = 0;
                var TheBytes = ThePtr.GetBytes(0, 512);
                this.FromRawData = TheBytes;
                foreach (var i in TheBytes)
                {
                    Sum += i;
                }

                this.IsChecksumValid = ((Sum & 0xFF) == 0x00);
            }

            /// <summary>
            /// Same rules as the data block's FromBytes: 512 bytes or more are pinned and decoded,
            /// and a shorter array only leaves the three arrays empty.
            /// </summary>
            public void FromBytes(byte[] TheBytes)
            {
                if (TheBytes.Length >= this.SizeOf())
                {
                    var TheGcHandle = GCHandle.Alloc(TheBytes, GCHandleType.Pinned);

                    try
                    {
                        var Ptr = Marshal.UnsafeAddrOfPinnedArrayElement(TheBytes, 0);
                        this.FromNative(Ptr);
                    }
                    finally
                    {
                        TheGcHandle.Free();
                    }
                }
                else
                {
                    this.VendorThresholds = new SMART_VENDOR_THRESHOLD[0];
                    this.Reserved1 = new byte[0];
                    this.Vendor1 = new byte[0];
                }
            }

            int IFromNative.FromSizeOf()
            {
                return this.SizeOf();
            }

            public int SizeOf() => 512;
        }
        #endregion Threshold

        #endregion Smart

        /// <summary>
        /// Maps the raw offline data collection status byte to a code. Bit 7 is ignored for 0x00,
        /// 0x02, 0x04, 0x05 and 0x06, so 0x82 and 0x02 both give CompletedWithoutError. The values
        /// 0x81 and 0x83 get their own reserved codes, 0x87 to 0xBF map to Reserved5, and 0xC0 to
        /// 0xFF fall through to Vendor2.
        /// </summary>
        public static OfflineDataCollectionStatusFlags ToOfflineDataCollectionStatusFlags(byte TheValue)
        {
            switch (TheValue)
            {
                case 0x00:
                case 0x80:
                    return OfflineDataCollectionStatusFlags.NeverStartted;
                case 0x01:
                    return OfflineDataCollectionStatusFlags.Reserved1;
                case 0x02:
                case 0x82:
                    return OfflineDataCollectionStatusFlags.CompletedWithoutError;
                case 0x03:
                    return OfflineDataCollectionStatusFlags.InProgress;
                case 0x04:
                case 0x84:
                    return OfflineDataCollectionStatusFlags.SuspendedByInterruptingCommand;
                case 0x05:
                case 0x85:
                    return OfflineDataCollectionStatusFlags.AbortedByInterruptingCommand;
                case 0x06:
                case 0x86:
                    return OfflineDataCollectionStatusFlags.AbortedByDeviceWithFatalError;
                // Relational patterns cover whole ranges; for example, 0x10 gives Reserved2 and
                // 0x50 gives Vendor1.
                case >= 0x07 and <= 0x3F:
                    return OfflineDataCollectionStatusFlags.Reserved2;
                case >= 0x40 and <= 0x7F:
                    return OfflineDataCollectionStatusFlags.Vendor1;
                case 0x81:
                    return OfflineDataCollectionStatusFlags.Reserved3;
                case 0x83:
                    return OfflineDataCollectionStatusFlags.Reserved4;
                case >= 0x87 and <= 0xBF:
                    return OfflineDataCollectionStatusFlags.Reserved5;
                default:
                    return OfflineDataCollectionStatusFlags.Vendor2;
            }
        }

        #region Error Logging
        [Serializable]
        public struct ERROR_LOG_INPUT_REGISTERS
        {
            public byte DeviceControl;
            public byte Feature;
            public byte SectorCount;
            public byte LbaLow;
            public byte LbaMid;
            public byte LbaHigh;
            public byte Device;
            public byte Command;
        }

        [Serializable]
        public struct ERROR_LOG_OUTPUT_REGISTERS
        {
            public byte ErrorRegister;
            public byte SectorCount;
            public byte LbaLow;
            public byte LbaMid;
            public byte LbaHigh;
            public byte Device;
            public byte Status;
        }

        /// <summary>
        /// Wire form of one command record: input registers followed by a four-byte millisecond
        /// timestamp. ToManaged and FromManaged convert between that count and a TimeSpan.
        /// </summary>
        internal struct ERROR_LOG_COMMAND_Marshal : IToManaged<ERROR_LOG_COMMAND>, IFromManaged<ERROR_LOG_COMMAND>
        {
            public ERROR_LOG_INPUT_REGISTERS Registers;

            /// <summary>
            /// This is the lifetime timestamp of the command in milliseconds
            /// </summary>
            public uint Timestamp;

            public ERROR_LOG_COMMAND ToManaged()
            {
                return new ERROR_LOG_COMMAND()
                {
                    Registers = this.Registers,
                    Timestamp = TimeSpan.FromMilliseconds(this.Timestamp)
                };
            }

            public void FromManaged(ERROR_LOG_COMMAND TheManagedType)
            {
                this.Registers = TheManagedType.Registers;
                // The value is rounded to whole milliseconds with Math.Round's default
                // round-half-to-even rule, so 2.5 ms becomes 2. The checked cast throws
                // OverflowException for a negative TimeSpan or one above uint.MaxValue
                // milliseconds (about 49.7 days), rather than wrapping.
                this.Timestamp = checked((uint)Math.Round(TheManagedType.Timestamp.TotalMilliseconds));
            }
        }


        [Serializable]
        public struct ERROR_LOG_COMMAND
        {
            public ERROR_LOG_INPUT_REGISTERS Registers;
            public TimeSpan Timestamp;
        }

        [Serializable]
        public enum ERROR_LOG_ERROR_STATES : byte
        {
            Unknown = 0x00,
            Sleep = 0x01,
            Standby = 0x02,
            ActiveOrIdleWithBsyClearedToZero = 0x03,
            ExecutingSmartOffLineOrSelfTest = 0x04,
            Reserved = 0x05,
            VendorUnique = 0x06
        }

        /// <summary>
        /// Only the low nibble decides the state, so 0x23 and 0x03 both map to
        /// ActiveOrIdleWithBsyClearedToZero. Values 0x05 to 0x0A map to Reserved, and 0x0B to 0x0F
        /// map to VendorUnique.
        /// </summary>
        public static ERROR_LOG_ERROR_STATES ToErrorLogErrorState(byte TheValue)
        {
            var Temp = TheValue & 0x0F;
            switch (Temp)
            {
                case 0x00:
                    return ERROR_LOG_ERROR_STATES.Unknown;
                case 0x01:
                    return ERROR_LOG_ERROR_STATES.Sleep;
                case 0x02:
                    return ERROR_LOG_ERROR_STATES.Standby;
                case 0x03:
                    return ERROR_LOG_ERROR_STATES.ActiveOrIdleWithBsyClearedToZero;
                case 0x04:
                    return ERROR_LOG_ERROR_STATES.ExecutingSmartOffLineOrSelfTest;
                case >= 0x05 and <= 0x0A:
                    return ERROR_LOG_ERROR_STATES.Reserved;
                default:
                    return ERROR_LOG_ERROR_STATES.VendorUnique;
            }
        }

        /// <summary>
        /// Wire form of the error record, with a two-byte hours timestamp. State passes through
        /// ToErrorLogErrorState on reading and is written back as the enum's own value, so a stored
        /// 0x0B reads as VendorUnique and is written back as 0x06.
        /// </summary>
        internal struct ERROR_LOG_ERROR_Marshal : IToManaged<ERROR_LOG_ERROR>, IFromManaged<ERROR_LOG_ERROR>
        {
            public byte Reserved1;
            public ERROR_LOG_OUTPUT_REGISTERS Registers;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 19)]
            public byte[] ExtendedInformationVendor;
            public byte State;

            /// <summary>
            /// This is the lifetime timestamp of the error in hours
            /// </summary>
            public ushort LifeTimestamp;

            public ERROR_LOG_ERROR ToManaged()
            {
                return new ERROR_LOG_ERROR()
                {
                    Reserved1 = this.Reserved1,
                    Registers = this.Registers,
                    ExtendedInformationVendor = this.ExtendedInformationVendor,
                    State = ToErrorLogErrorState(this.State),
                    LifeTimestamp = TimeSpan.FromHours(this.LifeTimestamp)
                };
            }

            public void FromManaged(ERROR_LOG_ERROR TheManagedType)
            {
                // The vendor block is always 19 bytes. Shorter input is zero-padded and longer
                // input is cut off.
                this.ExtendedInformationVendor = new byte[19];
                if (TheManagedType.ExtendedInformationVendor != null) Array.Copy(TheManagedType.ExtendedInformationVendor, this.ExtendedInformationVendor, Math.Min(this.ExtendedInformationVendor.Length, TheManagedType.ExtendedInformationVendor.Length));
                this.Reserved1 = TheManagedType.Reserved1;
                this.Registers = TheManagedType.Registers;
                this.State = (byte)TheManagedType.State;
                // Hours are rounded half-to-even (2.5 becomes 2) and cast in checked mode, so a
                // negative span or one above 65535 hours throws OverflowException.
                this.LifeTimestamp = checked((ushort)Math.Round(TheManagedType.LifeTimestamp.TotalHours));
            }
        }

        [Serializable]
        public struct ERROR_LOG_ERROR
        {
            public byte Reserved1;
            public ERROR_LOG_OUTPUT_REGISTERS Registers;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 18)]
            public byte[] ExtendedInformationVendor;
            public ERROR_LOG_ERROR_STATES State;
            public TimeSpan LifeTimestamp;
        }

        /// <summary>
        /// Packed entry: five command records followed by one error record.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        internal struct ERROR_LOG_ENTRY_Marshal : IToManaged<ERROR_LOG_ENTRY>, IFromManaged<ERROR_LOG_ENTRY>
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
            public ERROR_LOG_COMMAND_Marshal[] Commands;

            public ERROR_LOG_ERROR_Marshal ErrorData;

            /// <summary>
            /// Commands must be non-null, as it is after PtrToStructure; each command and then the
            /// error record are converted through their own ToManaged.
            /// </summary>
            public ERROR_LOG_ENTRY ToManaged()
            {
                var TheValue = new ERROR_LOG_ENTRY()
                {
                    Commands = new ERROR_LOG_COMMAND[this.Commands.Length]
                };

                for (var i = 0; i < this.Commands.Length; ++i)
                {
                    TheValue.Commands[i] = this.Commands[i].ToManaged();
                }

                TheValue.ErrorData = this.ErrorData.ToManaged();

                return TheValue;
            }

            /// <summary>
            /// Always produces exactly five command slots: extra managed commands are dropped,
            /// missing ones stay zero-filled, and TheManagedType.Commands must not be null.
            /// </summary>
            public void FromManaged(ERROR_LOG_ENTRY TheManagedType)
            {
                this.Commands = new ERROR_LOG_COMMAND_Marshal[5];

                for (var i = 0; i < Math.Min(TheManagedType.Commands.Length, 5); ++i)
                {
                    this.Commands[i].FromManaged(TheManagedType.Commands[i]);
                }

                this.ErrorData.FromManaged(TheManagedType.ErrorData);
            }
        }

        [Serializable]
        public struct ERROR_LOG_ENTRY
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
            public ERROR_LOG_COMMAND[] Commands;
            public ERROR_LOG_ERROR ErrorData;
        }

        /// <summary>
        /// Byte image of the summary error log: version, index, five entries, two-byte device error
        /// count, 57 reserved bytes, and the checksum as the final field.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct SUMMARY_ERROR_LOG_Marshal
        {
            public byte Version;
            public byte Index;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
            public ERROR_LOG_ENTRY_Marshal[] ErrorEntries;

            public ushort DeviceErrorCount;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 57)]
            public byte[] Reserved1;

            public byte Checksum;
        }

        /// <summary>
        /// Summary error log in managed form; the only block here that can be both read from and
        /// written to native memory.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Size = 512)]
        public struct SUMMARY_ERROR_LOG : IFromNative, IToNative
        {
            public byte Version;
            public byte Index;
            public ERROR_LOG_ENTRY[] ErrorEntries;
            public ushort DeviceErrorCount;
            public byte[] Reserved1;

            public bool IsChecksumValid;
            public byte[] FromRawData { get; set; }

            #region IFromNative Members
            /// <summary>
            /// All five entry slots are converted in stored order, whatever the value of Index.
            /// </summary>
            public void FromNative(IntPtr ThePtr)
            {
                var TheValue = Marshal.PtrToStructure<SUMMARY_ERROR_LOG_Marshal>(ThePtr);

                this.Version = TheValue.Version;
                this.Index = TheValue.Index;
                this.ErrorEntries = new ERROR_LOG_ENTRY[TheValue.ErrorEntries.Length];
                for (var i = 0; i < TheValue.ErrorEntries.Length; ++i)
                {
                    this.ErrorEntries[i] = TheValue.ErrorEntries[i].ToManaged();
                }

                this.DeviceErrorCount = TheValue.DeviceErrorCount;
                this.Reserved1 = TheValue.Reserved1;

                // Same sum-to-zero rule as the other blocks; the int accumulator cannot overflow
                // on 512 bytes, and the mask keeps only the low byte.
                var Sum = 0;
                var TheBytes = ThePtr.GetBytes(0, 512);
                foreach (var i in TheBytes)
                {
                    Sum += i;
                }

                this.IsChecksumValid = ((Sum & 0xFF) == 0x00);
                this.FromRawData = TheBytes;
            }

            int IFromNative.FromSizeOf()
            {
                return this.SizeOf();
            }

            public int SizeOf() => 512;
            #endregion IFromNative Members

            #region IToNative Members
            /// <summary>
            /// Writes the block in two passes. The first write has the checksum byte at zero; the
            /// written 512 bytes are then copied back and summed. The second write repeats the same
            /// contents with the checksum set. ThePtr must point to 512 writable bytes, and
            /// ErrorEntries must not be null.
            /// </summary>
            public void ToNative(IntPtr ThePtr)
            {
                var Temp = new SUMMARY_ERROR_LOG_Marshal();

                Temp.Version = this.Version;
                Temp.Index = this.Index;

                // Exactly five entry slots are always written: extra managed entries are dropped
                // and missing ones stay zero-filled.
                Temp.ErrorEntries = new ERROR_LOG_ENTRY_Marshal[5];
                for (var i = 0; i < Math.Min(this.ErrorEntries.Length, 5); ++i)
                {
                    Temp.ErrorEntries[i].FromManaged(this.ErrorEntries[i]);
                }

                Temp.DeviceErrorCount = this.DeviceErrorCount;

                Temp.Reserved1 = new byte[57];
                // Up to 57 reserved bytes are copied; a null or shorter array leaves the remaining
                // bytes zero.
                if (this.Reserved1 != null) Array.Copy(this.Reserved1, Temp.Reserved1, Math.Min(this.Reserved1.Length, 57));

                // Temp.Checksum is still zero here, so the sum that follows covers every other
                // byte only.
                Marshal.StructureToPtr(Temp, ThePtr, false);

                //Recalculate the checksum...
                var TheSize = this.ToSizeOf();
                var TheBytes = new byte[TheSize];
                ThePtr.Copy(TheBytes, TheSize, false);

                var Sum = 0;
                foreach (var i in TheBytes)
                {
                    Sum += i;
                }

                // Two's-complement checksum. A total of 0x1234 leaves 0x34, so the checksum is
                // 0x100 − 0x34 = 0xCC and the block then sums to 0x1300, whose low byte is zero. A
                // remainder of zero would give 0x100, which does not fit a byte, so it becomes 0.
                var TheValue = checked(0x100 - (Sum % 0x100));
                if (TheValue == 0x100) TheValue = 0x00;

                Temp.Checksum = (byte)TheValue;
                // The second write replaces the whole block with the same contents plus the
                // checksum byte.
                Marshal.StructureToPtr(Temp, ThePtr, false);
            }

            public int ToSizeOf() => 512;
            #endregion IToNative Members
        }
        #endregion Error Logging

        #region General Purpose Log
        /// <summary> Addresses establish locations within the ATA device internal log.
        /// Log addresses of 0x80 through 0x9F can include vendor specific data structures.
        /// Log addresses of 0xA0 through 0xBF are reserved.
        /// </summary>
        public enum GeneralPurposeLogAddresses : byte
        {
            LogDirectory = 0x00,
            ExtendedComprehensiveSmartErrorLog = 0x03,
            DeviceStatistics = 0x04,
            ExtendedSmartSelfTestLog = 0x07,
            PowerConditions = 0x08,
            DeviceStatisticsNotification = 0x0A,
            PendingDefectsLog = 0x0C,
            LpsMisalignmentLog = 0x0D,
            SenseDataForSuccessfulNcqCommands = 0x0F,
            NcqCommandErrorLog = 0x10,
            SataPhyEventCountersLog = 0x11,
            SataNcqNonDataLog = 0x12,
            SataNcqSendAndReceiveLog = 0x13,
            HybridInformationLog = 0x14,
            RebuildAssistLog = 0x15,
            LbaStatusLog = 0x19,
            WriteStreamErrorLog = 0x21,
            ReadStreamErrorLog = 0x22,
            CurrentDeviceInternalStatusDataLog = 0x24,
            SavedDeviceInternalStatusDataLog = 0x25,
            SetSectorConfiguration = 0x2F,
            IdentifyDeviceData = 0x30,
            SctCommandStatus = 0xE0,
            SctDataTransfer = 0xE1
        }
        #endregion General Purpose Log

        #region SMART Log Directory
        /// <summary>
        /// Page count for one log address, as a two-byte little field.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 2)]
        [System.Diagnostics.DebuggerDisplay("{ToString()}")]
        public struct GENERAL_PURPOSE_LOG_DIRECTORY_ENTRY
        {
            public ushort NumberOfPages;

            public override string ToString() => $"Page count: {this.NumberOfPages}";
        }

        /// <summary>
        /// 2 + 255 × 2 = 512 bytes: the version word, then entry k at byte offset 2 + 2k.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct GENERAL_PURPOSE_LOG_DIRECTORY : IFromNative
        {
            public ushort Version;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 255)]
            public GENERAL_PURPOSE_LOG_DIRECTORY_ENTRY[] Entries;

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                // The whole 512-byte directory is marshalled in one step and its two fields are
                // copied into this instance.
                var TheValue = Marshal.PtrToStructure<GENERAL_PURPOSE_LOG_DIRECTORY>(ptr);

                this.Version = TheValue.Version;
                this.Entries = TheValue.Entries;
            }

            public int FromSizeOf()
            {
                return 512;
            }
            #endregion
        }
        #endregion General Purpose Log Directory
    }
}
