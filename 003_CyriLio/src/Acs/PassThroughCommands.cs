/*
 * Sends ATA commands to one device path: IDENTIFY, SMART status, attributes, thresholds and logs,
 * general-purpose log reads and writes, SCT commands, sector reads and power-mode commands. Each
 * exchange fills a register set, opens a new PassThrough for the device, calls TrySendCommand and
 * disposes the PassThrough again. Every result is reported as a bool, and exceptions raised while
 * sending are logged and turned into false. The only state kept between calls is which
 * pass-through method last worked, stored per command opcode and once globally, and passed back as
 * the hint for the next PassThrough. Every device exchange runs under one lock object, which
 * callers can also take to keep a multi-step sequence together.
 */
using CyriLio.Info.Acs;
using CyriLio.Interfaces;
using System.Runtime.CompilerServices;
using CyriLio.Util;
using CyriLio.Util.Memory;
using Serilog;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;

namespace CyriLio.Acs {
    /// <summary>
    /// Holds no open device handle between calls. Each command creates and disposes its own
    /// PassThrough, so instances can live long and be shared, with access serialized through
    /// CommandLock.
    /// </summary>
    public unsafe class PassThroughCommands : IDisposable {
        public string DevicePath { get; }
        /// <summary>
        /// This is the global fallback method. It is seeded from the constructor hint or
        /// SetPassThroughMethodHint, and it is overwritten after every successful command of any
        /// opcode. It is used for opcodes that have no entry of their own yet.
        /// </summary>
        private PassThrough.PassThroughMethods? _lastSuccessfulPassThroughMethodValue = null;

        /// <summary>
        /// Copied onto each PassThrough created by this instance. A change takes effect at the next
        /// command, not on one already in flight.
        /// </summary>
        public bool UnsafeDirectIo { get; set; } = false;

        /// <summary>
        /// Controls transport selection. Each PassThrough gets OnlyUsb = IsUsb and OnlyNonUsb =
        /// !IsUsb, so every command is restricted to exactly one of the two transport classes.
        /// </summary>
        public bool IsUsb { get; set; } = false;

        public PassThrough.PassThroughMethods? LastSuccessfulPassThroughMethod => _lastSuccessfulPassThroughMethodValue;

        /// <summary>
        /// Maps an ATA command opcode to the method that last worked for it. Several operations
        /// share one opcode, for example all SMART sub-features use the same command byte, so they
        /// share one entry even when their Feature values differ.
        /// </summary>
        private readonly Dictionary<byte, PassThrough.PassThroughMethods> _lastSuccessfulMethodByCommand = new();

        /// <summary>
        /// When true and a global method is known, that method overrides the per-opcode map in
        /// GetCommandLastSuccessfulPassthroughMethod. The flag is also passed to every PassThrough
        /// as its force argument.
        /// </summary>
        public bool ForcePassThroughMethodHint { get; set; } = false;


        /// <summary>
        /// Monitor locks are reentrant. Wrappers such as TrySctGetFeatureState can therefore call
        /// locked helpers while the caller already holds CommandLock.
        /// </summary>
        private readonly object _commandLockValue = new();
        /// <summary>
        /// Exposed so callers can hold the lock across several calls.
        /// TryReadSctHdaTemperatureHistory, for example, takes and releases it separately for each
        /// of its send, status and read steps.
        /// </summary>
        public object CommandLock => _commandLockValue;

        /// <summary>
        /// The optional hint becomes the initial global method. Until some command succeeds, every
        /// opcode starts from that method.
        /// </summary>
        public PassThroughCommands(string devicePath, bool isUsbDevice = false, PassThrough.PassThroughMethods? passThroughMethodHint = null) {
            DevicePath = devicePath;
            _lastSuccessfulPassThroughMethodValue = passThroughMethodHint;
            IsUsb = isUsbDevice;
        }

        /// <summary>
        /// Replaces only the global fallback. Opcodes already in the per-command map keep their own
        /// method unless ForcePassThroughMethodHint is set.
        /// </summary>
        public void SetPassThroughMethodHint(PassThrough.PassThroughMethods PassThroughMethods) {
            _lastSuccessfulPassThroughMethodValue = PassThroughMethods;
        }
        /// <summary>
        /// Chooses the hint in three steps. First, a forced, known global method wins. Next comes
        /// the method recorded for this opcode. Last comes the global method, which may be null.
        /// Example: force off, this opcode stored as A and the global value B gives A; force on
        /// with the global value B gives B; an opcode never seen gives B.
        /// </summary>
        private PassThrough.PassThroughMethods? GetCommandLastSuccessfulPassthroughMethod(byte command) {
            if (ForcePassThroughMethodHint && _lastSuccessfulPassThroughMethodValue.HasValue) {
                return _lastSuccessfulPassThroughMethodValue.Value;
            }
            if (_lastSuccessfulMethodByCommand.TryGetValue(command, out var lastMethod)) {
                return lastMethod;
            }
            return _lastSuccessfulPassThroughMethodValue;

        }

