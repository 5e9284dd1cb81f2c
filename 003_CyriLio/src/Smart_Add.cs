/*
 * Extends the same partial class with SCT command building, SCT status and temperature-history
 * parsing, the SMART log directory, multi-page extended error logs and the device statistics log.
 * The command struct is built by static factories and written out with ToNative; every other
 * struct is read from an unmanaged block through FromNative, whose size the caller gets from
 * FromSizeOf. The multi-page readers need setup first: EXTENDED_ERROR_LOGs takes its page count in
 * its constructor and DEVICE_STATISTICS_Marshal through SetPageCount. Both then walk the buffer
 * page by page, and the statistics reader also keeps a raw copy of every page, which GetRawPage
 * slices.
 */
using CyriLio.Interfaces;
using CyriLio.Util;
using CyriLio.Util.Memory;
using BelviRo.Extensions;
using Serilog;
using Serilog.Context;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace CyriLio
{
    public partial class Smart
    {
        #region SCT
        #region Enums

        /// <summary>
        /// Feature codes for SCT feature control; each factory writes the code into the first two
        /// parameter bytes.
        /// </summary>
        public enum SctFeatereCodes : ushort
        {
            WriteCache = 0x0001,
            VolatileWriteCache = 0x0002,
            TemperatureLoggingInterval = 0x0003
        }

        /// <summary>
        /// Device state values, read from byte 10 of the SCT status block.
        /// </summary>
        public enum SctDeviceStates : byte
        {
            ActiveWaitingForCommand = 0x00,
            StandBy = 0x01,
            Sleep = 0x02,
            DstExecutingInBackground = 0x03,
            SmartOfflineDataCollectionExecutingInBackground = 0x04,
            SctCommandExecutingInBackground = 0x05
        }

        [Flags]
        public enum SctOptionFlags : ushort
        {
            PreserveAfterReset = 0x0001
        }

        /// <summary>
        /// Status flags, read from the four bytes at offset 6 of the SCT status block.
        /// </summary>
        [Flags]
        public enum SctStatusFlags : uint
        {
            SegmentInitializedFlag = 0x00000001
        }

        /// <summary>
        /// Extended status codes, read from bytes 14 and 15 of the SCT status block; 0xFFFF means a
        /// command is still executing.
        /// </summary>
        public enum SctReturnStatusCodes : ushort
        {
            Success = 0x0000,
            InvalidFunctionCode = 0x0001,
            InputLbaOutOfRange = 0x0002,
            RequestOverflow = 0x0003,
            InvalidFunctionCodeInCommand = 0x0004,
            InvalidSelectionCose = 0x0005,
            HostReadCommandTimerLessThanMinimum = 0x0006,
            HostWriteCommandTimerLessThanMinimum = 0x0007,
            BackgroundCommandWasAbortedBecauseOfInterruptingHostCommand = 0x0008,
            BackgroundCommandTerminstedBecauseOfUnrecoverableError = 0x0009,
            InvalidFunctionCodeInSctReadWriteLong = 0x000A,
            SctDataTransferWithoutSctCommand = 0x000B,
            InvalidFunctionCodeInFeatureControl = 0x000C,
            InvalidFeatureCodeInFeatureControl = 0x000D,
            InvalidNewStateInFeatureControl = 0x000E,
            InvalidOptionFlagInFeatureControl = 0x000F,
            InvalidSctActionCode = 0x0010,
            InvalidTableId = 0x0011,
            CommandAbortedDueToDeviceSecurity = 0x0012,
            InvalidRevisionCodeInSctData = 0x0013,
            ForegroundSctOperationTerminatedBecauseOfUnrecoverableError = 0x0014,
            NonSctCommandCompletedWithErrorDueToSctTimer = 0x0015,
            SctCommandExecuting = 0xFFFF
        }

        /// <summary>
        /// Action codes, placed in the first two bytes of an SCT command block.
        /// </summary>
        public enum ActionCodes : ushort
        {
            SctReadWriteLong = 0x0001,
            WriteSame = 0x0002,
            ErrorRecoveryControl = 0x0003,
            FeaturesControl = 0x0004,
            SctDataTables = 0x0005
        }

        public enum SctDataTables : ushort
        {
            HdaTemperatureHistory = 0x0002
        }
        #endregion Enums

        #region SCT Command
        /// <summary>
        /// 512-byte SCT command block: action code (2 bytes), function code (2 bytes) and 508
        /// parameter bytes.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        [System.Diagnostics.DebuggerDisplay("{ToString()}")]
        public struct SCT_COMMAND : IToNative
        {
            public ActionCodes ActionCode;
            public ushort FunctionCode;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 508)]
            public byte[] Parameters;

            #region IToNative Members

            /// <summary>
            /// Marshals this instance into ThePtr, which must have 512 writable bytes. Parameters
            /// is a fixed 508-byte embedded array, and every factory below allocates exactly that
            /// length.
            /// </summary>
            public void ToNative(IntPtr ThePtr)
            {
                Marshal.StructureToPtr(this, ThePtr, false);
            }

            public int ToSizeOf()
            {
                return 512;
            }

            #endregion

            #region Command Creation Methods

            /// <summary>
            /// Function 1 sets a feature. The feature code goes at parameter bytes 0 and 1, the new
            /// state at 2 and 3, and the option flags at 4 and 5, each in host byte order from
            /// BitConverter. For example, WriteCache with state 2 and PreserveAfterReset gives 01
            /// 00 02 00 01 00 on a little-endian host, and the rest stays zero.
            /// </summary>
            public static SCT_COMMAND CreateSctSetFeatureCommand(SctFeatereCodes TheSctFeatureCode, ushort TheState, Smart.SctOptionFlags TheOptionFlags)
            {
                var TheValue = new SCT_COMMAND()
                {
                    ActionCode = ActionCodes.FeaturesControl,
                    FunctionCode = 0x0001,
                    Parameters = new byte[508]
                };

                var Offset = 0;
                Array.Copy(BitConverter.GetBytes((ushort)TheSctFeatureCode), 0, TheValue.Parameters, Offset, 2);
                Offset += 2;
                Array.Copy(BitConverter.GetBytes(TheState), 0, TheValue.Parameters, Offset, 2);
                Offset += 2;
                Array.Copy(BitConverter.GetBytes((ushort)TheOptionFlags), 0, TheValue.Parameters, Offset, 2);

                return TheValue;
            }

            /// <summary>
            /// Function 2 reads back a feature's current state; only the feature code is written,
            /// and the other parameters stay zero.
            /// </summary>
            public static SCT_COMMAND CreateSctGetFeatureStateCommand(SctFeatereCodes TheSctFeatureCode)
            {
                var TheValue = new SCT_COMMAND()
                {
                    ActionCode = ActionCodes.FeaturesControl,
                    FunctionCode = 0x0002,
                    Parameters = new byte[508]
                };

                // This Array.Copy overload copies the first two bytes into parameter offset 0.
                Array.Copy(BitConverter.GetBytes((ushort)TheSctFeatureCode), TheValue.Parameters, 2);

                return TheValue;
            }

            /// <summary>
            /// Function 3 reads back a feature's option flags; only the feature code is written.
            /// </summary>
            public static SCT_COMMAND CreateSctGetFeatureOptionFlagsCommand(SctFeatereCodes TheSctFeatureCode)
            {
                var TheValue = new SCT_COMMAND()
                {
                    ActionCode = ActionCodes.FeaturesControl,
                    FunctionCode = 0x0003,
                    Parameters = new byte[508]
                };

                Array.Copy(BitConverter.GetBytes((ushort)TheSctFeatureCode), TheValue.Parameters, 2);

                return TheValue;
            }

            /// <summary>
            /// Reads a data table with action 5 and function 1. The table ID fills the first two
            /// parameter bytes, so HdaTemperatureHistory becomes 02 00 on a little-endian host.
            /// </summary>
            public static SCT_COMMAND CreateSctDataTableCommand(SctDataTables TheDataTable)
            {
                var TheValue = new SCT_COMMAND()
                {
                    ActionCode = ActionCodes.SctDataTables,
                    FunctionCode = 0x0001,
                    Parameters = new byte[508]
                };

                BitConverter.GetBytes((ushort)TheDataTable).CopyTo(TheValue.Parameters, 0);

                return TheValue;
            }

            #endregion Command Creation Methods

            public override string ToString() => $"{ActionCode} (Function=0x{FunctionCode:X})";
        }
        #endregion SCT Command

        #region SCT Status
        /// <summary>
        /// Layout of the SCT status block: versions at 0 to 5, flags at 6 to 9, state at 10,
        /// reserved 11 to 13, extended status 14 to 15, action 16 to 17, function 18 to 19,
        /// reserved 20 to 39, LBA 40 to 47, reserved 48 to 199, five signed temperatures at 200 to
        /// 204, reserved 205, and limit counts at 206 and 210. Size pads it to 512.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        [System.Diagnostics.DebuggerDisplay("{ToString()}")]
        public struct SCT_STATUS_Marshal
        {
            public ushort FormatVersion;
            public ushort SctVersion;
            public ushort SctSpec;
            public SctStatusFlags StatusFlags;
            public SctDeviceStates DeviceState;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
            public byte[] Reserved1;

            public SctReturnStatusCodes ExtendedStatusCode;
            public ushort ActionCode;
            public ushort FunctionCode;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
            public byte[] Reserved2;

            public ulong Lba;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 152)]
            public byte[] Reserved3;

            public sbyte HdaTemp;
            public sbyte MinTemp;
            public sbyte MaxTemp;
            public sbyte LifeMinTemp;
            public sbyte LifeMaxTemp;
            public byte Reserved4;
            public uint OverLimitCount;
            public uint UnderLimitCount;

            public override string ToString() => DeviceState.ToString();
        }

        [Serializable]
        [System.Diagnostics.DebuggerDisplay("{ToString()}")]
        public struct SCT_STATUS : IFromNative
        {
            public SCT_STATUS_Marshal Value;
            public bool IsFormatValid;

            public byte[] FromRawData { get; set; }

            /// <summary>
            /// ThePtr must cover 512 readable bytes.
            /// </summary>
            public void FromNative(IntPtr ThePtr)
            {
                this.Value = Marshal.PtrToStructure<SCT_STATUS_Marshal>(ThePtr);
                // Only format versions 2 and 3 set the flag. Any other version leaves
                // IsFormatValid at its current value (false on a new instance), and decoding still
                // continues.
                switch (this.Value.FormatVersion)
                {
                    case >= 2 and <= 3:
                        this.IsFormatValid = true;
                        break;
                }

                this.FromRawData = ThePtr.GetBytes(0, this.FromSizeOf());

                // If any of the five temperatures is non-zero, all are kept as read. Only when all
                // five are zero are they replaced by -128, so -128 in every field stands for that
                // all-zero case.
                if ((this.Value.HdaTemp != 0x00)
                    || (this.Value.LifeMaxTemp != 0x00)
                    || (this.Value.LifeMinTemp != 0x00)
                    || (this.Value.MaxTemp != 0x00)
                    || (this.Value.MinTemp != 0x00))
                {
                    return;
                }

                this.Value.HdaTemp = -128;
                this.Value.MinTemp = -128;
                this.Value.MaxTemp = -128;
                this.Value.LifeMinTemp = -128;
                this.Value.LifeMaxTemp = -128;
            }

            public int FromSizeOf() => 512;

            public override string ToString() => this.Value.ToString();
        }
        #endregion SCT Status

        #region SCT HDA Temperatures

        /// <summary>
        /// 34-byte header of the temperature history table: versions and periods at 0 to 5, limits
        /// at 6 to 9, reserved 10 to 29, entry count at 30 and 31, last updated index at 32 and 33.
        /// The one-byte samples start at offset 34; Size pads the struct to 512.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        [System.Diagnostics.DebuggerDisplay("{ToString()}")]
        public struct SCT_HDA_TEMPERATURES_Marshal
        {
            /// <summary>
            /// Set to 0x0002
            /// </summary>
            public ushort FormatVersion;
            public ushort SamplingPeriodMinutes;
            public ushort RecordedIntervalMinutes;
            public sbyte MaxOpLimit;
            public sbyte OverLimit;
            public sbyte MinOpLimit;
            public sbyte UnderLimit;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
            public byte[] Reserved1;

            public ushort NumberOfEntries;
            public ushort LastUpdatedEntryIndex;

            public override string ToString() => $"{this.NumberOfEntries} entries";
        }

        /// <summary>
        /// Temperatures holds the samples newest first, with null marking a gap.
        /// </summary>
        [Serializable]
        [System.Diagnostics.DebuggerDisplay("{ToString()}")]
        public struct SCT_HDA_TEMPERATURES : IFromNative
        {
            public SCT_HDA_TEMPERATURES_Marshal Value;
            public TimeSpan Interval;
            public IList<sbyte?> Temperatures;
            public bool IsFormatValid;

            public byte[] FromRawData { get; set; }

            /// <summary>
            /// Only format version 2 is decoded. Any other version returns at once and leaves
            /// Temperatures, Interval, FromRawData and IsFormatValid as they were.
            /// </summary>
            public void FromNative(IntPtr ThePtr)
            {
                this.Value = Marshal.PtrToStructure<SCT_HDA_TEMPERATURES_Marshal>(ThePtr);

                switch (this.Value.FormatVersion)
                {
                    case 0x0002:
                        break;

                    default:
                        return;
                }

                this.FromRawData = ThePtr.GetBytes(0, this.FromSizeOf());

                // The interval comes from RecordedIntervalMinutes; SamplingPeriodMinutes is not
                // used here.
                this.Interval = TimeSpan.FromMinutes(this.Value.RecordedIntervalMinutes);
                var TempList = new List<sbyte?>();
                // The sample count is capped at 512 − 34 = 478, so a header claiming 600 entries
                // still reads only bytes 34 to 511.
                var EntryCount = Math.Min((int)this.Value.NumberOfEntries, this.FromSizeOf() - 34);
                var Items = new byte[EntryCount];
                Marshal.Copy((ThePtr + 34), Items, 0, EntryCount);
                // Any of these three byte values counts as a missing sample.
                var SkipSet = new byte[] { 0x00, 0xFF, 0x80 };

                // The walk starts at the newest sample and moves backward, wrapping from index 0
                // to the last index, until it returns to the start. Each index is visited once;
                // with 5 entries and a last index of 2, the order is 2, 1, 0, 4, 3.
                int i = this.Value.LastUpdatedEntryIndex;
                byte? last = null;

                // If the last updated index is not below the sample count, nothing is read.
                // Temperatures is then empty, yet IsFormatValid is still set.
                if (i < Items.Length)
                {
                    do
                    {
                        // A marker that directly follows another marker adds nothing, and last is
                        // not updated, so a run of three markers gives a single null. The continue
                        // statement still moves i on and reaches the loop condition.
                        if ((last != null) && Array.IndexOf(SkipSet, last.Value) >= 0 && Array.IndexOf(SkipSet, Items[i]) >= 0)
                        {
                            if (--i < 0)
                            {
                                i = Items.Length - 1;
                            }

                            continue;
                        }

                        if (Array.IndexOf(SkipSet, Items[i]) >= 0)
                        {
                            TempList.Add(null);
                        }
                        else
                        {
                            // Rebuilds the signed reading from the raw byte, as a reinterpretation
                            // as sbyte: 0x28 gives 40, while 0xFB gives 0x7B with the sign bit
                            // restored, which is -5.
                            var TheValue = checked((sbyte)(Items[i] & 0x7F));
                            if ((Items[i] & 0x80) == 0x80) TheValue |= unchecked((sbyte)0x80);

                            TempList.Add(TheValue);
                        }

                        last = Items[i];
                        if (--i < 0) i = Items.Length - 1;
                    } while (i != this.Value.LastUpdatedEntryIndex);
                }

                // The list is wrapped read-only, so callers cannot change the decoded history.
                this.Temperatures = TempList.AsReadOnly();

                this.IsFormatValid = true;
            }

            public int FromSizeOf() => 512;
        }
        #endregion SCT HDA Temperatures

        #endregion SCT

        #region Smart Log Directory
        /// <summary>
        /// One two-byte directory entry: a page count byte and a reserved byte.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 0x02)]
        [System.Diagnostics.DebuggerDisplay("{ToString()}")]
        public struct SMART_LOG_DIRECTORY_ENTRY
        {
            public byte NumberOfPages;
            public byte Reserved;

            public override string ToString() => $"Page count: {this.NumberOfPages}";
        }

        /// <summary>
        /// 2 + 255 × 2 = 512 bytes, with entry k at byte offset 2 + 2k.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct SMART_LOG_DIRECTORY : IFromNative
        {
            /// <summary>
            /// Set to 0x1 if the device supports multipage Smart Logs
            /// </summary>
            public ushort Version;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 255)]
            public SMART_LOG_DIRECTORY_ENTRY[] Entries;

            public bool SupportsMultiPageSmartLogs => this.Version == 0x0001;

            #region IFromNative Members

            public void FromNative(IntPtr ThePtr)
            {
                // The whole instance is replaced by one marshalled copy of the 512 bytes.
                this = Marshal.PtrToStructure<SMART_LOG_DIRECTORY>(ThePtr);
            }

            public int FromSizeOf()
            {
                return 512;
            }

            #endregion
        }
        #endregion Smart Log Directory



        #region Extended Comprehensive SMART Error Log
        /// <summary>
        /// Packed command record; its size depends on Winioctl.IDEREGS_48, which in turn sets the
        /// page stride.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct EXTENDED_ERROR_LOG_COMMAND
        {
            public byte DeviceControl;
            public Winioctl.IDEREGS_48 Registers;
            public byte Reserved;
            public uint Timestamp;
        }

        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct EXTENDED_ERROR_LOG_ERROR
        {
            /// <summary>
            /// Set to the device control register parameters that were transferred to the device as part of the command for which the error was reported
            /// </summary>
            public byte DeviceControl;

            /// <summary>
            /// Set to the contents of the task file registers 1FXh
            /// </summary>
            public Winioctl.IDEREGS_RETURN_48 Registers;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 19)]
            public byte[] ExtendedErrorInformation;
            public ERROR_LOG_ERROR_STATES State;
            public ushort Timestamp;
        }

        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct EXTENDED_ERROR_LOG_ENTRY
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
            public EXTENDED_ERROR_LOG_COMMAND[] Commands;

            public EXTENDED_ERROR_LOG_ERROR ErrorData;
        }

        /// <summary>
        /// One page of the extended log: version, reserved byte, two-byte index, four entries,
        /// two-byte device error count, 9 reserved bytes and the checksum.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct EXTENDED_ERROR_LOG_Marshal
        {
            public byte Version;

            public byte Reserved;

            /// <summary>
            /// One based
            /// </summary>
            public ushort Index;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public EXTENDED_ERROR_LOG_ENTRY[] ErrorEntries;

            public ushort DeviceErrorCount;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 9)]
            public byte[] Reserved1;

            public byte Checksum;
        }

        public struct EXTENDED_ERROR_LOG : IFromNative
        {
            public byte Version;
            public byte Reserved;
            public ushort Index;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public EXTENDED_ERROR_LOG_ENTRY[] ErrorEntries;

            public ushort DeviceErrorCount;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 9)]
            public byte[] Reserved1;

            private bool IsChecksumValidValue;
            public bool IsChecksumValid => this.IsChecksumValidValue;

            public void FromNative(IntPtr ThePtr)
            {
                var TheValue = Marshal.PtrToStructure<EXTENDED_ERROR_LOG_Marshal>(ThePtr);
                this.Version = TheValue.Version;
                this.Reserved = TheValue.Reserved;
                this.Index = TheValue.Index;
                // All four entry slots are taken as stored, including unused ones; the combined
                // reader below decides how many to keep.
                this.ErrorEntries = TheValue.ErrorEntries;
                this.DeviceErrorCount = TheValue.DeviceErrorCount;
                this.Reserved1 = TheValue.Reserved1;

                // All 512 bytes are summed into a byte accumulator, so only the low eight bits of
                // the total remain, and zero means the total is a multiple of 256.
                byte Sum = 0;
                foreach (var i in ThePtr.GetBytes(0, 512))
                {
                    Sum += i;
                }
                this.IsChecksumValidValue = ((Sum & 0xFF) == 0x00);
            }

            /// <summary>
            /// The page stride is the marshalled size of one page, and the multi-page readers below
            /// use it both for offsets and for total size.
            /// </summary>
            public int FromSizeOf() => Marshal.SizeOf<EXTENDED_ERROR_LOG_Marshal>();
        }
        #endregion Extended Comprehensive SMART Error Log

        #region Extended Comprehensive SMART Error Logs
        /// <summary>
        /// Reads Count consecutive pages into Items. It must be built with the constructor so Items
        /// exists; a default instance has Count 0 and never touches Items.
        /// </summary>
        private struct EXTENDED_ERROR_LOGs_Marshal : IFromNative
        {
            public ushort Count;
            public EXTENDED_ERROR_LOG[] Items;

            public EXTENDED_ERROR_LOGs_Marshal(ushort TheCount)
            {
                this = new EXTENDED_ERROR_LOGs_Marshal();
                this.Items = new EXTENDED_ERROR_LOG[TheCount];
                this.Count = TheCount;
            }

            #region IFromNative Members

            public void FromNative(IntPtr ThePtr)
            {
                var Size = new EXTENDED_ERROR_LOG().FromSizeOf();

                for (var i = 0; i < this.Count; ++i)
                {
                    // Page i starts at i × page size from the buffer start.
                    this.Items[i].FromNative(ThePtr + (i * Size));
                }
            }

            public int FromSizeOf()
            {
                return (new EXTENDED_ERROR_LOG().FromSizeOf() * this.Count);
            }
            #endregion
        }

        /// <summary>
        /// Gathers the entries of a multi-page extended error log into one array; Count can only be
        /// set through the constructor.
        /// </summary>
        public struct EXTENDED_ERROR_LOGs : IFromNative
        {
            public byte Version;
            public EXTENDED_ERROR_LOG_ENTRY[] ErrorEntries;
            public ushort DeviceErrorCount;

            private bool IsChecksumValidValue;
            private ushort CountValue;

            public bool IsChecksumValid => this.IsChecksumValidValue;
            public ushort Count => this.CountValue;

            public EXTENDED_ERROR_LOGs(ushort TheCount)
            {
                this = new EXTENDED_ERROR_LOGs();
                this.CountValue = TheCount;
            }

            #region IFromNative Members

            /// <summary>
            /// The checksum result starts true and is ANDed only with the pages that are actually
            /// visited.
            /// </summary>
            public void FromNative(IntPtr ThePtr)
            {
                this.IsChecksumValidValue = true;

                // With zero pages nothing is read and the entry array is empty.
                if (this.Count == 0)
                {
                    this.ErrorEntries = new EXTENDED_ERROR_LOG_ENTRY[0];
                    return;
                }

                var TheValue = new EXTENDED_ERROR_LOGs_Marshal(this.Count);
                TheValue.FromNative(ThePtr);

                // Version, device error count and the number of entries to collect all come from
                // page 0 alone; the number is page 0's Index.
                this.Version = TheValue.Items[0].Version;
                this.DeviceErrorCount = TheValue.Items[0].DeviceErrorCount;
                this.ErrorEntries = new EXTENDED_ERROR_LOG_ENTRY[TheValue.Items[0].Index];
                // An Index of 0 gives an empty array, and no page's checksum is examined, so
                // IsChecksumValid stays true.
                if (this.ErrorEntries.Length == 0)
                {
                    return;
                }

                int i;
                int j;
                // Entries are copied in page order, four per page, stopping once Index entries are
                // gathered. With Index 6 over 3 pages, all four come from page 0 and two from page
                // 1, and page 2's checksum is never examined. If Index exceeds 4 × Count, the
                // remaining slots stay default.
                for (i = 0, j = 0; j < TheValue.Count; ++j)
                {
                    for (var k = 0; k < 4; ++k)
                    {
                        this.ErrorEntries[i++] = TheValue.Items[j].ErrorEntries[k];
                        if (i == this.ErrorEntries.Length) break;
                    }

                    this.IsChecksumValidValue &= TheValue.Items[j].IsChecksumValid;

                    if (i == this.ErrorEntries.Length) break;
                }
            }

            public int FromSizeOf()
            {
                return (new EXTENDED_ERROR_LOG().FromSizeOf() * this.Count);
            }
            #endregion
        }
        #endregion Extended Comprehensive SMART Error Logs

        #region Device Statistics

        #region Supported Pages Log

        /// <summary>
        /// Page 0 of the statistics log: 8-byte header, one entry-count byte and 503 page-number
        /// bytes, which is 512 in total.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_SUPPORTED_PAGES_LOG_Marshal
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            public byte NumberOfEntries;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 503)]
            public byte[] SupportedLogPages;
        }

        public struct DEVICE_STATISTICS_SUPPORTED_PAGES_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            public HashSet<byte> SupportedLogPages;

            public void FromNative(IntPtr ThePtr)
            {
                var Temp = Marshal.PtrToStructure<DEVICE_STATISTICS_SUPPORTED_PAGES_LOG_Marshal>(ThePtr);
                this.Header = Temp.Header;
                // Only the first NumberOfEntries bytes are page numbers, and the rest are ignored;
                // duplicates collapse in the set.
                this.SupportedLogPages = Temp.SupportedLogPages.Take(Temp.NumberOfEntries).ToHashSet();
            }

            public int FromSizeOf() => Marshal.SizeOf<DEVICE_STATISTICS_SUPPORTED_PAGES_LOG_Marshal>();
        }
        #endregion Supported Pages Log

        #region General Log
        /// <summary>
        /// Flags carried in the top byte of each 64-bit statistic.
        /// </summary>
        [Flags]
        public enum DeviceStatisticsFlags : byte
        {
            None = 0x00,
            DeviceStatisticSupported = 0x80,
            ValidValue = 0x40,
            NormalizedStatistic = 0x20,
            SupportsDeviceStatisticsNotification = 0x10,
            MonitoredConditionMet = 0x08
        }

        /// <summary>
        /// One 64-bit statistic: flags in bits 56 to 63 and the value in the low 56 bits. For Raw
        /// 0xC000000000001234, Flags is 0xC0 (supported and valid), IsSupportedAndValid is true,
        /// Value56 and ValueUInt16 are 0x1234, and ValueByte is 0x34.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = sizeof(ulong))]
        [System.Diagnostics.DebuggerDisplay("{ToString()}")]
        public struct DEVICE_STATISTIC
        {
            public ulong Raw;

            public DeviceStatisticsFlags Flags => (DeviceStatisticsFlags)((byte)(this.Raw >> 56));
            /// <summary>
            /// Shifting left and then right by 8 clears the flag byte and leaves the 56-bit value.
            /// </summary>
            public UInt64 Value56 => (this.Raw << 8) >> 8;
            /// <summary>
            /// Both bits must be set; a statistic marked supported but not valid gives false.
            /// </summary>
            public bool IsSupportedAndValid => (this.Flags & (DeviceStatisticsFlags.DeviceStatisticSupported | DeviceStatisticsFlags.ValidValue)) == (DeviceStatisticsFlags.DeviceStatisticSupported | DeviceStatisticsFlags.ValidValue);
            public bool IsNormalized => (this.Flags & DeviceStatisticsFlags.NormalizedStatistic) == DeviceStatisticsFlags.NormalizedStatistic;
            public sbyte ValueSByte => (sbyte)(this.Value56 & 0x00000000000000FF);
            public byte ValueByte => (byte)(this.Value56 & 0x00000000000000FF);
            public UInt32 ValueUInt32 => (UInt32)(this.Value56 & 0x00000000FFFFFFFF);
            public UInt64 Value48 => (this.Value56 & 0x0000FFFFFFFFFFFF);
            public UInt16 ValueUInt16 => (UInt16)(this.Value56 & 0x000000000000FFFF);

            public override string ToString()
            {
                return $"Value: {this.Value56}, Flags: {this.Flags}";
            }
        }

        /// <summary>
        /// Page header: revision in bits 0 to 15 and page number in bits 16 to 23. For example, Raw
        /// 0x0000000000030001 gives page 3, revision 1.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = sizeof(ulong))]
        public struct DEVICE_STATISTICS_INFORMATION_HEADER
        {
            public ulong Raw;

            public byte LogPageNumber => (byte)((this.Raw & 0x00FF0000) >> 16);
            public UInt16 Revision => (UInt16)(this.Raw & 0x0000FFFF);
        }

        public enum DeviceStatisticsLogPages : byte
        {
            ListOfSupportedDeviceStatisticsLogPages = 0x00,
            General = 0x01,
            FreeFall = 0x02,
            RotatingMedia = 0x03,
            GeneralError = 0x04,
            Temperature = 0x05,
            Transport = 0x06,
            SolidStateDevice = 0x07,
            VendorSpecific = 0x80
        }

        /// <summary>
        /// The header and twelve statistics take 104 bytes, Reserved brings this to 504, and the
        /// Size attribute makes the struct 512.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_GENERAL_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            //Page 0x01
            public DEVICE_STATISTIC LifetimePowerOnResets;
            public DEVICE_STATISTIC PowerOnHours;
            public DEVICE_STATISTIC LogicalSectorsWritten;
            public DEVICE_STATISTIC NumberOfWriteCommands;
            public DEVICE_STATISTIC LogicalSectorsRead;
            public DEVICE_STATISTIC NumberOfReadCommands;
            public DEVICE_STATISTIC DateAndTimeTimestamp;
            public DEVICE_STATISTIC PendingErrorCount;

            public DEVICE_STATISTIC WorkloadUtilization;
            public DEVICE_STATISTIC UtilizationUsageRate;
            public DEVICE_STATISTIC ResourceAvailability;
            public DEVICE_STATISTIC RandomWriteResourcesUsed;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x190)]
            public byte[] Reserved;

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                // The whole page is copied at once; ptr must cover 512 readable bytes, and this
                // pattern repeats for every page type below.
                this = Marshal.PtrToStructure<DEVICE_STATISTICS_GENERAL_LOG>(ptr);
            }

            public int FromSizeOf()
            {
                return Marshal.SizeOf<DEVICE_STATISTICS_GENERAL_LOG>();
            }

            #endregion
        }
        #endregion General Log

        #region Free Fall Log
        /// <summary>
        /// 8-byte header, two statistics and 488 reserved bytes, which is 512.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_FREE_FALL_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            //Page 0x02
            public DEVICE_STATISTIC NumberOfFreeFallEventsDetected;
            public DEVICE_STATISTIC OverlimitShockEvents;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x1E8)]
            public byte[] Reserved;

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                this = Marshal.PtrToStructure<DEVICE_STATISTICS_FREE_FALL_LOG>(ptr);
            }

            public int FromSizeOf()
            {
                return Marshal.SizeOf<DEVICE_STATISTICS_FREE_FALL_LOG>();
            }

            #endregion
        }
        #endregion Free Fall Log

        #region Rotating Media Statistics Log
        /// <summary>
        /// 8-byte header, eight statistics and 440 reserved bytes, which is 512.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_ROTATING_MEDIA_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            //Page 0x03
            public DEVICE_STATISTIC SpindleMotorPowerOnHours;
            public DEVICE_STATISTIC HeadFlyingHours;
            public DEVICE_STATISTIC HeadLoadEvents;
            public DEVICE_STATISTIC NumberOfReallocatedLogicalSectors;
            public DEVICE_STATISTIC ReadRecoveryAttempts;
            public DEVICE_STATISTIC NumberOfMechanicalStartFailures;
            public DEVICE_STATISTIC NumberOfReallocationCandidateSectors;
            public DEVICE_STATISTIC NumberOfHighPriorityUnloadEvents;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x1B8)]
            public byte[] Reserved;

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                this = Marshal.PtrToStructure<DEVICE_STATISTICS_ROTATING_MEDIA_LOG>(ptr);
            }

            public int FromSizeOf()
            {
                return Marshal.SizeOf<DEVICE_STATISTICS_ROTATING_MEDIA_LOG>();
            }

            #endregion
        }
        #endregion Rotating Media Statistics Log

        #region General Errors Statistics Log
        /// <summary>
        /// 8-byte header, three statistics and 480 reserved bytes, which is 512.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_GENERAL_ERRORS_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            // Page 0x04
            public DEVICE_STATISTIC NumberOfReportedUncorrectableErrors;
            public DEVICE_STATISTIC NumberOfResetsBetweenCommandAcceptanceAndCompletion;
            public DEVICE_STATISTIC PhysicalElementStatusChanged;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x1E0)]
            public byte[] Reserved;

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                this = Marshal.PtrToStructure<DEVICE_STATISTICS_GENERAL_ERRORS_LOG>(ptr);
            }

            public int FromSizeOf()
            {
                return Marshal.SizeOf<DEVICE_STATISTICS_GENERAL_ERRORS_LOG>();
            }

            #endregion
        }
        #endregion General Errors Statistics Log

        #region Temperature Statistics Log
        /// <summary>
        /// 8-byte header, thirteen statistics and 400 reserved bytes, which is 512.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_TEMPERATURE_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            //Page 0x05
            public DEVICE_STATISTIC CurrentTemperature;
            public DEVICE_STATISTIC AverageShortTermTemperature;
            public DEVICE_STATISTIC AverageLongTermTemperature;
            public DEVICE_STATISTIC HighestTemperature;
            public DEVICE_STATISTIC LowestTemperature;
            public DEVICE_STATISTIC HighestAverageShortTermTemperature;
            public DEVICE_STATISTIC LowestAverageShortTermTemperature;
            public DEVICE_STATISTIC HighestAverageLongTermTemperature;
            public DEVICE_STATISTIC LowestAverageLongTermTemperature;
            public DEVICE_STATISTIC TimeInOverTemperature;
            public DEVICE_STATISTIC SpecifiedMaximumOperatingTemperature;
            public DEVICE_STATISTIC TimeInUnderTemperature;
            public DEVICE_STATISTIC SpecifiedMinimumOperatingTemperature;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x190)]
            public byte[] Reserved;

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                this = Marshal.PtrToStructure<DEVICE_STATISTICS_TEMPERATURE_LOG>(ptr);
            }

            public int FromSizeOf()
            {
                return Marshal.SizeOf<DEVICE_STATISTICS_TEMPERATURE_LOG>();
            }

            #endregion
        }
        #endregion Temperature Statistics Log

        #region Transport Statistics Log
        /// <summary>
        /// 8-byte header, three statistics and 480 reserved bytes, which is 512.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_TRANSPORT_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            //Page 0x06
            public DEVICE_STATISTIC NumberOfHardwareResets;
            public DEVICE_STATISTIC NumberOfAsrEvents;
            public DEVICE_STATISTIC NumberOfInterfaceCrcErrors;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x1E0)]
            public byte[] Reserved;

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                this = Marshal.PtrToStructure<DEVICE_STATISTICS_TRANSPORT_LOG>(ptr);
            }

            public int FromSizeOf()
            {
                return Marshal.SizeOf<DEVICE_STATISTICS_TRANSPORT_LOG>();
            }

            #endregion
        }
        #endregion Transport Statistics Log

        #region SSD Statistics Log
        /// <summary>
        /// 8-byte header, one statistic and 496 reserved bytes, which is 512.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_SOLID_STATE_DEVICE_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            //Page 0x07
            public DEVICE_STATISTIC PercentageUsedEnduranceIndicator;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x1F0)]
            public byte[] Reserved;

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                this = Marshal.PtrToStructure<DEVICE_STATISTICS_SOLID_STATE_DEVICE_LOG>(ptr);
            }

            public int FromSizeOf()
            {
                return Marshal.SizeOf<DEVICE_STATISTICS_SOLID_STATE_DEVICE_LOG>();
            }

            #endregion
        }
        #endregion SSD Statistics Log

        #region Vendor Specific Statistics Log
        /// <summary>
        /// 8-byte header plus 63 eight-byte statistics fill exactly 512 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 512)]
        public struct DEVICE_STATISTICS_VENDOR_SPECIFIC_LOG : IFromNative
        {
            public DEVICE_STATISTICS_INFORMATION_HEADER Header;

            //Page 0x80....0x9F
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x3F)]
            public DEVICE_STATISTIC[] VendorSpecificStatistics; //63 entries

            #region IFromNative Members

            public void FromNative(IntPtr ptr)
            {
                this = Marshal.PtrToStructure<DEVICE_STATISTICS_VENDOR_SPECIFIC_LOG>(ptr);
            }

            public int FromSizeOf()
            {
                return Marshal.SizeOf<DEVICE_STATISTICS_VENDOR_SPECIFIC_LOG>();
            }

            #endregion
        }
        #endregion Vendor Specific Statistics Log

        #region Device Statistics
        /// <summary>
        /// Holds the whole device statistics log: a raw copy of every page plus the decoded pages.
        /// A nullable field stays null when its page is beyond the page count, not listed as
        /// supported, or not reached. SetPageCount must be called before FromNative or FromSizeOf,
        /// both of which otherwise throw InvalidOperationException.
        /// </summary>
        public struct DEVICE_STATISTICS_Marshal : IFromNative
        {
            public DEVICE_STATISTICS_SUPPORTED_PAGES_LOG? SupportedPagesLog;
            public DEVICE_STATISTICS_GENERAL_LOG? GeneralLog;
            public DEVICE_STATISTICS_FREE_FALL_LOG? FreeFallLog;
            public DEVICE_STATISTICS_ROTATING_MEDIA_LOG? RotatingMediaLog;
            public DEVICE_STATISTICS_GENERAL_ERRORS_LOG? GeneralErrorsLog;
            public DEVICE_STATISTICS_TEMPERATURE_LOG? TemperatureLog;
            public DEVICE_STATISTICS_TRANSPORT_LOG? TransportLog;
            public DEVICE_STATISTICS_SOLID_STATE_DEVICE_LOG? SolidStateDeviceLog;
            public DEVICE_STATISTICS_VENDOR_SPECIFIC_LOG? VendorSpecificLog;

            private int? _pageCount;
            private byte[] _rawData;

            public void SetPageCount(int pageCount)
            {
                this._pageCount = pageCount;
            }

            /// <summary>
            /// Returns a fresh 512-byte copy of one page from the raw buffer, or null when nothing
            /// is loaded or the index lies outside 0 to count − 1. It also returns null for a named
            /// page (0 to 7 or 0x80) that was not decoded. Other indices are returned whenever they
            /// are in range; page 3, for example, is bytes 1536 to 2047.
            /// </summary>
            public byte[] GetRawPage(int pageIndex)
            {
                if ((this._rawData == null) || (this._pageCount == null) || (pageIndex < 0) || (pageIndex >= this._pageCount))
                {
                    return null;
                }

                switch (pageIndex)
                {
                    case 0x00:
                        if (this.SupportedPagesLog == null) return null;
                        break;
                    case 0x01:
                        if (this.GeneralLog == null) return null;
                        break;
                    case 0x02:
                        if (this.FreeFallLog == null) return null;
                        break;
                    case 0x03:
                        if (this.RotatingMediaLog == null) return null;
                        break;
                    case 0x04:
                        if (this.GeneralErrorsLog == null) return null;
                        break;
                    case 0x05:
                        if (this.TemperatureLog == null) return null;
                        break;
                    case 0x06:
                        if (this.TransportLog == null) return null;
                        break;
                    case 0x07:
                        if (this.SolidStateDeviceLog == null) return null;
                        break;
                    case 0x80:
                        if (this.VendorSpecificLog == null) return null;
                        break;
                    default:
                        break;
                }

                var TheOffset = pageIndex * 512;
                var TheValue = new byte[512];

                // A raw buffer too short for the requested page also gives null rather than an
                // exception.
                if (this._rawData.Length < (TheValue.Length + TheOffset))
                {
                    return null;
                }

                this._rawData.AsSpan().Slice(TheOffset, 512).CopyTo(TheValue.AsSpan());

                return TheValue;
            }

            #region IFromNative Members

            /// <summary>
            /// ptr must cover page count × 512 readable bytes. The raw copy is taken first, so it
            /// is available even when decoding stops early.
            /// </summary>
            public void FromNative(IntPtr ptr)
            {
                if (this._pageCount == null)
                {
                    throw new InvalidOperationException("Page count not set.");
                }

                unsafe
                {
                    Span<byte> TheSpan = new Span<byte>(ptr.ToPointer(), this.FromSizeOf());
                    this._rawData = TheSpan.ToArray();
                }

                // DynamicPageIndex is the page count needed to reach the next page: decoding page
                // n needs at least n + 1 pages.
                var DynamicPageIndex = 0x01;

                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                var TheSupportedPagesLog = new DEVICE_STATISTICS_SUPPORTED_PAGES_LOG();
                TheSupportedPagesLog.FromNative(ptr);

                // A revision of 0 in the supported-pages header logs a warning and stops decoding.
                // SupportedPagesLog stays null, so GetRawPage returns null for every named page.
                if (TheSupportedPagesLog.Header.Revision < 0x0001)
                {
                    _logger.Warning("Invalid revision ({Revision}) for device statistics supported pages log.", TheSupportedPagesLog.Header.Revision);
                    return;
                }

                this.SupportedPagesLog = TheSupportedPagesLog;

                ++DynamicPageIndex;
                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                // Each step moves ptr 512 bytes to the next page and decodes it only if the
                // supported list names it. A page that is in range but not supported stays null.
                ptr += 512;
                if (this.SupportedPagesLog.Value.SupportedLogPages.Contains(0x01))
                {
                    this.GeneralLog = Marshal.PtrToStructure<DEVICE_STATISTICS_GENERAL_LOG>(ptr);
                }

                ++DynamicPageIndex;
                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                ptr += 512;
                if (this.SupportedPagesLog.Value.SupportedLogPages.Contains(0x02))
                {
                    this.FreeFallLog = Marshal.PtrToStructure<DEVICE_STATISTICS_FREE_FALL_LOG>(ptr);
                }

                ++DynamicPageIndex;
                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                ptr += 512;
                if (this.SupportedPagesLog.Value.SupportedLogPages.Contains(0x03))
                {
                    this.RotatingMediaLog = Marshal.PtrToStructure<DEVICE_STATISTICS_ROTATING_MEDIA_LOG>(ptr);
                }

                ++DynamicPageIndex;
                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                ptr += 512;
                if (this.SupportedPagesLog.Value.SupportedLogPages.Contains(0x04))
                {
                    this.GeneralErrorsLog = Marshal.PtrToStructure<DEVICE_STATISTICS_GENERAL_ERRORS_LOG>(ptr);
                }

                ++DynamicPageIndex;
                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                ptr += 512;
                if (this.SupportedPagesLog.Value.SupportedLogPages.Contains(0x05))
                {
                    this.TemperatureLog = Marshal.PtrToStructure<DEVICE_STATISTICS_TEMPERATURE_LOG>(ptr);
                }

                ++DynamicPageIndex;
                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                ptr += 512;
                if (this.SupportedPagesLog.Value.SupportedLogPages.Contains(0x06))
                {
                    this.TransportLog = Marshal.PtrToStructure<DEVICE_STATISTICS_TRANSPORT_LOG>(ptr);
                }

                ++DynamicPageIndex;
                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                ptr += 512;
                if (this.SupportedPagesLog.Value.SupportedLogPages.Contains(0x07))
                {
                    this.SolidStateDeviceLog = Marshal.PtrToStructure<DEVICE_STATISTICS_SOLID_STATE_DEVICE_LOG>(ptr);
                }

                // The vendor page is page 0x80, so it needs at least 0x81 pages.
                DynamicPageIndex = 0x80 + 1;
                if (this._pageCount < DynamicPageIndex)
                {
                    return;
                }

                // After page 7 the pointer sits at 7 × 512. Adding 121 × 512 brings it to 128 ×
                // 512, the start of page 0x80.
                ptr += 512 * (0x87 - 0x0E);                 //Skip the remaining pages under this revision
                if (this.SupportedPagesLog.Value.SupportedLogPages.Contains(0x80))
                {
                    this.VendorSpecificLog = Marshal.PtrToStructure<DEVICE_STATISTICS_VENDOR_SPECIFIC_LOG>(ptr);
                }
            }

            /// <summary>
            /// Total buffer size is the page count times 512; FromNative copies exactly this many
            /// bytes.
            /// </summary>
            public int FromSizeOf()
            {
                if (this._pageCount == null)
                {
                    throw new InvalidOperationException("Page count not set.");
                }

                return 512 * this._pageCount.Value;
            }
            #endregion
        }
        #endregion Device Statistics

        #endregion Device Statistics
    }
}