        /// <summary>
        /// A null method is ignored, so an earlier known-good method is not erased when PassThrough
        /// reports none. Otherwise both the per-opcode entry and the global fallback take the new
        /// value, so the most recent success of any command also becomes the default for opcodes
        /// not seen yet.
        /// </summary>
        private void SetCommandLastSuccessfulPassthroughMethod(byte command, PassThrough.PassThroughMethods? passThroughMethod) {
            if (passThroughMethod == null) {
                return;
            }
            _lastSuccessfulMethodByCommand[command] = passThroughMethod.Value;
            _lastSuccessfulPassThroughMethodValue = passThroughMethod;
        }
        /// <summary>
        /// IDENTIFY into a typed structure. The optional filter is forwarded to TrySendCommand
        /// together with the received data and the method being tried, and its effect on the
        /// attempt is decided there. result is default on any failure.
        /// </summary>
        public bool TryIDENTIFY(
            out Native.ACS_IDENTIFY_DEVICE result,
            Func<Native.ACS_IDENTIFY_DEVICE, PassThrough.PassThroughMethods, bool> filter = null) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying IDENTIFY using ATA pass through. (DevicePath={DevicePath})", DevicePath);

                // Count of one requests a single data block. The LbaMid and LbaHigh values are the
                // same pair the SMART commands in this class send.
                PassThrough.OutCommand_28<Native.ACS_IDENTIFY_DEVICE> command = new();
                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = 0x00;
                command.InRegisters.Command = Winioctl.ID_CMD;

                try {
                    using PassThrough ptI = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!ptI.TrySendCommand(ref command, filter)) {
                        Logger.Verbose("IDENTIFY command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    // The method is recorded only after TrySendCommand returns true. A failed
                    // attempt leaves the per-opcode map unchanged.
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, ptI.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for IDENTIFY using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = default;
                    return false;
                }

                Logger.Verbose("IDENTIFY command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                // Assigned outside the try block, after the using scope has disposed the
                // PassThrough. The data lives in the command's buffer, not in the PassThrough
                // object.
                result = command.Buffer;
                return true;
            }
        }
        /// <summary>
        /// IDENTIFY into a raw 512-byte block. The caller's buffer is copied in as the starting
        /// content. It is written back only on success, so after a false return it still holds
        /// whatever it held before.
        /// </summary>
        public bool TryIDENTIFY(ref NativeData512 buffer) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying IDENTIFY using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.OutCommand_28<NativeData512> command = new();
                command.Buffer = buffer;
                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = 0x00;
                command.InRegisters.Command = Winioctl.ID_CMD;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("IDENTIFY command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for IDENTIFY using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    return false;
                }

                Logger.Verbose("IDENTIFY command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                buffer = command.Buffer;
                return true;
            }
        }
        /// <summary>
        /// Unknown is returned both when the command could not be sent and when it completed with
        /// output registers matching neither known pattern.
        /// </summary>
        public enum SmartStatuses {
            NotFailing,
            Failing,
            Unknown
        }
        public struct SMARTStatus {
            public SmartStatuses Status;
        }
        /// <summary>
        /// Sends the SMART RETURN STATUS sub-command, which carries no data block. The answer comes
        /// back only in the output registers.
        /// </summary>
        public bool TrySMARTStatus(out SMARTStatus result) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying SMART status using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                // Count is left at its default here, unlike the data-reading SMART calls, because
                // no sector is transferred.
                var command = new PassThrough.Command_28();
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = Winioctl.RETURN_SMART_STATUS;
                command.InRegisters.Command = Winioctl.SMART_CMD;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("SMART status command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = new SMARTStatus() { Status = SmartStatuses.Unknown };
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for SMART status using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = new SMARTStatus() { Status = SmartStatuses.Unknown };
                    return false;
                }

                // The decoding relies on the output LbaHigh/LbaMid pair. The threshold-exceeded
                // constants mean Failing, an echo of the values sent means NotFailing, and
                // anything else means Unknown. Example: if the drive returns the same
                // LbaMid/LbaHigh it was given, the status is NotFailing.
                if (command.OutRegisters.LbaHigh == Winioctl.SMART_CYL_HI_THRESHOLD_EXCEEDED &&
                    command.OutRegisters.LbaMid == Winioctl.SMART_CYL_LOW_THRESHOLD_EXCEEDED) {
                    result = new SMARTStatus() { Status = SmartStatuses.Failing };
                }
                else if (command.OutRegisters.LbaHigh == Winioctl.SMART_CYL_HI &&
                         command.OutRegisters.LbaMid == Winioctl.SMART_CYL_LOW) {
                    result = new SMARTStatus() { Status = SmartStatuses.NotFailing };
                }
                else {
                    result = new SMARTStatus() { Status = SmartStatuses.Unknown };
                }
                Logger.Verbose("SMART status command succeeded using ATA pass through. (DevicePath={DevicePath}, Status={Status}, LbaHigh={LbaHigh}, LbaMid={LbaMid})", DevicePath, result.Status, command.OutRegisters.LbaHigh, command.OutRegisters.LbaMid);
                // A true return only means the command got through. The caller still has to check
                // result.Status, which can be Unknown here.
                return true;
            }
        }

        /// <summary>
        /// Reads the SMART attribute block as a typed structure. The raw NativeData512 overload
        /// below sends identical registers and differs only in the buffer type.
        /// </summary>
        public bool TrySMARTAttributes(out Smart.SMART_ATTRIBUTE_DATA result) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying SMART attributes using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.OutCommand_28<Smart.SMART_ATTRIBUTE_DATA> command = new();

                // One block is requested. The Feature value selects the attribute read among the
                // SMART sub-commands, which all share SMART_CMD as their opcode.
                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = Winioctl.READ_ATTRIBUTES;
                command.InRegisters.Command = Winioctl.SMART_CMD;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("SMART attributes command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    // Records the method under SMART_CMD. It is shared with status, thresholds,
                    // logs and enable/disable, so a success here also steers those calls.
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for SMART attributes using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = default;
                    return false;
                }

                result = command.Buffer;
                Logger.Verbose("SMART attributes command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }
        /// <summary>
        /// The same request as the typed overload, with the reply left as an uninterpreted 512-byte
        /// block.
        /// </summary>
        public bool TrySMARTAttributes(out NativeData512 result) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying SMART attributes using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.OutCommand_28<NativeData512> command = new();

                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = Winioctl.READ_ATTRIBUTES;
                command.InRegisters.Command = Winioctl.SMART_CMD;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("SMART attributes command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for SMART attributes using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = default;
                    return false;
                }

                result = command.Buffer;
                Logger.Verbose("SMART attributes command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// Reads the SMART threshold block as a typed structure. Only Feature differs from the
        /// attribute read.
        /// </summary>
        public bool TrySMARTThresholds(out Smart.SMART_THRESHOLD_DATA result) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying SMART thresholds using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.OutCommand_28<Smart.SMART_THRESHOLD_DATA> command = new();

                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = Winioctl.READ_THRESHOLDS;
                command.InRegisters.Command = Winioctl.SMART_CMD;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("SMART thresholds command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for SMART thresholds using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = default;
                    return false;
                }

                result = command.Buffer;
                Logger.Verbose("SMART thresholds command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }
        /// <summary>
        /// Raw 512-byte variant of the threshold read, with the same registers and the same failure
        /// handling.
        /// </summary>
        public bool TrySMARTThresholds(out NativeData512 result) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying SMART thresholds using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.OutCommand_28<NativeData512> command = new();

                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = Winioctl.READ_THRESHOLDS;
                command.InRegisters.Command = Winioctl.SMART_CMD;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("SMART thresholds command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for SMART thresholds using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = default;
                    return false;
                }

                result = command.Buffer;
                Logger.Verbose("SMART thresholds command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }
        /// <summary>
        /// Lets a caller change the buffer in place before it is sent, for example to prepare a
        /// buffer sized for a multi-page log.
        /// </summary>
        public delegate void ConfigureBufferDelegate<SmartErrorLogT>(ref SmartErrorLogT buffer);
        /// <summary>
        /// Reads pageCount pages of the SMART log at logAddress. The log address goes in LbaLow and
        /// the page count in Count. The buffer type decides how the reply is decoded. result is
        /// default on failure.
        /// </summary>
        public bool TrySMARTReadLog<SmartErrorLogT>(Smart.SmartLogAddresses logAddress, byte pageCount, out SmartErrorLogT result, ConfigureBufferDelegate<SmartErrorLogT> configureBuffer = null) where SmartErrorLogT : struct, IFromNative {
            lock (_commandLockValue) {
                Logger.Verbose("Trying SMART error log using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.OutCommand_28<SmartErrorLogT> command = new();

                command.InRegisters.Feature = Winioctl.SMART_READ_LOG;
                command.InRegisters.Count = pageCount;
                // Only the enum's low byte reaches the register, so log address values must fit in
                // 8 bits.
                command.InRegisters.LbaLow = (byte)logAddress;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Command = Winioctl.SMART_CMD;
                // Runs outside the try block. An exception thrown by configureBuffer therefore
                // propagates to the caller instead of being logged and turned into false; the lock
                // is still released by the lock statement.
                configureBuffer?.Invoke(ref command.Buffer);
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("SMART error log command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for SMART error log using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = default;
                    return false;
                }

                result = command.Buffer;
                Logger.Verbose("SMART error log command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// Sends the SMART enable sub-command. Success depends only on TrySendCommand; the status
        /// error bit is not examined here.
        /// </summary>
        public bool TrySMARTEnable() {
            lock (_commandLockValue) {
                Logger.Verbose("Trying to enable SMART using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                var command = new PassThrough.Command_28();
                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = Winioctl.ENABLE_SMART;
                command.InRegisters.Command = Winioctl.SMART_CMD;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("Enable SMART command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to enable SMART using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    return false;
                }

                Logger.Verbose("Enable SMART command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// Mirrors TrySMARTEnable with the disable sub-command. It has the same register layout and
        /// the same success rule.
        /// </summary>
        public bool TrySMARTDisable() {
            lock (_commandLockValue) {
                Logger.Verbose("Trying to disable SMART using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                var command = new PassThrough.Command_28();
                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaMid = Winioctl.SMART_CYL_LOW;
                command.InRegisters.LbaHigh = Winioctl.SMART_CYL_HI;
                command.InRegisters.Feature = Winioctl.DISABLE_SMART;
                command.InRegisters.Command = Winioctl.SMART_CMD;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("Disable SMART command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to disable SMART using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    return false;
                }

                Logger.Verbose("Disable SMART command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// General-purpose log read using 48-bit registers. Count takes the 16-bit page count,
        /// LbaLow the log address and LbaMid the starting page. The caller's buffer is the initial
        /// content and is overwritten only on success.
        /// </summary>
        public bool TryReadLogExt<SmartErrorLogT>(Smart.GeneralPurposeLogAddresses logAddress, ushort page, ushort pageCount, ref SmartErrorLogT buffer) where SmartErrorLogT : struct, IFromNative {
            lock (_commandLockValue) {
                Logger.Verbose("Trying to read general error log using ATA pass through. (DevicePath={DevicePath})", DevicePath);

                PassThrough.OutCommand_48<SmartErrorLogT> command = new();
                command.Buffer = buffer;
                command.InRegisters.Count = pageCount;
                command.InRegisters.LbaLow = (byte)logAddress;
                command.InRegisters.LbaMid = page;
                // TryReadLogExt, TrySctGetStatus and TrySctReadData all use this opcode. They
                // share one per-opcode method entry.
                command.InRegisters.Command = 0x2F;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    // The command also counts as failed when the drive sets the error bit in
                    // GeneralStatus, even if the transport reported success. In that case the
                    // buffer is not copied back.
                    if (!pt.TrySendCommand(ref command) || Ptr.IsFlagSet((byte)command.OutRegisters.GeneralStatus, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        Logger.Verbose("Read general error log command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query general error log using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    return false;
                }
                buffer = command.Buffer;
                Logger.Verbose("Read general error log command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// General-purpose log write with the same register layout as TryReadLogExt. It uses a
        /// different opcode, shared with TrySctSendCommand. data is only sent and nothing is
        /// returned to the caller.
        /// </summary>
        public bool TryWriteLogExt<SmartErrorLogT>(Smart.GeneralPurposeLogAddresses logAddress, ushort page, ushort pageCount, SmartErrorLogT data) where SmartErrorLogT : struct, IToNative {
            lock (_commandLockValue) {
                Logger.Verbose("Trying to write general error log using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.InCommand_48<SmartErrorLogT> command = new();
                command.Buffer = data;
                command.InRegisters.Count = pageCount;
                command.InRegisters.LbaLow = (byte)logAddress;
                command.InRegisters.LbaMid = page;
                command.InRegisters.Command = 0x3F;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    // Success requires both a completed transfer and a clear error bit in
                    // GeneralStatus.
                    if (!pt.TrySendCommand(ref command) || Ptr.IsFlagSet((byte)command.OutRegisters.GeneralStatus, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        Logger.Verbose("Write general error log command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to write general error log using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    return false;
                }

                Logger.Verbose("Write general error log command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// One static logger for every instance. Each message carries DevicePath to tell devices
        /// apart.
        /// </summary>
        private static readonly ILogger Logger = Log.ForContext<PassThroughCommands>();

        /* SCT */
        
        private bool TrySctSendCommand(Smart.SCT_COMMAND data, out Smart.SctReturnStatusCodes sctStatus,
            out Winioctl.IDEREGS_RETURN_48 outRegisters) {
            // Writes one SCT command block into the SCT command/status log at page zero. The
            // drive's extended status is read back from the output registers.
            lock (_commandLockValue) {
                PassThrough.InCommand_48<Smart.SCT_COMMAND> command = new();
                command.Buffer = data;
                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaLow = (byte)Smart.GeneralPurposeLogAddresses.SctCommandStatus;
                command.InRegisters.LbaMid = 0x00;
                command.InRegisters.Command = 0x3F;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    // On failure sctStatus is forced to 0 and outRegisters to default. Callers
                    // must rely on the bool, not on these values.
                    if (!pt.TrySendCommand(ref command) ||
                        Ptr.IsFlagSet((byte)command.OutRegisters.GeneralStatus, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        sctStatus = 0;
                        outRegisters = default;
                        Logger.Verbose("SCT command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        return false;
                    }

                    // The 16-bit SCT status is built from two 8-bit output registers, with Count
                    // as the low byte and LbaLow as the high byte. Example: Count 0x04 and LbaLow
                    // 0x01 give 0x0104.
                    sctStatus = (Smart.SctReturnStatusCodes)(ushort)((command.OutRegisters.Count & 0xFF) | (command.OutRegisters.LbaLow & 0xFF) << 8);
                    outRegisters = command.OutRegisters;
                    // The write opcode's method entry is also updated by TryWriteLogExt. An SCT
                    // command and a log write therefore steer each other's hint.
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to send SCT command using ATA pass through. (DevicePath={DevicePath}, ActionCode={ActionCode}, FunctionCode={FunctionCode})", DevicePath, data.ActionCode, data.FunctionCode);
                    sctStatus = 0;
                    outRegisters = default;
                    return false;
                }

                Logger.Verbose("SCT command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// Reads one page from the SCT command/status log, which holds the status block for the
        /// most recent SCT command. It is used by the temperature history loop to watch a running
        /// command.
        /// </summary>
        public bool TrySctGetStatus(out Smart.SCT_STATUS result) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying to get SCT status using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.OutCommand_48<Smart.SCT_STATUS> command = new();
                command.InRegisters.Count = 0x01;
                command.InRegisters.LbaLow = (byte)Smart.GeneralPurposeLogAddresses.SctCommandStatus;
                command.InRegisters.LbaHigh = 0x00;
                command.InRegisters.Command = 0x2F;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command) ||
                        Ptr.IsFlagSet((byte)command.OutRegisters.GeneralStatus, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        Logger.Verbose("Get SCT status command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to get SCT status using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = default;
                    return false;
                }


                // The status block is valid only when the method returns true. Otherwise result is
                // default.
                result = command.Buffer;
                Logger.Verbose("Get SCT status command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// Reads pageCount pages from the SCT data transfer log. This is the second half of a
        /// data-table request, run after TrySctSendCommand has started the table command.
        /// </summary>
        private bool TrySctReadData<SctDataT>(ushort pageCount, out SctDataT result) where SctDataT : struct, IFromNative {
            lock (_commandLockValue) {
                PassThrough.OutCommand_48<SctDataT> command = new();
                command.InRegisters.Count = pageCount;
                command.InRegisters.LbaLow = (byte)Smart.GeneralPurposeLogAddresses.SctDataTransfer;
                command.InRegisters.LbaMid = 0x00;
                command.InRegisters.Command = 0x2F;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command) ||
                        Ptr.IsFlagSet((byte)command.OutRegisters.GeneralStatus, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        Logger.Verbose("Read SCT data command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query SCT data pages using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = default;
                    return false;
                }


                result = command.Buffer;
                Logger.Verbose("Read SCT data command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// Sends a feature-state query and builds the state from output Count (low byte) and LbaLow
        /// (high byte). sctStatus is not examined, so a true return only means the command was
        /// accepted without an error bit.
        /// </summary>
        public bool TrySctGetFeatureState(Smart.SctFeatereCodes featureCode, out ulong result) {
            Logger.Verbose("Trying to get SCT feature state using ATA pass through. (DevicePath={DevicePath}, FeatureCode={FeatureCode})", DevicePath, featureCode);

            if (!TrySctSendCommand(Smart.SCT_COMMAND.CreateSctGetFeatureStateCommand(featureCode),
                    out var sctStatus, out var outRegisters)) {
                Logger.Verbose("Get SCT feature state command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                result = default;
                return false;
            }

            // Example: Count 0x02 and LbaLow 0x00 give a result of 2.
            result = (ulong)(outRegisters.Count | (outRegisters.LbaLow & 0xFF) << 8);
            Logger.Verbose("Get SCT feature state command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
            return true;
        }

        /// <summary>
        /// Same register decoding as TrySctGetFeatureState, but the 16-bit value is cast to
        /// SctOptionFlags. result is 0 on failure.
        /// </summary>
        public bool TrySctGetFeatureOptionFlags(Smart.SctFeatereCodes featureCode, out Smart.SctOptionFlags result) {
            Logger.Verbose("Trying to get SCT feature option flags using ATA pass through. (DevicePath={DevicePath}, FeatureCode={FeatureCode})", DevicePath, featureCode);

            if (!TrySctSendCommand(Smart.SCT_COMMAND.CreateSctGetFeatureOptionFlagsCommand(featureCode),
                    out var sctStatus, out var outRegisters)) {
                Logger.Verbose("Get SCT feature option flags command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                result = 0;
                return false;
            }

            result = (Smart.SctOptionFlags)(ushort)(outRegisters.Count | (outRegisters.LbaLow & 0xFF) << 8);
            Logger.Verbose("Get SCT feature option flags command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
            return true;
        }
        /// <summary>
        /// Sends a set-feature command built from the code, state and option flags. Success is
        /// judged only by TrySctSendCommand, and the returned SCT status and registers are not
        /// used.
        /// </summary>
        public bool TrySctSetFeatureState(Smart.SctFeatereCodes theFeatureCode, ushort theState, Smart.SctOptionFlags theOptionFlags) {
            Logger.Verbose("Trying to set SCT feature state using ATA pass through. (DevicePath={DevicePath}, FeatureCode={FeatureCode}, State={State}, OptionFlags={OptionFlags})", DevicePath, theFeatureCode, theState, theOptionFlags);

            if (!TrySctSendCommand(
                    Smart.SCT_COMMAND.CreateSctSetFeatureCommand(theFeatureCode, theState, theOptionFlags),
                    out var sctStatus, out var outRegisters)) {
                Logger.Verbose("Set SCT feature state command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return false;
            }

            Logger.Verbose("Set SCT feature state command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
            return true;
        }
        /// <summary>
        /// Runs three steps: send the data-table command, wait while the drive reports it as
        /// executing, then read one page from the data transfer log. Each step takes the lock
        /// separately, so a caller needing the whole sequence undisturbed can hold CommandLock
        /// around the call.
        /// </summary>
        public bool TryReadSctHdaTemperatureHistory(out Smart.SCT_HDA_TEMPERATURES result) {
            Logger.Verbose("Trying to read SCT HDA temperature history using ATA pass through. (DevicePath={DevicePath})", DevicePath);

            if (!TrySctSendCommand(Smart.SCT_COMMAND.CreateSctDataTableCommand(Smart.SctDataTables.HdaTemperatureHistory),
                    out var sctStatus, out var outRegisters)) {
                Logger.Verbose("Read SCT HDA temperature history command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                result = default;
                return false;
            }

            // Only two SCT status values let the sequence continue: Success, which reads
            // immediately, or SctCommandExecuting, which waits first. Any other value ends the
            // call with false.
            if (sctStatus != Smart.SctReturnStatusCodes.SctCommandExecuting && sctStatus != Smart.SctReturnStatusCodes.Success) {
                Logger.Verbose("Unable to query for SCT HDA temperature. Bad sct return status 0x{Status:X}. (DevicePath={DevicePath})", sctStatus, DevicePath);
                result = default;
                return false;
            }
            // Each polling pass reads the status block and checks that it still describes a
            // data-table action with function code 0x0001. It then checks the 30 s budget, sleeps
            // 250 ms, and repeats while the extended status is still executing.
            if (sctStatus == Smart.SctReturnStatusCodes.SctCommandExecuting) {
                Stopwatch sw = Stopwatch.StartNew();
                Smart.SCT_STATUS sctGetStatus = new();
                do {
                    if (!TrySctGetStatus(out sctGetStatus)) {
                        Logger.Verbose("Read SCT HDA temperature history command failed waiting for status. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    // If another SCT command has replaced ours, the status block no longer
                    // describes this request and waiting would be meaningless, so the call fails.
                    if (sctGetStatus.Value.FunctionCode != 0x0001 ||
                        sctGetStatus.Value.ActionCode != (ushort)Smart.ActionCodes.SctDataTables) {
                        Logger.Verbose("Incorrect action / function waiting for SCT status retrieving HDA temperature. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                           
                    }
                    // With a 250 ms sleep per pass, the 30 s limit allows about 120 polls before
                    // giving up.
                    if (sw.Elapsed > TimeSpan.FromSeconds(30)) {
                        Logger.Verbose("Timeout waiting for SCT status retrieving HDA temperature. (DevicePath={DevicePath})", DevicePath);
                        result = default;
                        return false;
                    }
                    Thread.Sleep(250);
                } while (sctGetStatus.Value.ExtendedStatusCode == Smart.SctReturnStatusCodes.SctCommandExecuting);
            }

            // A single page is read. The SCT_HDA_TEMPERATURES layout is assumed to fit in it.
            if (!TrySctReadData<Smart.SCT_HDA_TEMPERATURES>(0x01, out result)) {
                Logger.Verbose("Read SCT HDA temperature history command failed reading data. (DevicePath={DevicePath})", DevicePath);
                return false;
            }


            Logger.Verbose("Read SCT HDA temperature history command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
            return true;
        }

        /// <summary>
        /// 28-bit LBA sector read into the caller's array at bufferOffset. It locks only inside
        /// TryDataOut. Only the low 8 bits of sectorCount reach Count; for example, 256 becomes 0.
        /// </summary>
        public bool TryRead(uint sectorOffset, int sectorCount, uint bytesPerSector, byte[] buffer, int bufferOffset = 0) {
            Logger.Verbose("Trying to read sectors using ATA pass through. (DevicePath={DevicePath}, SectorOffset={SectorOffset}, SectorCount={SectorCount})", DevicePath, sectorOffset, sectorCount);

            PassThrough.OutCommand_28<Native.DATA> command = new();
            command.InRegisters.Count = (byte)sectorCount;
            command.InRegisters.Device = 0x40;
            // sectorOffset is a uint, but SetLba places it into 28-bit registers. Offsets beyond
            // that range depend on how SetLba packs the value.
            command.InRegisters.SetLba(sectorOffset);
            command.InRegisters.Command = (byte)Native.ATA_COMMANDS.ReadSectors;
            command.Buffer.Buffer = buffer;
            command.Buffer.BufferOffset = bufferOffset;
            // The multiplication is done in long so the product cannot overflow int before the
            // cast. Example: 128 sectors × 512 bytes gives a LengthToTransmit of 65536.
            command.Buffer.LengthToTransmit = (int)(sectorCount * (long)bytesPerSector);

            if (!TryDataOut(command)) {
                Logger.Verbose("Read sectors command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return false;
            }
            Logger.Verbose("Read sectors command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
            return true;
        }

        /// <summary>
        /// CHS sector read. Count, sector, cylinder and head are placed directly into the 28-bit
        /// registers, and retry selects between the retrying and non-retrying read opcodes.
        /// </summary>
        public bool TryReadChs(ushort cylinder, byte head, byte sector, byte sectorCount, uint bytesPerSector, byte[] buffer, int bufferOffset = 0, bool device = false, bool retry = true) {
            Logger.Verbose("Trying to read sectors using ATA pass through. (DevicePath={DevicePath}, Cylinder={Cylinder}, Head={Head}, Sector={Sector}, SectorCount={SectorCount})", DevicePath, cylinder, head, sector, sectorCount);

            PassThrough.OutCommand_28<Native.DATA> command = new();
            command.InRegisters.Count = sectorCount;
            command.InRegisters.LbaLow = sector;
            // The cylinder is split into two bytes. Example: cylinder 0x1234 gives LbaMid 0x34 and
            // LbaHigh 0x12.
            command.InRegisters.LbaMid = (byte)(cylinder & 0xFF);
            command.InRegisters.LbaHigh = (byte)(cylinder >> 8);
            // The device bit picks 0x0A or 0x0B for the high nibble, and the head fills the low
            // nibble, masked to 4 bits. Because & binds tighter than |, the result is (nibble <<
            // 4) | (head & 0xF). Example: device false and head 5 give 0xA5; head 0x13 is masked
            // to 3.
            command.InRegisters.Device = (byte)(((device ? 0x0B : 0x0A) << 4) |
                                                head & 0xF);
            command.InRegisters.Command = retry
                ? (byte)Native.ATA_COMMANDS.ReadSectors
                : (byte)Native.ATA_COMMANDS.ReadSectorsNoRetry;
            command.Buffer.Buffer = buffer;
            command.Buffer.BufferOffset = bufferOffset;
            // sectorCount is at most 255, so the int product stays small for normal sector sizes.
            // Example: 255 × 512 gives 130560.
            command.Buffer.LengthToTransmit = sectorCount * (int)bytesPerSector;

            if (!TryDataOut(command)) {
                Logger.Verbose("Read sectors (CHS) command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return false;
            }
            Logger.Verbose("Read sectors (CHS) command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
            return true;
        }

        /// <summary>
        /// 48-bit read-verify with no data transfer. Count takes the low 16 bits of sectorCount and
        /// SetLba takes the 64-bit offset. It fails if the transport fails or the drive sets the
        /// error bit in Status.
        /// </summary>
        public bool TryReadVerifySectorExt(ulong sectorOffset, int sectorCount) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying to read verify sectors using ATA pass through. (DevicePath={DevicePath}, SectorOffset={SectorOffset}, SectorCount={SectorCount})", DevicePath, sectorOffset, sectorCount);


                PassThrough.Command_48 command = new();
                command.InRegisters.Count = (ushort)sectorCount;
                command.InRegisters.Device = 0x40;
                command.InRegisters.SetLba(sectorOffset);
                command.InRegisters.Command = (byte)Native.ATA_COMMANDS.ReadVerifySectorsExt;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("Read verify sector command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        return false;
                    }

                    // Checks Status, not GeneralStatus as the log and SCT methods do. The drive's
                    // Err register is logged for diagnosis.
                    if (Ptr.IsFlagSet(command.OutRegisters.Status, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        Logger.Verbose("Unable to read verify sector using ATA pass through. Drive returned error 0x{Err:X}. (DevicePath={DevicePath})", command.OutRegisters.Err, DevicePath);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to read verify sector using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    return false;
                }

                Logger.Verbose("Read verify sector command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /// <summary>
        /// Shared sender for commands without a data phase, used by set-features, idle, standby and
        /// standby-immediate. It works on a local copy of the command so the caller's register
        /// values are what the hint lookup and the recorded opcode use.
        /// </summary>
        private bool TryNonData(PassThrough.Command_28 command) {
            lock (_commandLockValue) {
                var nonDataCommand = command;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(nonDataCommand.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref nonDataCommand)) {
                        return false;
                    }
                    // A transport success with the error bit set in Status still counts as
                    // failure. Err and GeneralErr are both logged.
                    if (Ptr.IsFlagSet(nonDataCommand.OutRegisters.Status, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        Logger.Verbose("Unable to execute non data command 0x{Command:X} using ATA pass through. Drive returned error 0x{Err:X}. (DevicePath={DevicePath}, GeneralErr={GeneralErr})", nonDataCommand.InRegisters.Command, nonDataCommand.OutRegisters.Err, DevicePath, nonDataCommand.OutRegisters.GeneralErr);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to execute non data command 0x{Command:X} using ATA pass through. (DevicePath={DevicePath})", nonDataCommand.InRegisters.Command, DevicePath);
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Sends a 28-bit command whose data comes back from the device, and is used by TryRead and
        /// TryReadChs. The error bit in Status decides failure after a completed transfer, as in
        /// TryNonData.
        /// </summary>
        private bool TryDataOut<T>(PassThrough.OutCommand_28<T> command) where T : struct, IFromNative {
            lock (_commandLockValue) {
                var sentCommand = command;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(sentCommand.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref sentCommand)) {
                        return false;
                    }
                    if (Ptr.IsFlagSet(sentCommand.OutRegisters.Status, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        Logger.Verbose("Unable to read data using ATA pass through. Drive returned error 0x{Err:X}. (DevicePath={DevicePath}, GeneralErr={GeneralErr})", sentCommand.OutRegisters.Err, DevicePath, sentCommand.OutRegisters.GeneralErr);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to read data using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Counterpart of TryDataOut for commands that send a buffer to the device, with the same
        /// method lookup, error-bit check and method recording.
        /// </summary>
        private bool TryDataIn<T>(PassThrough.InCommand_28<T> command) where T : struct, IToNative {
            lock (_commandLockValue) {
                var sentCommand = command;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(sentCommand.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref sentCommand)) {
                        return false;
                    }
                    if (Ptr.IsFlagSet(sentCommand.OutRegisters.Status, (byte)Winioctl.IdeReturnGeneralStatus.StatusError)) {
                        Logger.Verbose("Unable to write data using ATA pass through. Drive returned error 0x{Err:X}. (DevicePath={DevicePath}, GeneralErr={GeneralErr})", sentCommand.OutRegisters.Err, DevicePath, sentCommand.OutRegisters.GeneralErr);
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to write data using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    return false;
                }
                return true;
            }
        }
        /// <summary>
        /// SET FEATURES with the sub-command in Feature. sectorCount fills Count for sub-commands
        /// that take a value there and defaults to 0.
        /// </summary>
        public bool TrySetFeatures(Native.FEATURES feature, byte sectorCount = 0) {
            Logger.Verbose("Trying to set features using ATA pass through. (DevicePath={DevicePath}, Feature={Feature}, SectorCount={SectorCount})", DevicePath, feature, sectorCount);

            PassThrough.Command_28 command = new();
            command.InRegisters.Command = (byte)Native.ATA_COMMANDS.SetFeatures;
            command.InRegisters.Feature = (byte)feature;
            command.InRegisters.Count = sectorCount;

            return TryNonData(command);
        }



        /// <summary>
        /// IDLE with the standby timer value in Count. The value goes to the drive unchanged, and
        /// its interpretation is left to the drive.
        /// </summary>
        public bool TryIdle(byte standByTimer) {
            Logger.Verbose("Trying to idle using ATA pass through. (DevicePath={DevicePath}, StandByTimer={StandByTimer})", DevicePath, standByTimer);


            PassThrough.Command_28 command = new();
            command.InRegisters.Command = (byte)Native.ATA_COMMANDS.Idle;
            command.InRegisters.Count = standByTimer;

            return TryNonData(command);
        }

        /// <summary>
        /// Without unload, only the opcode is sent. With unload, Feature, Count and the LBA are set
        /// to the fixed values below before sending.
        /// </summary>
        public bool TryIdleImmediate(bool shouldUnload) {
            Logger.Verbose("Trying to idle immediate using ATA pass through. (DevicePath={DevicePath}, ShouldUnload={ShouldUnload})", DevicePath, shouldUnload);


            PassThrough.Command_28 command = new();
            command.InRegisters.Command = (byte)Native.ATA_COMMANDS.IdleImmediate;
            if (shouldUnload) {
                command.InRegisters.Feature = 0x44;
                command.InRegisters.Count = 0x00;
                command.InRegisters.SetLba(0x554E4Cu);
            }

            return TryNonData(command);
        }

        /// <summary>
        /// STANDBY with the timer value in Count, sent through TryNonData like the idle commands.
        /// </summary>
        public bool TryStandby(byte standByTimer) {
            Logger.Verbose("Trying to standby using ATA pass through. (DevicePath={DevicePath}, StandByTimer={StandByTimer})", DevicePath, standByTimer);


            PassThrough.Command_28 command = new();
            command.InRegisters.Command = (byte)Native.ATA_COMMANDS.Standby;
            command.InRegisters.Count = standByTimer;

            return TryNonData(command);
        }

        /// <summary>
        /// STANDBY IMMEDIATE needs only the opcode. Every other register stays at its default.
        /// </summary>
        public bool TryStandbyImmediate() {
            Logger.Verbose("Trying to standby immediate using ATA pass through. (DevicePath={DevicePath})", DevicePath);


            PassThrough.Command_28 command = new();
            command.InRegisters.Command = (byte)Native.ATA_COMMANDS.StandbyImmediate;

            return TryNonData(command);
        }
        /// <summary>
        /// Reads the power mode from the output Count register. On failure result is set to
        /// Standby, which cannot be told apart from a real Standby answer, so callers must check
        /// the bool first.
        /// </summary>
        public bool TryCheckPowerMode(out Native.PowerModes result) {
            lock (_commandLockValue) {
                Logger.Verbose("Trying to check power mode using ATA pass through. (DevicePath={DevicePath})", DevicePath);


                PassThrough.Command_28 command = new();
                command.InRegisters.Command = (byte)Native.ATA_COMMANDS.CheckPowerMode;
                try {
                    using PassThrough pt = new(DevicePath, GetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command), ForcePassThroughMethodHint, trySca: true) {
                        UnsafeDirectIo = UnsafeDirectIo, OnlyUsb = IsUsb, OnlyNonUsb = !IsUsb
                    };
                    if (!pt.TrySendCommand(ref command)) {
                        Logger.Verbose("Check power mode command failed using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                        result = Native.PowerModes.Standby;
                        return false;
                    }
                    SetCommandLastSuccessfulPassthroughMethod(command.InRegisters.Command, pt.LastSuccessfulPassThroughMethod);
                }
                catch (Exception e) {
                    Logger.Warning(e, "Unable to query for SMART thresholds using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                    result = Native.PowerModes.Standby;
                    return false;
                }

                // Any Count value is cast directly. A byte with no matching enum member is still
                // returned, as an unnamed PowerModes value.
                result = (Native.PowerModes)command.OutRegisters.Count;
                Logger.Verbose("Check power mode command succeeded using ATA pass through. (DevicePath={DevicePath})", DevicePath);
                return true;
            }
        }

        /* IDisposable Stuff */

        private bool
            disposedValue = false;


        /// <summary>
        /// Only records disposal. Device objects are created and disposed per command, so no handle
        /// is held here to release.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!disposedValue) {
                disposedValue = true;
            }
        }

        /// <summary>
        /// Standard dispose pattern that calls Dispose(true) and suppresses finalization.
        /// </summary>
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
