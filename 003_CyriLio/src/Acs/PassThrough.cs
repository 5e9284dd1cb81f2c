/*
 * Sends ATA commands to a storage device by trying one pass-through route after another until one
 * succeeds. On Windows the routes are SMART IOCTLs, SCSI miniport SRBs, ATA_PASS_THROUGH_EX, SAT
 * CDBs through SCSI pass-through, and two vendor bridge CDB formats; on Linux they are SAT CDBs
 * through the SG_IO ioctl. The constructor fixes the try order. Each public TrySendCommand
 * overload builds an AcsCommand with CommandFactory and hands it to the private generic
 * TrySendCommand, which filters the order, dispatches each route to its TrySend* method and copies
 * the result back into the caller's struct. Device handles are opened lazily by their getters and
 * reopened whenever they are null or closed, and LastSuccessfulPassThroughMethod records the route
 * that last worked.
 */
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Threading;
using CyriLio.Interfaces;
using CyriLio.Util;
using CyriLio.Platforms.linux.Helpers;
using Microsoft.Win32.SafeHandles;
using SatProtocol = CyriLio.Platforms.linux.Acs.SatProtocol;
using sg_io_hdr = CyriLio.Platforms.linux.Acs.sg_io_hdr;

namespace CyriLio.Acs;

/// <summary>
/// Owns up to two native handles, the device handle and a SCSI port handle, and only Dispose closes
/// them; the finalizer path does not touch either handle.
/// </summary>
public class PassThrough : IDisposable
{
    /// <summary>
    /// Route attempts and their failures log at Verbose level; only failures to open a handle or to
    /// read the SCSI address log at Warning.
    /// </summary>
    private static readonly Serilog.ILogger Logger = Serilog.Log.ForContext<PassThrough>();

    /// <summary>
    /// Try order built once by the constructor. QueryOrder returns this same list instance, so a
    /// caller that edits it changes the order walked by every later TrySendCommand.
    /// </summary>
    private List<PassThroughMethods> QueryOrderValue = [];
    public List<PassThroughMethods> QueryOrder => QueryOrderValue;


    /// <summary>
    /// Routes usable through a USB bridge on each platform. The constructor appends them after the
    /// direct routes and skips any already present. On an OS other than Windows or Linux, every one
    /// of these four static arrays is empty.
    /// </summary>
    public static readonly PassThroughMethods[] UsbPassthroughMethods = OperatingSystem.IsWindows() ? [
        PassThroughMethods.ScsiPassthrough,
        PassThroughMethods.ScsiPassthrough48,
        PassThroughMethods.ScsiPassthroughSunplus,
        PassThroughMethods.ScsiPassthroughJmicron,
        PassThroughMethods.SmartIoctl
    ] : OperatingSystem.IsLinux() ? [
        PassThroughMethods.ScsiPassthrough,
        PassThroughMethods.ScsiPassthrough48
    ] : [];

    /// <summary>
    /// Subset used when OnlyUsb is set. On Windows it leaves out the two vendor bridge CDB routes
    /// and keeps SCSI pass-through with 12- and 16-byte CDBs plus the SMART IOCTL.
    /// </summary>
    public static readonly PassThroughMethods[] UsbSafePassthroughMethods = OperatingSystem.IsWindows() ? [
        PassThroughMethods.ScsiPassthrough,
        PassThroughMethods.ScsiPassthrough48,
        PassThroughMethods.SmartIoctl
    ] : OperatingSystem.IsLinux() ? [
        PassThroughMethods.ScsiPassthrough,
        PassThroughMethods.ScsiPassthrough48
    ] : [];

    /// <summary>
    /// Routes allowed when OnlyNonUsb is set and UnsafeDirectIo is false. Compared with
    /// NonUsbUnSafePassthroughMethods, it leaves out both SCSI miniport routes.
    /// </summary>
    public static readonly PassThroughMethods[] NonUsbSafePassthroughMethods = OperatingSystem.IsWindows() ? [
        PassThroughMethods.AtaPassThrough,
        PassThroughMethods.SmartIoctl,
        PassThroughMethods.ScsiPassthrough,
        PassThroughMethods.ScsiPassthrough48
    ] : OperatingSystem.IsLinux() ? [
        PassThroughMethods.ScsiPassthrough,
        PassThroughMethods.ScsiPassthrough48
    ] : [];

    /// <summary>
    /// List used when UnsafeDirectIo is true, and also the head of every constructed try order.
    /// That is why, on Windows with no hint, both miniport routes come first.
    /// </summary>
    public static readonly PassThroughMethods[] NonUsbUnSafePassthroughMethods = OperatingSystem.IsWindows() ? [
        PassThroughMethods.ScsiMiniportClassDriver,
        PassThroughMethods.ScsiMiniportPortDriver,
        PassThroughMethods.AtaPassThrough,
        PassThroughMethods.SmartIoctl,
        PassThroughMethods.ScsiPassthrough,
        PassThroughMethods.ScsiPassthrough48
    ] : OperatingSystem.IsLinux() ? [
        PassThroughMethods.ScsiPassthrough,
        PassThroughMethods.ScsiPassthrough48
    ] : [];

    /// <summary>
    /// Both flags narrow the try order at send time, not at construction. If both are set, OnlyUsb
    /// wins because the filter checks it first.
    /// </summary>
    public bool OnlyUsb { get; set; }
    public bool OnlyNonUsb { get; set; }

    private SafeFileHandle? _deviceHandle;

    public string DevicePath { get; }
    /// <summary>
    /// Opens the device lazily and reopens it whenever the cached handle is null or closed; the
    /// SCSI miniport route closes it after every attempt. On Windows a failed CreateFile is logged,
    /// disposed and replaced by null, so the next access tries again. On Linux the value returned
    /// by Handles.OpenHandle is cached as it is.
    /// </summary>
    [SupportedOSPlatform("windows")]
    [SupportedOSPlatform("linux")]
    public SafeFileHandle? DeviceHandle
    {
        get
        {
            if (_deviceHandle is null || _deviceHandle.IsClosed)
            {
                if (OperatingSystem.IsWindows())
                {
                    var attributes = Winbase.EFileAttributes.FILE_ATTRIBUTE_DEVICE;
                    var access = Winbase.EFileAccess.GENERIC_READ | Winbase.EFileAccess.GENERIC_WRITE;
                    var devicePath = DevicePath;

                    _deviceHandle = Winbase.CreateFile(devicePath, access,
                        Winbase.EFileShare.FILE_SHARE_READ | Winbase.EFileShare.FILE_SHARE_WRITE, IntPtr.Zero,
                        Winbase.ECreationDisposition.OPEN_EXISTING, attributes, IntPtr.Zero);

                    if (_deviceHandle.IsInvalid)
                    {
                        Logger.Warning("Error opening handle to {DevicePath}. (Error: {Win32Error})", devicePath,
                            Marshal.GetLastWin32Error()
                        );

                        _deviceHandle.Dispose();
                        _deviceHandle = null;
                    }
                }
                else if (OperatingSystem.IsLinux())
                {
                    _deviceHandle = Handles.OpenHandle(DevicePath, false, false, false);
                }
            }

            return _deviceHandle;
        }
    }

    private bool _scsiAddressTried;
    private Ntddscsi.SCSI_ADDRESS? _scsiAddress;
    /// <summary>
    /// Asks the driver once for the SCSI address behind DevicePath. _scsiAddressTried is set before
    /// any work is done, so a missing handle or a failed IOCTL leaves null cached for the life of
    /// the object and the query is never repeated.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public Ntddscsi.SCSI_ADDRESS? ScsiAddress
    {
        get
        {
            if (!_scsiAddressTried)
            {
                _scsiAddressTried = true;
                if (DeviceHandle == null)
                {
                    return null;
                }

                // The structure is filled in unmanaged memory and copied out with PtrToStructure.
                // The finally block frees the buffer on both the success and the failure return.
                var size = Marshal.SizeOf(typeof(Ntddscsi.SCSI_ADDRESS));
                var ptr  = Marshal.AllocHGlobal(size);
                try
                {
                    if (!Winbase.DeviceIoControl(DeviceHandle.DangerousGetHandle(),
                            (uint)Ntddscsi.IOCTL_SCSI_GET_ADDRESS,
                            IntPtr.Zero,
                            0,
                            ptr,
                            (uint)size,
                            out _,
                            IntPtr.Zero
                        ))
                    {
                        Logger.Warning("Error querying {DevicePath} for SCSI address. (Error: {Win32Error})", DevicePath,
                            Marshal.GetLastWin32Error()
                        );

                        return null;
                    }

                    _scsiAddress = Marshal.PtrToStructure<Ntddscsi.SCSI_ADDRESS>(ptr);
                }
                finally
                {
                    Marshal.FreeHGlobal(ptr);
                }
            }

            return _scsiAddress;
        }
    }

    private SafeFileHandle? _scsiDeviceHandle;
    /// <summary>
    /// Opens the SCSI port device of the adapter reported by ScsiAddress; for example, PortNumber 2
    /// gives the path \\.\Scsi2:. It returns null without trying when no address is known. A failed
    /// open is logged and set to null, so the next access tries again, and delete sharing is also
    /// granted, unlike on the device handle.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public SafeFileHandle? ScsiDeviceHandle
    {
        get
        {
            if (ScsiAddress == null)
            {
                return null;
            }

            if (_scsiDeviceHandle is null || _scsiDeviceHandle.IsClosed)
            {
                var attributes = Winbase.EFileAttributes.FILE_ATTRIBUTE_DEVICE;
                var access = Winbase.EFileAccess.GENERIC_READ | Winbase.EFileAccess.GENERIC_WRITE;
                var devicePath = $"\\\\.\\Scsi{ScsiAddress.Value.PortNumber}:";

                _scsiDeviceHandle = Winbase.CreateFile(devicePath, access,
                    Winbase.EFileShare.FILE_SHARE_READ | Winbase.EFileShare.FILE_SHARE_WRITE |
                    Winbase.EFileShare.FILE_SHARE_DELETE, IntPtr.Zero,
                    Winbase.ECreationDisposition.OPEN_EXISTING, attributes, IntPtr.Zero);

                if (_scsiDeviceHandle.IsInvalid)
                {
                    _scsiDeviceHandle.Dispose();
                    _scsiDeviceHandle = null;

                    Logger.Warning("Error opening handle to {DevicePath}. (Error: {Win32Error})", devicePath,
                        Marshal.GetLastWin32Error()
                    );
                }
            }

            return _scsiDeviceHandle;
        }
    }

    /// <summary>
    /// Identifies one route. The member order carries no meaning here; the try order comes from the
    /// constructor and the hint.
    /// </summary>
    public enum PassThroughMethods
    {
        SmartIoctl,
        ScsiMiniportClassDriver,
        ScsiMiniportPortDriver,
        AtaPassThrough,
        ScsiPassthrough,
        ScsiPassthrough48,
        ScsiPassthroughSunplus,
        ScsiPassthroughJmicron
    }

    /// <summary>
    /// Set only when a route succeeds and its result passes the filter. A failed send leaves the
    /// previous value in place.
    /// </summary>
    public PassThroughMethods? LastSuccessfulPassThroughMethod { get; private set; }

    /// <summary>
    /// The constructor hint. The OnlyUsb and OnlyNonUsb filters always keep it, even when the
    /// filter's allowed list does not contain it.
    /// </summary>
    public PassThroughMethods? PreferredPassThroughMethod { get; }

    /// <summary>
    /// Chooses between the two non-USB lists when OnlyNonUsb is set; otherwise it has no effect.
    /// </summary>
    public bool UnsafeDirectIo { get; set; }

    /// <summary>
    /// The hint is tried first; with forcePassThroughMethodHint it is the only method tried. Then
    /// come this platform's methods, direct routes before USB bridge routes. trySca includes the
    /// SCSI-to-ATA translation routes (SCSI pass-through, 12 and 16 byte, and the bridge variants).
    /// </summary>
    public PassThrough(string devicePath, PassThroughMethods? passThroughMethodHint = null, bool forcePassThroughMethodHint = false, bool trySca = false)
    {
        DevicePath = devicePath;
        PreferredPassThroughMethod = passThroughMethodHint;
        if (passThroughMethodHint.HasValue)
        {
            QueryOrderValue.Add(passThroughMethodHint.Value);
            // A forced hint gives a one-entry order. The hint is never subject to the trySca
            // filter, so on Linux a non-SCSI hint such as SmartIoctl reaches the dispatch switch
            // and throws NotSupportedException.
            if (forcePassThroughMethodHint) return;
        }
        // Example on Windows with no hint: with trySca false the order is ScsiMiniportClassDriver,
        // ScsiMiniportPortDriver, AtaPassThrough, SmartIoctl. With trySca true it continues with
        // ScsiPassthrough, ScsiPassthrough48, ScsiPassthroughSunplus and ScsiPassthroughJmicron,
        // each once despite appearing in both lists. On Linux every listed route is a SCSI one, so
        // trySca false with no hint leaves the order empty and every send returns false.
        foreach (var method in NonUsbUnSafePassthroughMethods.Concat(UsbPassthroughMethods))
        {
            bool isSca = method is PassThroughMethods.ScsiPassthrough or PassThroughMethods.ScsiPassthrough48
                or PassThroughMethods.ScsiPassthroughSunplus or PassThroughMethods.ScsiPassthroughJmicron;
            if ((trySca || !isSca) && !QueryOrderValue.Contains(method))
                QueryOrderValue.Add(method);
        }
    }

    /// <summary>
    /// Non-data 28-bit command. CommandFactory builds an AcsCommand, the shared loop runs it, and
    /// only the returned registers are copied back. The registers are copied even when the result
    /// is false, so callers must check the return value before trusting them.
    /// </summary>
    public bool TrySendCommand(ref Command_28 command)
    {
        // With _sync set, each public overload holds one lock shared by every instance for the
        // whole attempt, which serializes commands across devices. The lock is released in finally
        // even if a route throws.
        if (_sync)
        {
            Monitor.Enter(__sharedLock);
        }

        try
        {
            var acsTaskFile = new AcsCommand<EmptyBuffer, EmptyBuffer>();
            acsTaskFile = CommandFactory.FromCommand(command);

            var result = TrySendCommand(ref acsTaskFile, null);
            command.OutRegisters = acsTaskFile.OutRegisters_28;

            return result;
        }
        finally
        {
            if (_sync)
            {
                Monitor.Exit(__sharedLock);
            }
        }
    }
    /// <summary>
    /// Same as the 28-bit overload but with 48-bit registers. Routes that reject 48-bit commands
    /// (SMART IOCTL, miniport, 12-byte SCSI pass-through and both vendor bridges) just report
    /// failure, and the loop moves to the next route.
    /// </summary>
    public bool TrySendCommand(ref Command_48 command)
    {
        if (_sync)
        {
            Monitor.Enter(__sharedLock);
        }

        try
        {
            var acsTaskFile = new AcsCommand<EmptyBuffer, EmptyBuffer>();
            acsTaskFile = CommandFactory.FromCommand(command);

            var result = TrySendCommand(ref acsTaskFile, null);
            command.OutRegisters = acsTaskFile.OutRegisters_48;

            return result;
        }
        finally
        {
            if (_sync)
            {
                Monitor.Exit(__sharedLock);
            }
        }
    }

    /// <summary>
    /// Data-in command. The optional filter sees each buffer a route reports as successful,
    /// together with that route. Returning false rejects the result and the loop tries the next
    /// route, so a caller can refuse data it judges invalid. The buffer and registers are copied
    /// back whatever the outcome.
    /// </summary>
    public bool TrySendCommand<OutputType>(ref OutCommand_28<OutputType> outCommand, Func<OutputType, PassThroughMethods, bool>? filter = null)
        where OutputType : struct, IFromNative
    {
        if (_sync)
        {
            Monitor.Enter(__sharedLock);
        }

        try
        {
            var acsTaskFile = CommandFactory.FromOutCommand(outCommand);
            var result = TrySendCommand(ref acsTaskFile, filter);

            outCommand.OutRegisters = acsTaskFile.OutRegisters_28;
            outCommand.Buffer = acsTaskFile.OutBuffer;
            return result;
        }
        finally
        {
            if (_sync)
            {
                Monitor.Exit(__sharedLock);
            }
        }
    }

    /// <summary>
    /// 48-bit form of the data-in overload, with the same filter rules.
    /// </summary>
    public bool TrySendCommand<OutputType>(ref OutCommand_48<OutputType> outCommand, Func<OutputType, PassThroughMethods, bool>? filter = null)
        where OutputType : struct, IFromNative
    {
        if (_sync)
        {
            Monitor.Enter(__sharedLock);
        }

        try
        {
            var acsTaskFile = CommandFactory.FromOutCommand(outCommand);
            var result = TrySendCommand(ref acsTaskFile, filter);

            outCommand.OutRegisters = acsTaskFile.OutRegisters_48;
            outCommand.Buffer = acsTaskFile.OutBuffer;
            return result;
        }
        finally
        {
            if (_sync)
            {
                Monitor.Exit(__sharedLock);
            }
        }
    }

    /// <summary>
    /// Data-out command. The buffer is only sent, so only the registers are copied back, and the
    /// core loop receives a null filter.
    /// </summary>
    public bool TrySendCommand<InputType>(ref InCommand_28<InputType> inCommand)
        where InputType : struct, IToNative
    {
        if (_sync)
        {
            Monitor.Enter(__sharedLock);
        }

        try
        {
            var acsTaskFile = CommandFactory.FromInCommand(inCommand);
            var result = TrySendCommand(ref acsTaskFile, null);

            inCommand.OutRegisters = acsTaskFile.OutRegisters_28;
            return result;
        }
        finally
        {
            if (_sync)
            {
                Monitor.Exit(__sharedLock);
            }
        }
    }

    /// <summary>
    /// 48-bit form of the data-out overload.
    /// </summary>
    public bool TrySendCommand<InputType>(ref InCommand_48<InputType> inCommand)
        where InputType : struct, IToNative
    {
        if (_sync)
        {
            Monitor.Enter(__sharedLock);
        }

        try
        {
            var acsTaskFile = CommandFactory.FromInCommand(inCommand);
            var result = TrySendCommand(ref acsTaskFile, null);

            inCommand.OutRegisters = acsTaskFile.OutRegisters_48;
            return result;
        }
        finally
        {
            if (_sync)
            {
                Monitor.Exit(__sharedLock);
            }
        }
    }

    /// <summary>
    /// _sync defaults to false, in which case the public overloads take no lock.
    /// </summary>
    private bool _sync;

    /// <summary>
    /// Static, so the lock serializes across all PassThrough instances rather than per device.
    /// </summary>
    private static readonly object __sharedLock = new();

    /// <summary>
    /// Walks the try order, dispatching each route for the current platform and stopping at the
    /// first success the filter accepts. Each attempt overwrites success, so the value returned is
    /// that of the last route tried. An empty order returns false without touching the device.
    /// </summary>
    private bool TrySendCommand<InBufferType, OutBufferType>(ref AcsCommand<InBufferType, OutBufferType> command, Func<OutBufferType, PassThroughMethods, bool>? filter) where InBufferType : struct, IToNative where OutBufferType : struct, IFromNative
    {

        var success = false;
        var passThroughMethodsToTry = QueryOrder;

        // FindAll returns a new list, so QueryOrder itself stays unchanged. Example: the Windows
        // order ScsiMiniportClassDriver, ScsiMiniportPortDriver, AtaPassThrough, SmartIoctl,
        // ScsiPassthrough, ScsiPassthrough48 with OnlyUsb and no preferred method becomes
        // SmartIoctl, ScsiPassthrough, ScsiPassthrough48, in their original relative order.
        if (OnlyUsb)
        {
            passThroughMethodsToTry = passThroughMethodsToTry.FindAll(QueryMethod =>
                !PreferredPassThroughMethod.HasValue
                    ? UsbSafePassthroughMethods.Contains(QueryMethod)
                    : UsbSafePassthroughMethods.Contains(QueryMethod) || QueryMethod == PreferredPassThroughMethod.Value
            );
        }
        else if (OnlyNonUsb)
        {
            // With UnsafeDirectIo false the miniport routes are dropped, so the same example order
            // becomes AtaPassThrough, SmartIoctl, ScsiPassthrough, ScsiPassthrough48. With it
            // true, all six stay.
            var nonUsbPassThroughMethods = UnsafeDirectIo ? NonUsbUnSafePassthroughMethods : NonUsbSafePassthroughMethods;
            passThroughMethodsToTry = passThroughMethodsToTry.FindAll(QueryMethod =>
                !PreferredPassThroughMethod.HasValue
                    ? nonUsbPassThroughMethods.Contains(QueryMethod)
                    : nonUsbPassThroughMethods.Contains(QueryMethod) || QueryMethod == PreferredPassThroughMethod.Value
            );
        }

        // Names of the routes that failed, in try order; used only for the verbose summary log.
        var failedMethods = new Queue<string>();
        PassThroughMethods? writtenSuccessfulPassThrough = null;
        foreach (var passThroughMethod in passThroughMethodsToTry)
        {
            // The OS is checked per route. On an OS other than Windows or Linux, a non-empty order
            // (which there can only come from the hint or an edited QueryOrder) throws
            // PlatformNotSupportedException at its first route.
            if (OperatingSystem.IsWindows())
            {
                switch (passThroughMethod)
                {
                    case PassThroughMethods.SmartIoctl:
                        success = TrySendSmart(ref command);
                        writtenSuccessfulPassThrough = PassThroughMethods.SmartIoctl;
                        break;
                    case PassThroughMethods.ScsiMiniportClassDriver:
                        success = TrySendSrbScsiMiniport(false, ref command);
                        writtenSuccessfulPassThrough = PassThroughMethods.ScsiMiniportClassDriver;
                        break;
                    case PassThroughMethods.ScsiMiniportPortDriver:
                        success = TrySendSrbScsiMiniport(true, ref command);
                        writtenSuccessfulPassThrough = PassThroughMethods.ScsiMiniportPortDriver;
                        break;
                    case PassThroughMethods.AtaPassThrough:
                        success = TrySendAtaPassThrough(ref command);
                        writtenSuccessfulPassThrough = PassThroughMethods.AtaPassThrough;
                        break;
                    case PassThroughMethods.ScsiPassthrough:
                        success = TrySendScsiPassthrough(ref command);
                        writtenSuccessfulPassThrough = PassThroughMethods.ScsiPassthrough;
                        break;
                    case PassThroughMethods.ScsiPassthrough48:
                        success = TrySendScsiPassthrough48(ref command);
                        writtenSuccessfulPassThrough = PassThroughMethods.ScsiPassthrough48;
                        break;
                    case PassThroughMethods.ScsiPassthroughSunplus:
                        success = TrySendScsiPassthroughSunPlus(ref command);
                        writtenSuccessfulPassThrough = PassThroughMethods.ScsiPassthroughSunplus;
                        break;
                    case PassThroughMethods.ScsiPassthroughJmicron:
                        success = TrySendScsiPassthroughJmicron(ref command);
                        writtenSuccessfulPassThrough = PassThroughMethods.ScsiPassthroughJmicron;
                        break;
                    // Reached only for values outside the enum's defined members.
                    default: throw new NotSupportedException($"Unsupported pass-through method: {passThroughMethod}");
                }
            }
            else if (OperatingSystem.IsLinux())
            {
                // Linux maps the two SCSI route names onto SAT over SG_IO: ScsiPassthrough uses
                // the 12-byte CDB and ScsiPassthrough48 the 16-byte CDB. Any other route throws
                // NotSupportedException instead of being skipped.
                switch (passThroughMethod)
                {
                    case PassThroughMethods.ScsiPassthrough:
                        success = TrySendSatLinux(ref command, cdb12: true);
                        writtenSuccessfulPassThrough = passThroughMethod;
                        break;

                    case PassThroughMethods.ScsiPassthrough48:
                        success = TrySendSatLinux(ref command, cdb12: false);
                        writtenSuccessfulPassThrough = passThroughMethod;
                        break;

                    default:
                        throw new NotSupportedException($"Unsupported pass-through method: {passThroughMethod}");
                }
            }
            else
            {
                throw new PlatformNotSupportedException();
            }

            // The filter runs only after a route reports success. The switch sets
            // writtenSuccessfulPassThrough in every case that does not throw, so the HasValue test
            // always holds here.
            if (filter is not null && success && writtenSuccessfulPassThrough.HasValue)
            {
                if (!filter(command.OutBuffer, writtenSuccessfulPassThrough.Value))
                {
                    success = false;
                }
            }

            if (success)
            {
                LastSuccessfulPassThroughMethod = writtenSuccessfulPassThrough;
                break;
            }

            failedMethods.Enqueue(passThroughMethod.ToString());
        }

        // 48-bit commands log the command byte from the 48-bit registers, and all others from the
        // 28-bit registers.
        var commandIdentifier = command.Is48Bits ? command.InRegisters_48.Command : command.InRegisters_28.Command;
        if (success)
        {
            // The Union appends the winning route name to the failed names without duplicates. For
            // example, failed ScsiMiniportClassDriver and ScsiMiniportPortDriver followed by a
            // successful AtaPassThrough logs all three names in that order.
            Logger.Verbose("ATA pass-through query succeeded. (DevicePath={DevicePath}, Command={Command}, Tried={FailedMethods}, Succeeded={LastSuccessful})",
                DevicePath,
                commandIdentifier,

                string.Join(", ", failedMethods.Union([LastSuccessfulPassThroughMethod?.ToString()]).Where(s => s != null)),
                LastSuccessfulPassThroughMethod?.ToString()
            );
        }
        else
        {
            Logger.Verbose("ATA pass-through query failed. (DevicePath={DevicePath}, Command={Command}, Tried={FailedMethods})",
                DevicePath,
                commandIdentifier,
                string.Join(", ", failedMethods)
            );
        }

        return success;
    }

    /// <summary>
    /// Sends a 28-bit IDENTIFY or SMART command as an SRB_IO_CONTROL request through
    /// IOCTL_SCSI_MINIPORT. It uses the disk handle, or, when isDirectToPort is true, the SCSI port
    /// handle with the drive number set to the target ID. One unmanaged buffer holds
    /// SRB_IO_CONTROL, then SENDCMDINPARAMS, then the input data. The reply is read back from the
    /// same buffer, with SENDCMDOUTPARAMS right after the header.
    /// </summary>
    [SupportedOSPlatform("windows")]
    private bool TrySendSrbScsiMiniport<InBufferType, OutBufferType>(bool isDirectToPort, ref AcsCommand<InBufferType, OutBufferType> command) where InBufferType : struct, IToNative where OutBufferType : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} over SCSI miniport (IsDirectToPort={IsDirectToPort})...", DevicePath, isDirectToPort);

        if (command.Is48Bits)
        {
            Logger.Verbose("Cannot query {Path} over SCSI miniport, 48-bit not supported. (IsDirectToPort={IsDirectToPort})", DevicePath, isDirectToPort);
            return false;
        }

        // Only command and feature pairs known to GetScsiMiniportSrbIOCTL get a control code.
        // Anything else fails this route before a handle is requested.
        var driverCommand = GetScsiMiniportSrbIOCTL(command);
        if (driverCommand == null)
        {
            Logger.Verbose("Cannot query {Path} over SCSI miniport. (Command=0x{Command:X}, Feature=0x{Feature:X})", DevicePath,
                command.InRegisters_28.Command, command.InRegisters_28.Feature);
            return false;
        }

        var usedHandle = isDirectToPort ? ScsiDeviceHandle : DeviceHandle;
        if (usedHandle == null)
        {
            Logger.Verbose("Cannot query {Path} over SCSI miniport. (IsDirectToPort={IsDirectToPort}), no handle.", DevicePath,
                isDirectToPort
            );
            return false;
        }

        // A SMART RETURN STATUS command reports its result in registers, not data, so this route
        // refuses it unless it is declared NonData.
        var isSmartCommand = IsSmartStatusCommand(command);

        if (isSmartCommand && command.CommandType != AcsCommand<InBufferType, OutBufferType>.CommandTypes.NonData)
        {
            Logger.Verbose("Error querying {Path} via SCSI miniport. SMART status queries must be non-data. (IsDirectToPort={IsDirectToPort})", DevicePath,
                isDirectToPort);
            return false;
        }

        var sendCmdInParams = new Winioctl.SENDCMDINPARAMS();
        var srbIoControl = new Ntddscsi.SRB_IO_CONTROL();

        var structSizeSrbIoControl = Marshal.SizeOf(typeof(Ntddscsi.SRB_IO_CONTROL));
        var structSizeSendCmdInParams = Marshal.SizeOf(typeof(Winioctl.SENDCMDINPARAMS));
        var inBufferSize = command.InBuffer.ToSizeOf();

        var structSizeSendCmdOutParams = Marshal.SizeOf(typeof(Winioctl.SENDCMDOUTPARAMS));
        var outBufferSize = command.OutBuffer.FromSizeOf();
        // For SMART status, the reply carries a register block after the output header, so its
        // size is added to the expected output.
        if (isSmartCommand)
        {
            outBufferSize += Marshal.SizeOf(typeof(Winioctl.IDEREGS_28));
        }

        // Example: an IDENTIFY into a 512-byte buffer gives an input of header + SENDCMDINPARAMS +
        // 0 and an output of header + SENDCMDOUTPARAMS + 512. One allocation of the larger size
        // serves as both the input and the output buffer.
        var inTotalBufferSize = structSizeSrbIoControl + structSizeSendCmdInParams + inBufferSize;
        var outTotalBufferSize = structSizeSrbIoControl + structSizeSendCmdOutParams + outBufferSize;
        var sizeToAlloc = Math.Max(outTotalBufferSize, inTotalBufferSize);

        var ptr = Marshal.AllocHGlobal(sizeToAlloc);
        try
        {
            // The buffer is zeroed first, so reserved fields and the unused tail reach the driver
            // as zero.
            Memory.Ptr.Zero(ptr, sizeToAlloc);
            srbIoControl.HeaderLength = structSizeSrbIoControl;
            srbIoControl.Timeout = 3;
            // Length counts everything after the SRB_IO_CONTROL header. It is taken from the
            // larger of the two totals, so the driver has room for the full reply.
            srbIoControl.Length = sizeToAlloc - structSizeSrbIoControl;
            srbIoControl.ControlCode = driverCommand.Value;
            // The signature field names the request type to the miniport and holds the ASCII bytes
            // of SCSIDISK.
            srbIoControl.Signature = "SCSIDISK"u8.ToArray();

            if (isDirectToPort)
            {
                var scsiAddress = ScsiAddress;
                if (scsiAddress == null)
                {
                    Logger.Verbose("Cannot query {Path} over SCSI miniport, no SCSI address. (IsDirectToPort={IsDirectToPort})", DevicePath, isDirectToPort);
                    return false;
                }

                // On the port handle the target must be named in bDriveNumber; on the disk handle
                // bDriveNumber stays zero.
                sendCmdInParams.bDriveNumber = scsiAddress.Value.TargetId;
            }

            sendCmdInParams.irDriveRegs = command.InRegisters_28;
            sendCmdInParams.cBufferSize = inBufferSize;

            Marshal.StructureToPtr(srbIoControl, ptr, false);
            var inParamsPtr = Memory.Ptr.Add(ptr, structSizeSrbIoControl);
            Marshal.StructureToPtr(sendCmdInParams, inParamsPtr, false);
            var inBufferPtr = Memory.Ptr.Add(inParamsPtr, structSizeSendCmdInParams);
            if (inBufferSize > 0)
            {
                Marshal.StructureToPtr(command.InBuffer, inBufferPtr, false);
            }

            // The same pointer is passed as input and output. inTotalBufferSize tells the driver
            // how much to read, and outTotalBufferSize how much it may write.
            if (!Winbase.DeviceIoControl(usedHandle.DangerousGetHandle(),
                   (uint)Ntddscsi.IOCTL_SCSI_MINIPORT,
                   ptr, (uint)inTotalBufferSize,
                   ptr, (uint)outTotalBufferSize,
                   out var bytesReturned,
                   IntPtr.Zero))
            {
                Logger.Verbose("Error querying {Path} via SCSI miniport. (IsDirectToPort={IsDirectToPort}, Error={Win32Error})", DevicePath, isDirectToPort,
                    Marshal.GetLastWin32Error()
                );

                return false;
            }

            // A reply shorter than the full expected output counts as failure, even when the IOCTL
            // itself succeeded.
            if (bytesReturned < outTotalBufferSize)
            {
                Logger.Verbose("While querying {Path} via SCSI miniport. (IsDirectToPort={IsDirectToPort}, Got={Got}, Expected={Expected})", DevicePath, isDirectToPort,
                    bytesReturned, outTotalBufferSize);

                return false;
            }

            // SENDCMDOUTPARAMS is read from where SENDCMDINPARAMS was written, straight after the
            // SRB_IO_CONTROL header. SMART status replies fill OutRegisters_28; other commands
            // fill OutBuffer and leave the registers untouched.
            var outPtr = inParamsPtr;
            if (isSmartCommand)
            {
                var sendCmdOutParams = new Winioctl.SENDCMDOUTPARAMS<Winioctl.IDEREGS_RETURN_28>();
                sendCmdOutParams.FromNative(outPtr);

                // A nonzero bDriverError marks a failure reported inside an otherwise successful
                // IOCTL, and the route is then treated as failed.
                if (sendCmdOutParams.DriverStatus.bDriverError != 0)
                {
                    Logger.Verbose("Driver error querying {Path} via SCSI miniport. (IsDirectToPort={IsDirectToPort}, DriverError={DriverError}, IDEError={IDError})",
                        DevicePath, isDirectToPort, sendCmdOutParams.DriverStatus.bDriverError, sendCmdOutParams.DriverStatus.bIDEError);
                    return false;
                }

                command.OutRegisters_28 = sendCmdOutParams.bBuffer;
            }
            else
            {
                var sendCmdOutParams = new Winioctl.SENDCMDOUTPARAMS<OutBufferType>(command.OutBuffer);
                sendCmdOutParams.FromNative(outPtr);

                if (sendCmdOutParams.DriverStatus.bDriverError != 0)
                {
                    Logger.Verbose("Driver error querying {Path} via SCSI miniport. (IsDirectToPort={IsDirectToPort}, DriverError={DriverError}, IDEError={IDError})", DevicePath, isDirectToPort,
                        sendCmdOutParams.DriverStatus.bDriverError, sendCmdOutParams.DriverStatus.bIDEError);
                    return false;
                }

                command.OutBuffer = sendCmdOutParams.bBuffer;
            }

            Logger.Verbose("SCSI miniport query succeeded of {Path}. (IsDirectToPort={IsDirectToPort})", DevicePath, isDirectToPort);
            return true;
        }
        finally
        {
            // The disk handle is closed after every miniport attempt, whether it succeeded or not,
            // and the DeviceHandle getter opens a new one on next access. The port handle stays
            // open.
            DeviceHandle?.Close();

            Marshal.FreeHGlobal(ptr);
        }
    }

    /// <summary>
    /// Maps the 28-bit command register, and for SMART commands the feature register, to an SRB
    /// control code. Unlisted values are logged and yield null, which makes the miniport route fail
    /// for that command.
    /// </summary>
    private int? GetScsiMiniportSrbIOCTL<InBufferType, OutBufferType>(AcsCommand<InBufferType, OutBufferType> command) where InBufferType : struct, IToNative where OutBufferType : struct, IFromNative
    {
        switch (command.InRegisters_28.Command)
        {
            case Winioctl.ID_CMD: return Scsi.IOCTL_SCSI_MINIPORT_IDENTIFY;
            case Winioctl.SMART_CMD:
                switch (command.InRegisters_28.Feature)
                {
                    case Winioctl.ENABLE_SMART: return Scsi.IOCTL_SCSI_MINIPORT_ENABLE_SMART;
                    case Winioctl.DISABLE_SMART: return Winioctl.DISABLE_SMART;
                    case Winioctl.RETURN_SMART_STATUS: return Scsi.IOCTL_SCSI_MINIPORT_RETURN_STATUS;
                    case Winioctl.ENABLE_DISABLE_AUTOSAVE: return Winioctl.ENABLE_DISABLE_AUTOSAVE;
                    case Winioctl.SAVE_ATTRIBUTE_VALUES: return Scsi.IOCTL_SCSI_MINIPORT_SAVE_ATTRIBUTE_VALUES;
                    case Winioctl.EXECUTE_OFFLINE_DIAGS: return Scsi.IOCTL_SCSI_MINIPORT_EXECUTE_OFFLINE_DIAGS;
                    case Winioctl.READ_ATTRIBUTES: return Scsi.IOCTL_SCSI_MINIPORT_READ_SMART_ATTRIBS;
                    case Winioctl.READ_THRESHOLDS: return Scsi.IOCTL_SCSI_MINIPORT_READ_SMART_THRESHOLDS;
                    case Winioctl.SMART_READ_LOG: return Scsi.IOCTL_SCSI_MINIPORT_READ_SMART_LOG;
                    case Winioctl.SMART_WRITE_LOG: return Scsi.IOCTL_SCSI_MINIPORT_WRITE_SMART_LOG;
                    default:
                        Logger.Verbose("Cannot query feature {Feature} over SCSI miniport. (DevicePath={DevicePath})", command.InRegisters_28.Feature, DevicePath);
                        return null;
                }
            default:
                Logger.Verbose("Cannot query command {Command} over SCSI miniport. (DevicePath={DevicePath})", command.InRegisters_28.Command, DevicePath);
                return null;
        }
    }

    /// <summary>
    /// Sends a 28-bit IDENTIFY or SMART command on the disk handle with the IOCTL chosen by
    /// GetSmartIOCTL. The buffer holds SENDCMDINPARAMS plus input data going in and
    /// SENDCMDOUTPARAMS plus the reply coming out, both starting at offset 0.
    /// </summary>
    [SupportedOSPlatform("windows")]
    private bool TrySendSmart<InBufferType, OutBufferType>(ref AcsCommand<InBufferType, OutBufferType> command) where InBufferType : struct, IToNative where OutBufferType : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} with SMART IOCTL...", DevicePath);

        if (command.Is48Bits)
        {
            Logger.Verbose("Cannot query {Path} with SMART IOCTL, 48-bit not supported.", DevicePath);
            return false;
        }

        var ioCtrl = GetSmartIOCTL(command);

        if (ioCtrl == null)
        {
            Logger.Verbose("Cannot query {Path} with SMART IOCTL. (Command=0x{Command:X}, Feature=0x{Feature:X})", DevicePath,
                command.InRegisters_28.Command, command.InRegisters_28.Feature);
            return false;
        }

        var usedHandle = DeviceHandle;
        if (usedHandle == null)
        {
            Logger.Verbose("Cannot query {Path} with SMART IOCTL, no handle.", DevicePath);
            return false;
        }

        var isSmartCommand = IsSmartStatusCommand(command);

        if (isSmartCommand && command.CommandType != AcsCommand<InBufferType, OutBufferType>.CommandTypes.NonData)
        {
            Logger.Verbose("Error querying {Path} via SMART IOCTL. SMART status queries must be non-data.", DevicePath);
            return false;
        }

        var sendCmdInParams = new Winioctl.SENDCMDINPARAMS();

        var structSizeSendCmdInParams = Marshal.SizeOf(typeof(Winioctl.SENDCMDINPARAMS));
        var inBufferSize = command.InBuffer.ToSizeOf();

        var structSizeSendCmdOutParams = Marshal.SizeOf(typeof(Winioctl.SENDCMDOUTPARAMS));
        // The output room given to the driver is capped at 512 bytes of data, so a 1024-byte
        // buffer type still gets 512. outTotalBufferSizeRaw, which is not capped, is the smallest
        // reply length accepted further down.
        var outBufferSize = Math.Min(command.OutBuffer.FromSizeOf(), 512);
        var outBufferSizeRaw = command.OutBuffer.FromSizeOf();

        // SMART status queries return the register block instead of a data buffer
        if (isSmartCommand)
        {
            outBufferSize += Marshal.SizeOf(typeof(Winioctl.IDEREGS_28));
        }
        var inTotalBufferSize = structSizeSendCmdInParams + inBufferSize;
        var outTotalBufferSize = structSizeSendCmdOutParams + outBufferSize;
        var outTotalBufferSizeRaw = structSizeSendCmdOutParams + outBufferSizeRaw;
        var sizeToAlloc = Math.Max(outTotalBufferSize, inTotalBufferSize);

        var ptr = Marshal.AllocHGlobal(sizeToAlloc);
        try
        {
            Memory.Ptr.Zero(ptr, sizeToAlloc);
            sendCmdInParams.irDriveRegs = command.InRegisters_28;
            sendCmdInParams.cBufferSize = inBufferSize;

            // The input structure goes at the start of the buffer and the input data right after
            // it. The driver's reply later overwrites the same region from offset 0.
            Marshal.StructureToPtr(sendCmdInParams, ptr, false);
            var inBufferPtr = Memory.Ptr.Add(ptr, structSizeSendCmdInParams);
            if (inBufferSize > 0)
            {
                Marshal.StructureToPtr(command.InBuffer, inBufferPtr, false);
            }

            if (!Winbase.DeviceIoControl(usedHandle.DangerousGetHandle(),
                    (uint)ioCtrl.Value,
                    ptr, (uint)inTotalBufferSize,
                    ptr, (uint)outTotalBufferSize,
                    out var bytesReturned,
                    IntPtr.Zero))
            {
                Logger.Verbose("Error querying {Path} via SMART IOCTL. (Error={Error})", DevicePath, Marshal.GetLastWin32Error());
                return false;
            }

            if (bytesReturned < outTotalBufferSizeRaw)
            {
                Logger.Verbose("While querying {Path} via SMART IOCTL. Not enough data returned. (Got={Got}, Expected={Expected})", DevicePath, bytesReturned,
                    outTotalBufferSize);

                return false;
            }

            var outPtr = ptr;
            // SMART status replies are read as a register block into OutRegisters_28. Other
            // commands fill OutBuffer and leave the registers untouched.
            if (isSmartCommand)
            {
                var sendCmdOutParams = new Winioctl.SENDCMDOUTPARAMS<Winioctl.IDEREGS_RETURN_28>();
                sendCmdOutParams.FromNative(outPtr);

                if (sendCmdOutParams.DriverStatus.bDriverError != 0)
                {
                    Logger.Verbose("Driver error querying {Path} via SMART IOCTL. (DriverError={DriverError}, IdeError={IdeError})",
                        DevicePath, sendCmdOutParams.DriverStatus.bDriverError, sendCmdOutParams.DriverStatus.bIDEError);
                    return false;
                }

                command.OutRegisters_28 = sendCmdOutParams.bBuffer;
            }
            else
            {
                var sendCmdOutParams = new Winioctl.SENDCMDOUTPARAMS<OutBufferType>(command.OutBuffer);
                sendCmdOutParams.FromNative(outPtr);

                if (sendCmdOutParams.DriverStatus.bDriverError != 0)
                {
                    Logger.Verbose("Driver error querying {Path} via SMART IOCTL. (DriverError={DriverError}, IdeError={IdeError})", DevicePath, sendCmdOutParams.DriverStatus.bDriverError,
                        sendCmdOutParams.DriverStatus.bIDEError);
                    return false;
                }

                command.OutBuffer = sendCmdOutParams.bBuffer;
            }

            Logger.Verbose("SMART IOCTL query succeeded of {Path}.", DevicePath);
            return true;
        }
        finally
        {
            Marshal.FreeHGlobal(ptr);
        }
    }

    /// <summary>
    /// Chooses the IOCTL by data direction. IDENTIFY and the attribute, threshold and log reads use
    /// SMART_RCV_DRIVE_DATA; the other listed SMART features, including RETURN_SMART_STATUS, use
    /// SMART_SEND_DRIVE_COMMAND. Unlisted values give null.
    /// </summary>
    private int? GetSmartIOCTL<InBufferType, OutBufferType>(AcsCommand<InBufferType, OutBufferType> command) where InBufferType : struct, IToNative where OutBufferType : struct, IFromNative
    {
        switch (command.InRegisters_28.Command)
        {
            case Winioctl.ID_CMD:
                return Winioctl.SMART_RCV_DRIVE_DATA;

            case Winioctl.SMART_CMD:
                switch (command.InRegisters_28.Feature)
                {
                    case Winioctl.SAVE_ATTRIBUTE_VALUES:
                    case Winioctl.EXECUTE_OFFLINE_DIAGS:
                    case Winioctl.ENABLE_DISABLE_AUTOSAVE:
                    case Winioctl.DISABLE_SMART:
                    case Winioctl.ENABLE_SMART:
                    case Winioctl.SMART_WRITE_LOG:
                    case Winioctl.RETURN_SMART_STATUS:
                        return Winioctl.SMART_SEND_DRIVE_COMMAND;

                    case Winioctl.READ_ATTRIBUTES:
                    case Winioctl.READ_THRESHOLDS:
                    case Winioctl.SMART_READ_LOG:
                        return Winioctl.SMART_RCV_DRIVE_DATA;

                    default:
                        Logger.Verbose("Cannot query feature 0x{Feature:X} over SMART IOCTL. (DevicePath={DevicePath})", command.InRegisters_28.Feature, DevicePath);
                        return null;
                }

            default:
                Logger.Verbose("Cannot query command 0x{Command:X} over SMART IOCTL. (DevicePath={DevicePath})", command.InRegisters_28.Command, DevicePath);
                return null;
        }
    }

    /// <summary>
    /// True only for a 28-bit SMART command with the RETURN SMART STATUS feature; 48-bit commands
    /// never qualify.
    /// </summary>
    private bool IsSmartStatusCommand<InBufferType, OutBufferType>(AcsCommand<InBufferType, OutBufferType> command)
       where InBufferType : struct, IToNative
       where OutBufferType : struct, IFromNative
    {
        if (command.Is48Bits)
        {
            return false;
        }

        return command.InRegisters_28.Command == Winioctl.SMART_CMD && command.InRegisters_28.Feature == Winioctl.RETURN_SMART_STATUS;
    }

    /// <summary>
    /// Sends the command with IOCTL_ATA_PASS_THROUGH, using ATA_PASS_THROUGH_EX with the data
    /// placed right after the structure. It accepts both 28-bit and 48-bit commands and reads the
    /// result registers back from the task files the driver returns.
    /// </summary>
    [SupportedOSPlatform("windows")]
    private bool TrySendAtaPassThrough<InBufferType, OutBufferType>(ref AcsCommand<InBufferType, OutBufferType> command) where InBufferType : struct, IToNative where OutBufferType : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} with ATA pass through...", DevicePath);
        var usedHandle = DeviceHandle;
        if (usedHandle == null)
        {
            Logger.Verbose("Cannot query {Path} with ATA pass through, no handle.", DevicePath);
            return false;
        }

        var ataPassThrough = new Ntddscsi.ATA_PASS_THROUGH_EX();

        var structSizeAtaPassthroughEx = Marshal.SizeOf(typeof(Ntddscsi.ATA_PASS_THROUGH_EX));
        var inBufferSize = command.InBuffer.ToSizeOf();
        var outBufferSize = Marshal.SizeOf(typeof(Ntddscsi.ATA_PASS_THROUGH_EX));
        var outBufferSizeTest = command.OutBuffer.FromSizeOf();

        // One transfer length covers both directions. Example: a 512-byte data-in command with no
        // input gives DataTransferLength 512 and AtaFlags DATA_IN, an input size equal to the
        // structure, and an output size of the structure plus 512.
        var dataTransferLength = (uint)Math.Max(outBufferSizeTest, inBufferSize);
        var inTotalBufferSize = structSizeAtaPassthroughEx + inBufferSize;
        var outTotalBufferSize = outBufferSize + outBufferSizeTest;
        var sizeToAlloc = Math.Max(outTotalBufferSize, inTotalBufferSize);

        var ptr = Marshal.AllocHGlobal(sizeToAlloc);
        try
        {
            Memory.Ptr.Zero(ptr, sizeToAlloc);

            ataPassThrough.Length = (ushort)structSizeAtaPassthroughEx;
            ataPassThrough.AtaFlags = (inBufferSize > 0 ? Ntddscsi.ATA_FLAGS.DATA_OUT : 0) | (outBufferSizeTest > 0 ? Ntddscsi.ATA_FLAGS.DATA_IN : 0);
            ataPassThrough.DataTransferLength = dataTransferLength;
            ataPassThrough.TimeOutValue = 10;
            ataPassThrough.DataBufferOffset = new IntPtr(structSizeAtaPassthroughEx);

            // For 48-bit commands the 48-bit flag is set and the registers are split into the
            // current and previous task files. 28-bit commands fill only the current task file.
            if (command.Is48Bits)
            {
                ataPassThrough.AtaFlags |= Ntddscsi.ATA_FLAGS._48BIT_COMMAND;
                ataPassThrough.CurrentTaskFile = command.InRegisters_48.ToCurrentTaskFileBytes();
                ataPassThrough.PreviousTaskFile = command.InRegisters_48.ToPreviousTaskFileBytes();
            }
            else
            {
                ataPassThrough.CurrentTaskFile = command.InRegisters_28.ToBytes();
            }

            Marshal.StructureToPtr(ataPassThrough, ptr, false);
            var inBufferPtr = Memory.Ptr.Add(ptr, structSizeAtaPassthroughEx);
            if (inBufferSize > 0)
            {
                command.InBuffer.ToNative(inBufferPtr);
            }
            else if (outBufferSizeTest > 0)
            {
                Marshal.WriteByte(inBufferPtr, (byte)0xCF);
            }

            if (!Winbase.DeviceIoControl(usedHandle.DangerousGetHandle(),
                    (uint)Ntddscsi.IOCTL_ATA_PASS_THROUGH,
                    ptr, (uint)inTotalBufferSize,
                    ptr, (uint)outTotalBufferSize,
                    out var bytesReturned,
                    IntPtr.Zero))
            {
                Logger.Verbose("Error querying {Path} via ATA pass through. (Error={Error})", DevicePath, Marshal.GetLastWin32Error());
                return false;
            }

            // The whole output size, structure plus full data length, must come back, so a short
            // data transfer fails this route.
            if (bytesReturned < outTotalBufferSize)
            {
                Logger.Verbose("While querying {Path} via ATA pass through, not enough data returned. (Got={Got}, Expected={Expected})", DevicePath, bytesReturned,
                    outTotalBufferSize);
                return false;
            }

            var returnedAtaPassthrough = Marshal.PtrToStructure<Ntddscsi.ATA_PASS_THROUGH_EX>(ptr);
            var returnedOutPtr = Memory.Ptr.Add(ptr, structSizeAtaPassthroughEx);

            // Data is read from the same offset it was written to. OutBuffer.FromNative runs for
            // every command here, including non-data ones; for EmptyBuffer it reads nothing.
            command.OutBuffer.FromNative(returnedOutPtr);

            if (command.Is48Bits)
            {
                command.OutRegisters_48.FromBytes(returnedAtaPassthrough.CurrentTaskFile, returnedAtaPassthrough.PreviousTaskFile);
            }
            else
            {
                command.OutRegisters_28.FromBytes(returnedAtaPassthrough.CurrentTaskFile);
            }

            Logger.Verbose("ATA pass through query succeeded.");
            return true;
        }
        finally
        {
            Marshal.FreeHGlobal(ptr);
        }
    }

    /// <summary>
    /// Wraps a 28-bit command in a SAT ATA PASS-THROUGH CDB with the 12-byte opcode and sends it
    /// through TrySendScsiPassthroughCdb. When ck_cond is 1, a CHECK CONDITION with descriptor
    /// sense is expected and its ATA Return descriptor fills OutRegisters_28. Data-in commands skip
    /// this and need only GOOD status.
    /// </summary>
    [SupportedOSPlatform("windows")]
    private bool TrySendScsiPassthrough<InBufferType, OutBufferType>(ref AcsCommand<InBufferType, OutBufferType> command)
        where InBufferType : struct, IToNative
        where OutBufferType : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} with SCSI pass through...", DevicePath);
        if (command.Is48Bits)
        {
            Logger.Verbose("Cannot query {Path} with SCSI pass through, 48-bit not supported.", DevicePath);
            return false;
        }

        byte operationCode = CyriLio.Platforms.linux.Acs.SCSI_OPCODE_ATA_PT12;
        byte multiple_Count = 0;
        byte protocol = 0;
        byte off_Line = 0;
        byte t_dir = 0;
        byte byte_block = 0;
        byte t_length = 0;
        byte ck_cond = 0;

        // SAT protocol values: 5 is PIO data-out, 4 PIO data-in and 3 non-data. t_length 2 puts
        // the transfer length in the sector count field, and byte_block 1 counts it in blocks.
        // ck_cond 1 asks for the result registers in sense data.
        if (command.InBuffer.ToSizeOf() > 0)
        {
            protocol = 5;
            ck_cond = 1;
            t_length = 2;
        }
        else if (command.OutBuffer.FromSizeOf() > 0)
        {
            protocol = 4;
            t_dir = 1;
            t_length = 2;
        }
        else
        {
            protocol = 3;
            ck_cond = 1;
            t_length = 0;
        }

        byte_block = 1;

        // Builds the CDB bytes from these SAT fields and the 28-bit input registers.
        var cdb = GetScsiPassthroughCdb(operationCode, multiple_Count, protocol, off_Line, ck_cond, t_dir, byte_block,
            t_length, command.InRegisters_28);

        if (!TrySendScsiPassthroughCdb(cdb, command.InBuffer, out var sendCdbCommand, out var senseOut, ref command.OutBuffer))
        {
            return false;
        }

        // With ck_cond 0 only GOOD (0) is accepted. With ck_cond 1 the device must answer CHECK
        // CONDITION (2), because that status is what carries the sense data holding the registers.
        if (ck_cond == 0 && sendCdbCommand.ScsiStatus != 0)
        {
            Logger.Verbose("Error querying {Path} via SCSI pass through. SCSI status is incorrect. (Expecting=0, Got={ScsiStatus})",
                DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        if (ck_cond == 1 && sendCdbCommand.ScsiStatus != 0x02)
        {
            Logger.Verbose("Error querying {Path} via SCSI pass through. SCSI status is incorrect. (Expecting=2, Got={ScsiStatus})",
                DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        if (ck_cond == 1)
        {
            // Byte 0 of the sense data is the response code (0x72 or 0x73 for descriptor format),
            // and the first descriptor starts at byte 8. An ATA Return descriptor has type 0x09
            // and additional length 0x0C, 14 bytes in all, so at least 8 + 14 = 22 bytes are
            // needed.
            if (senseOut.Length < 22)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Returned sense info is not long enough. (Expecting=22, Got={SenseInfoLength})",
                    DevicePath, sendCdbCommand.SenseInfoLength);
                return false;
            }

            if (senseOut[0] != 0x72 && senseOut[0] != 0x73)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Querying for registers returned incorrect sense data. (Expecting=0x72, 0x73, Got=0x{SenseOut0:X})",
                    DevicePath, senseOut[0]);
                return false;
            }

            // ideInfo is the sense data from byte 8 on, so ideInfo[n] is byte n of the first
            // descriptor. Only that first descriptor is examined.
            var ideInfo = new byte[senseOut.Length - 8];
            Buffer.BlockCopy(senseOut, 8, ideInfo, 0, senseOut.Length - 8);
            if (ideInfo[0] != 0x9)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Descriptor byte in returned sense info incorrect. (Expecting=0x9, Got=0x{IdeInfo0:X})",
                    DevicePath, ideInfo[0]);
                return false;
            }

            if (ideInfo[1] != 0xC)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Additional descriptor length byte in returned sense info incorrect. (Expecting=0xC, Got=0x{IdeInfo1:X})",
                    DevicePath, ideInfo[1]);
                return false;
            }

            // The EXTEND bit marks 48-bit result registers, which this 28-bit route has nowhere to
            // store, so the route fails.
            var extend = (ideInfo[2] & 0x1) == 0x1;

            if (extend)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Sense info returned extended information. This is not supported.",
                    DevicePath);
                return false;
            }

            // The 28-bit result takes the low byte of each register pair: bytes 5, 7, 9 and 11 for
            // count and the three LBA bytes. The high bytes 4, 6, 8 and 10 are ignored.
            command.OutRegisters_28.Err = ideInfo[3];
            command.OutRegisters_28.Count = ideInfo[5];
            command.OutRegisters_28.LbaLow = ideInfo[7];
            command.OutRegisters_28.LbaMid = ideInfo[9];
            command.OutRegisters_28.LbaHigh = ideInfo[11];
            command.OutRegisters_28.Device = ideInfo[12];
            command.OutRegisters_28.Status = ideInfo[13];
        }

        Logger.Verbose("SCSI pass through query succeeded of {Path}.", DevicePath);
        return true;
    }

    /// <summary>
    /// Byte 1 holds multiple_Count in bits 7–5 and the protocol in bits 4–1. Byte 2 holds off_Line,
    /// ck_Cond, t_Dir, byte_Block and t_length. Example: protocol 4, t_dir 1, byte_block 1 and
    /// t_length 2 give byte 1 = 0x08 and byte 2 = 0x0E.
    /// </summary>
    private byte[] GetScsiPassthroughCdb(byte operationCode, byte multiple_Count, byte protocol, byte off_Line, byte ck_Cond, byte t_Dir, byte byte_Block, byte t_length, Winioctl.IDEREGS_28 ideRegisters)
    {
        var ret = new byte[16];

        ret[0] = operationCode;
        ret[1] = (byte)((multiple_Count << 5) | (protocol << 1));
        ret[2] = (byte)((off_Line << 6) | (ck_Cond << 5) | (t_Dir << 3) | (byte_Block << 2) | (t_length));
        ret[3] = ideRegisters.Feature;
        ret[4] = ideRegisters.Count;
        ret[5] = ideRegisters.LbaLow;
        ret[6] = ideRegisters.LbaMid;
        ret[7] = ideRegisters.LbaHigh;
        ret[8] = ideRegisters.Device;
        ret[9] = ideRegisters.Command;
        ret[11] = 0;

        return ret;
    }


    /// <summary>
    /// Same flow as TrySendScsiPassthrough, but with the 16-byte SAT CDB, which also accepts 48-bit
    /// commands. The EXTEND bit of the returned descriptor is not tested here; the register pairs
    /// are read as high and low bytes for 48-bit commands and as low bytes otherwise.
    /// </summary>
    [SupportedOSPlatform("windows")]
    private bool TrySendScsiPassthrough48<InBufferType, OutBufferType>(ref AcsCommand<InBufferType, OutBufferType> command)
        where InBufferType : struct, IToNative
        where OutBufferType : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} with SCSI pass through 48-bit...", DevicePath);

        byte operationCode = CyriLio.Platforms.linux.Acs.SCSI_OPCODE_ATA_PT16;
        byte multiple_Count = 0;
        byte protocol = 0;
        byte off_Line = 0;
        byte t_dir = 0;
        byte byte_block = 0;
        byte t_length = 0;
        byte ck_cond = 0;

        if (command.InBuffer.ToSizeOf() > 0)
        {
            protocol = 5;
            ck_cond = 1;
            t_length = 2;
        }
        else if (command.OutBuffer.FromSizeOf() > 0)
        {
            protocol = 4;
            t_dir = 1;
            ck_cond = 0;
            t_length = 2;
        }
        else
        {
            protocol = 3;
            ck_cond = 1;
            t_length = 0;
        }

        byte_block = 1;

        byte[] cdb;
        // The overload is picked by register type. 48-bit registers set the CDB's extend bit and
        // fill the high bytes; 28-bit registers leave the high bytes zero.
        if (command.Is48Bits)
        {
            cdb = GetScsiPassthrough48Cdb(operationCode, multiple_Count, protocol, off_Line, ck_cond, t_dir, byte_block,
                t_length, command.InRegisters_48);
        }
        else
        {
            cdb = GetScsiPassthrough48Cdb(operationCode, multiple_Count, protocol, off_Line, ck_cond, t_dir, byte_block,
                t_length, command.InRegisters_28);
        }


        if (!TrySendScsiPassthroughCdb(cdb, command.InBuffer, out var sendCdbCommand, out var senseOut, ref command.OutBuffer))
        {
            return false;
        }

        if (ck_cond == 0 && sendCdbCommand.ScsiStatus != 0)
        {
            Logger.Verbose("Error querying {Path} via SCSI pass through. SCSI status is incorrect. (Expecting=0, Got={ScsiStatus})",
                DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        if (ck_cond == 1 && sendCdbCommand.ScsiStatus != 0x02)
        {
            Logger.Verbose("Error querying {Path} via SCSI pass through. SCSI status is incorrect. (Expecting=2, Got={ScsiStatus})",
                DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        if (ck_cond == 1)
        {
            if (senseOut.Length < 22)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Returned sense info is not long enough. (Expecting=22, Got={SenseInfoLength})",
                    DevicePath, sendCdbCommand.SenseInfoLength);
                return false;
            }

            if (senseOut[0] != 0x72 && senseOut[0] != 0x73)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Querying for registers returned incorrect sense data. (Expecting=0x72, 0x73, Got=0x{SenseOut0:X})",
                    DevicePath, senseOut[0]);
                return false;
            }

            var ideInfo = new byte[senseOut.Length - 8];
            System.Buffer.BlockCopy(senseOut, 8, ideInfo, 0, senseOut.Length - 8);
            if (ideInfo[0] != 0x9)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Descriptor byte in returned sense info incorrect. (Expecting=0x9, Got=0x{IdeInfo0:X})",
                    DevicePath, ideInfo[0]);
                return false;
            }

            if (ideInfo[1] != 0xC)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Additional descriptor length byte in returned sense info incorrect. (Expecting=0xC, Got=0x{IdeInfo1:X})",
                    DevicePath, ideInfo[1]);
                return false;
            }

            if (command.Is48Bits)
            {
                // Each 48-bit register joins a high byte and a low byte. For example, descriptor
                // bytes 4 = 0x01 and 5 = 0x02 give Count 0x0102.
                command.OutRegisters_48.Err = ideInfo[3];
                command.OutRegisters_48.Count = (ushort)((ideInfo[4] << 8) | ideInfo[5]);
                command.OutRegisters_48.LbaLow = (ushort)((ideInfo[6] << 8) | ideInfo[7]);
                command.OutRegisters_48.LbaMid = (ushort)((ideInfo[8] << 8) | ideInfo[9]);
                command.OutRegisters_48.LbaHigh = (ushort)((ideInfo[10] << 8) | ideInfo[11]);
                command.OutRegisters_48.Device = ideInfo[12];
                command.OutRegisters_48.Status = ideInfo[13];
            }
            else
            {
                command.OutRegisters_28.Err = ideInfo[3];
                command.OutRegisters_28.Count = ideInfo[5];
                command.OutRegisters_28.LbaLow = ideInfo[7];
                command.OutRegisters_28.LbaMid = ideInfo[9];
                command.OutRegisters_28.LbaHigh = ideInfo[11];
                command.OutRegisters_28.Device = ideInfo[12];
                command.OutRegisters_28.Status = ideInfo[13];
            }
        }

        Logger.Verbose("SCSI pass through query succeeded of {Path}.", DevicePath);
        return true;
    }

    /// <summary>
    /// Bit 0 of byte 1 is the EXTEND bit, set for 48-bit commands. Each 16-bit register goes high
    /// byte first, and the LBA bytes interleave, with the high LBA bytes on the odd offsets.
    /// Example: GetLba returning 0x123456789ABC gives bytes 7–12 = 0x56, 0xBC, 0x34, 0x9A, 0x12,
    /// 0x78.
    /// </summary>
    private byte[] GetScsiPassthrough48Cdb(byte operationCode, byte multiple_Count, byte protocol, byte off_Line, byte ck_Cond, byte t_Dir, byte byte_Block, byte t_length,
            Winioctl.IDEREGS_48 ideRegisters)
    {
        var ret = new byte[16];

        ret[0] = operationCode;
        ret[1] = (byte)((multiple_Count << 5) | (protocol << 1) | 1);
        ret[2] = (byte)((off_Line << 6) | (ck_Cond << 5) | (t_Dir << 3) | (byte_Block << 2) | (t_length));
        ret[3] = (byte)((ideRegisters.Feature & 0xFF00) >> 8);
        ret[4] = (byte)(ideRegisters.Feature & 0xFF);
        ret[5] = (byte)((ideRegisters.Count & 0xFF00) >> 8);
        ret[6] = (byte)(ideRegisters.Count & 0xFF);
        var lba = ideRegisters.GetLba();
        ret[7] = (byte)((lba & 0xFF000000u) >> 24);
        ret[8] = (byte)(lba & 0xFF);
        ret[9] = (byte)((lba & 0xFF00000000ul) >> 32);
        ret[10] = (byte)((lba & 0xFF00u) >> 8);
        ret[11] = (byte)((lba & 0xFF0000000000ul) >> 40);
        ret[12] = (byte)((lba & 0xFF0000u) >> 16);
        ret[13] = ideRegisters.Device;
        ret[14] = ideRegisters.Command;
        ret[15] = 0;

        return ret;
    }

    /// <summary>
    /// 28-bit registers in the 16-byte layout. The high bytes stay zero, the three low LBA bytes go
    /// to bytes 8, 10 and 12, and LBA bits 27–24 join the upper nibble of the device register in
    /// byte 13. Example: LBA 0x0ABCDEF1 with Device 0xE0 gives 0xF1, 0xDE, 0xBC and byte 13 = 0xEA.
    /// </summary>
    private byte[] GetScsiPassthrough48Cdb(byte operationCode, byte multiple_Count, byte protocol, byte off_Line, byte ck_Cond, byte t_Dir, byte byte_Block, byte t_length,
            Winioctl.IDEREGS_28 ideRegisters)
    {
        var ret = new byte[16];

        ret[0] = operationCode;
        ret[1] = (byte)((multiple_Count << 5) | (protocol << 1));
        ret[2] = (byte)((off_Line << 6) | (ck_Cond << 5) | (t_Dir << 3) | (byte_Block << 2) | (t_length));
        ret[4] = ideRegisters.Feature;
        ret[6] = ideRegisters.Count;
        var lba = ideRegisters.GetLba();
        ret[8] = (byte)(lba & 0xFF);
        ret[10] = (byte)((lba & 0xFF00) >> 8);
        ret[12] = (byte)((lba & 0xFF0000) >> 16);
        ret[13] = (byte)(ideRegisters.Device & 0xF0 | ((lba & 0xF000000) >> 24));
        ret[14] = ideRegisters.Command;
        ret[15] = 0;

        return ret;
    }

    /// <summary>
    /// Bridge route in two CDB exchanges. A PassThrough sub-command carries the registers and data,
    /// then a Status sub-command reads 8 bytes of result registers into SunplusIDEREGS_28. Both
    /// exchanges must return SCSI status 0, and the second must transfer all 8 bytes.
    /// </summary>
    [SupportedOSPlatform("windows")]
    private bool TrySendScsiPassthroughSunPlus<InBufferType, OutBufferType>(ref AcsCommand<InBufferType, OutBufferType> command)
        where InBufferType : struct, IToNative
        where OutBufferType : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} with SCSI pass through (Sunplus)...", DevicePath);

        if (command.Is48Bits)
        {
            Logger.Verbose("Cannot query {Path} with SCSI pass through (Sunplus), 48-bit not supported.", DevicePath);
            return false;
        }

        // protocol stays 0 for non-data commands; 17 is used when there is input data and 16 when
        // there is output data.
        byte protocol = 0;

        if (command.InBuffer.ToSizeOf() > 0)
        {
            protocol = 17;
        }
        else if (command.OutBuffer.FromSizeOf() > 0)
        {
            protocol = 16;
        }

        // blockCount is the output size in 512-byte blocks, cast to a byte. For example, 512 bytes
        // gives 1, and any output under 512 bytes gives 0.
        var cdb = GetSunplusScsiPassthroughCdb(SunplusSubCommands.PassThrough, protocol, (byte)(command.OutBuffer.FromSizeOf() / 512), command.InRegisters_28);
        if (!TrySendScsiPassthroughCdb(cdb, command.InBuffer, out var sendCdbCommand, out _, ref command.OutBuffer))
        {
            return false;
        }

        if (sendCdbCommand.ScsiStatus != 0)
        {
            Logger.Verbose("While querying {Path} via SCSI pass through (Sunplus). SCSI status is incorrect. (Got={ScsiStatus}, Expected=0)", DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        var realOut = new SunplusIDEREGS_28();

        cdb = GetSunplusScsiPassthroughCdb(SunplusSubCommands.Status, protocol, 0, null);
        // EmptyBuffer as input and realOut as the receive buffer make TrySendScsiPassthroughCdb
        // choose a data-in transfer of realOut's 8 bytes.
        if (!TrySendScsiPassthroughCdb(cdb, new EmptyBuffer(), out sendCdbCommand, out _, ref realOut))
        {
            return false;
        }

        if (sendCdbCommand.ScsiStatus != 0)
        {
            Logger.Verbose("While querying {Path} via SCSI pass through (Sunplus). SCSI status is incorrect. (Got={ScsiStatus}, Expected=0)", DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        // DataTransferLength is the count the driver reported back. Fewer than 8 bytes means the
        // status registers are incomplete.
        if (sendCdbCommand.DataTransferLength < realOut.SizeOf())
        {
            Logger.Verbose("While querying {Path} via SCSI pass through (Sunplus). Not enough data returned. (Got={DataTransferLength}, Expected={ExpectedLength})", DevicePath,
                sendCdbCommand.DataTransferLength, realOut.SizeOf());
            return false;
        }

        command.OutRegisters_28 = realOut.Registers;
        Logger.Verbose("SCSI pass through query (Sunplus) succeeded of {Path}.", DevicePath);
        return true;
    }

    /// <summary>
    /// Reads the 8-byte status reply. Bytes 1 to 7 are error, count, the three LBA bytes, device
    /// and status; byte 0 is not read, and Reserved is cleared.
    /// </summary>
    public struct SunplusIDEREGS_28 : IFromNative
    {
        public Winioctl.IDEREGS_RETURN_28 Registers;
        public void FromNative(nint ptr)
        {
            Registers.Err = Memory.Ptr.GetByteAt(ptr, 1);
            Registers.Count = Memory.Ptr.GetByteAt(ptr, 2);
            Registers.LbaLow = Memory.Ptr.GetByteAt(ptr, 3);
            Registers.LbaMid = Memory.Ptr.GetByteAt(ptr, 4);
            Registers.LbaHigh = Memory.Ptr.GetByteAt(ptr, 5);
            Registers.Device = Memory.Ptr.GetByteAt(ptr, 6);
            Registers.Status = Memory.Ptr.GetByteAt(ptr, 7);
            Registers.Reserved = 0;
        }

        int IFromNative.FromSizeOf() => SizeOf();

        public int SizeOf()
        {
            return 8;
        }
    }

    /// <summary>
    /// Sub-command byte that GetSunplusScsiPassthroughCdb places at CDB offset 2.
    /// </summary>
    private enum SunplusSubCommands : byte
    {
        Presetting = 0x23,
        PassThrough = 0x22,
        Status = 0x21
    }

    /// <summary>
    /// Builds a 12-byte CDB. Only the PassThrough form carries protocol, block count and registers,
    /// and each register defaults to zero when ideRegisters is null.
    /// </summary>
    private byte[] GetSunplusScsiPassthroughCdb(SunplusSubCommands subCommand, byte protocol, byte blockCount, Winioctl.IDEREGS_28? ideRegisters)
    {
        switch (subCommand)
        {
            case SunplusSubCommands.Presetting:
                return
                [
                    0xF8,
                    0x00,
                    (byte)subCommand,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00
                ];
            case SunplusSubCommands.PassThrough:
                return
                [
                    0xF8,
                    0x00,
                    (byte)subCommand,
                    protocol,
                    blockCount,
                    ideRegisters?.Feature ?? 0x00,
                    ideRegisters?.Count ?? 0x00,
                    ideRegisters?.LbaLow ?? 0x00,
                    ideRegisters?.LbaMid ?? 0x00,
                    ideRegisters?.LbaHigh ?? 0x00,
                    (byte)((ideRegisters?.Device ?? 0x00) | 0xA0),
                    ideRegisters?.Command ?? 0x00
                ];
            case SunplusSubCommands.Status:
                return
                [
                    0xF8,
                    0x00,
                    (byte)subCommand,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00,
                    0x00
                ];
            default: throw new NotSupportedException("Sunplus sub-command not known.");
        }
    }

    /// <summary>
    /// Bridge route in up to three exchanges. A register query first finds which bridge port the
    /// drive is on. Then the command goes out with that port in the device byte, and a second
    /// register query reads back the result registers. SMART RETURN STATUS is handled apart: its
    /// reply is one status byte mapped onto LbaMid and LbaHigh, and the route returns there.
    /// </summary>
    [SupportedOSPlatform("windows")]
    private bool TrySendScsiPassthroughJmicron<InBufferType, OutBufferType>(ref AcsCommand<InBufferType, OutBufferType> command)
        where InBufferType : struct, IToNative
        where OutBufferType : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} with SCSI pass through (Jmicron)...", DevicePath);

        if (command.Is48Bits)
        {
            Logger.Verbose("Cannot query {Path} with SCSI pass through (Jmicron), 48-bit not supported.", DevicePath);
            return false;
        }

        var selfRegisters = new Winioctl.IDEREGS_28();
        // selfRegisters serves as the receive buffer, so this is a data-in transfer of the
        // IDEREGS_28 size, and the bridge's reply overwrites its fields.
        var cdb = GetJmicronScsiPassthroughCdb(JmicronCdbTypes.RegisterQuery, (uint)selfRegisters.SizeOf(), selfRegisters);
        if (!TrySendScsiPassthroughCdb(cdb, new EmptyBuffer(), out var sendCdbCommand, out _, ref selfRegisters))
        {
            return false;
        }

        if (sendCdbCommand.ScsiStatus != 0)
        {
            Logger.Verbose("While querying {Path} via SCSI pass through (Jmicron). SCSI status is incorrect. (Got={ScsiStatus}, Expected=0)", DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        // Exactly one of feature bits 0x04 and 0x40 must be set. 0x04 selects port 0 and 0x40 port
        // 1; neither or both means the port cannot be chosen and the route fails.
        var portOne = (selfRegisters.Feature & 0x04) == 0x04;
        var portTwo = (selfRegisters.Feature & 0x40) == 0x40;
        if (portOne && portTwo || !portOne && !portTwo)
        {
            Logger.Verbose("While querying {Path} via SCSI pass through (Jmicron). Cannot determine bridge port to use. (IsPort1={IsPort1}, IsPort2={IsPort2})", DevicePath, portOne,
                portTwo);
            return false;
        }

        if (command.InRegisters_28.Feature == Winioctl.RETURN_SMART_STATUS)
        {
            var smartStatus = new JmicronSmartStatusBuffer();
            cdb = GetJmicronScsiPassthroughCdb(JmicronCdbTypes.PassThroughReadOrNotData, (uint)smartStatus.SizeOf(), command.InRegisters_28, portOne ? (byte)0 : (byte)1);
            if (!TrySendScsiPassthroughCdb(cdb, command.InBuffer, out sendCdbCommand, out _, ref smartStatus))
            {
                return false;
            }

            if (sendCdbCommand.ScsiStatus != 0)
            {
                Logger.Verbose("While querying {Path} via SCSI pass through (Jmicron). SCSI status is incorrect. (Got={ScsiStatus}, Expected=0)", DevicePath, sendCdbCommand.ScsiStatus);
                return false;
            }

            // The status byte becomes the LbaMid and LbaHigh pair that SMART RETURN STATUS
            // reports. 0x01 or 0xC2 gives the SMART_CYL_LOW and SMART_CYL_HI pair, 0x00 or 0x2C
            // gives the threshold-exceeded pair, and any other value zeroes both.
            switch (smartStatus.Status)
            {
                case 0x1:
                case 0xC2:
                    command.OutRegisters_28.LbaMid = Winioctl.SMART_CYL_LOW;
                    command.OutRegisters_28.LbaHigh = Winioctl.SMART_CYL_HI;
                    break;
                case 0x00:
                case 0x2c:
                    command.OutRegisters_28.LbaMid = Winioctl.SMART_CYL_LOW_THRESHOLD_EXCEEDED;
                    command.OutRegisters_28.LbaHigh = Winioctl.SMART_CYL_HI_THRESHOLD_EXCEEDED;
                    break;
                default:
                    command.OutRegisters_28.LbaMid = 0x00;
                    command.OutRegisters_28.LbaHigh = 0x00;
                    break;
            }

            // This branch returns without reading back the other registers.
            return true;
        }


        // The CDB type follows the direction: input data makes it a write, otherwise a read or
        // non-data command. count is the byte size of whichever buffer applies.
        if (command.InBuffer.ToSizeOf() > 0)
        {
            cdb = GetJmicronScsiPassthroughCdb(JmicronCdbTypes.PassThroughWrite, (uint)command.InBuffer.ToSizeOf(), command.InRegisters_28, portOne ? (byte)0 : (byte)1);
        }
        else
        {
            cdb = GetJmicronScsiPassthroughCdb(JmicronCdbTypes.PassThroughReadOrNotData, (uint)command.OutBuffer.FromSizeOf(), command.InRegisters_28,
                portOne ? (byte)0 : (byte)1);
        }

        if (!TrySendScsiPassthroughCdb(cdb, command.InBuffer, out sendCdbCommand, out _, ref command.OutBuffer))
        {
            return false;
        }

        if (sendCdbCommand.ScsiStatus != 0)
        {
            Logger.Verbose("While querying {Path} via SCSI pass through (Jmicron). SCSI status is incorrect. (Got={ScsiStatus}, Expected=0)", DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        var realOut = new Winioctl.IDEREGS_RETURN_28();
        // A register query with no registers reads the drive's result registers after the command.
        // Its reply fills realOut, which then replaces OutRegisters_28 whole.
        cdb = GetJmicronScsiPassthroughCdb(JmicronCdbTypes.RegisterQuery, (uint)realOut.SizeOf());
        if (!TrySendScsiPassthroughCdb(cdb, new EmptyBuffer(), out sendCdbCommand, out _, ref realOut))
        {
            return false;
        }

        if (sendCdbCommand.ScsiStatus != 0)
        {
            Logger.Verbose("While querying {Path} via SCSI pass through (Jmicron). SCSI status is incorrect. (Got={ScsiStatus}, Expected=0)", DevicePath, sendCdbCommand.ScsiStatus);
            return false;
        }

        if (sendCdbCommand.DataTransferLength < realOut.SizeOf())
        {
            Logger.Verbose("While querying {Path} via SCSI pass through (Jmicron). Not enough data returned. (Got={DataTransferLength}, Expected={ExpectedLength})", DevicePath,
                sendCdbCommand.DataTransferLength, realOut.SizeOf());
            return false;
        }

        command.OutRegisters_28 = realOut;

        Logger.Verbose("SCSI pass through query (Jmicron) succeeded of {Path}.", DevicePath);
        return true;
    }

    private enum JmicronCdbTypes : byte
    {
        RegisterQuery = 0x00,
        PassThroughReadOrNotData = 0x01,
        PassThroughWrite = 0x02
    }

    /// <summary>
    /// Builds 12-byte CDBs with count as a big-endian 16-bit value in bytes 3 and 4; for example,
    /// 512 gives 0x02, 0x00. The port goes into bit 5 of the device byte, so port 1 with Device
    /// 0x40 gives 0x60. The RegisterQuery form ignores ideRegisters and port and uses fixed bytes.
    /// </summary>
    private byte[] GetJmicronScsiPassthroughCdb(JmicronCdbTypes cdbType, uint count, Winioctl.IDEREGS_28? ideRegisters = null, byte? port = null)
    {
        switch (cdbType)
        {
            case JmicronCdbTypes.RegisterQuery:
                return
                    [
                        0xDF, // Vendor Command
                        0x10, // Inbound
                        0x00, // slave has status
                        (byte)((count & 0xFF00) >> 8),
                        (byte)(count & 0xFF),
                        0x00,
                        0x72,
                        0x0F,
                        0x00,
                        0x00,
                        0x00,
                        0xFD,
                    ];

            case JmicronCdbTypes.PassThroughReadOrNotData:
            case JmicronCdbTypes.PassThroughWrite:
                return
                [
                    0xDF, // Vendor Command
                    (byte)(cdbType == JmicronCdbTypes.PassThroughWrite ? 0x00 : 0x10), // Inbound
                    0x00, // slave has status
                    (byte)((count & 0xFF00) >> 8),
                    (byte)(count & 0xFF),
                    ideRegisters?.Feature ?? 0x00,
                    ideRegisters?.Count ?? 0x00,
                    ideRegisters?.LbaLow ?? 0x00,
                    ideRegisters?.LbaMid ?? 0x00,
                    ideRegisters?.LbaHigh ?? 0x00,
                    (byte)((ideRegisters?.Device ?? 0x00) | ((port ?? 0x00) & 0x01) << 5),
                    ideRegisters?.Command ?? 0x00
                ];
            default: throw new NotSupportedException("Jmicron CDB type not known.");
        }
    }

    /// <summary>
    /// Sends any CDB through IOCTL_SCSI_PASS_THROUGH, using one buffer laid out as
    /// SCSI_PASS_THROUGH, then 32 bytes of sense, then data. It returns true whenever the IOCTL
    /// succeeds and the header comes back. SCSI status is left for callers to judge through
    /// outCommand, and outSense holds the sense area of the returned SenseInfoLength.
    /// </summary>
    [SupportedOSPlatform("windows")]
    private bool TrySendScsiPassthroughCdb<InBufferType, OutBufferType>(byte[] inCdb, InBufferType inBuffer, out Ntddscsi.SCSI_PASS_THROUGH outCommand, out byte[] outSense,
        ref OutBufferType outBuffer)
        where InBufferType : struct, IToNative
        where OutBufferType : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} CDB with SCSI pass through...", DevicePath);

        var usedHandle = DeviceHandle;
        if (usedHandle == null)
        {
            Logger.Verbose("Cannot query {Path} CDB with SCSI pass through, no handle.", DevicePath);
            outCommand = default;
            outSense = [];
            return false;
        }

        var scsiPassThrough = new Ntddscsi.SCSI_PASS_THROUGH();

        var structSizeScsiPassThrough = Marshal.SizeOf(typeof(Ntddscsi.SCSI_PASS_THROUGH));
        var senseSize = 32;
        var inBufferSize = inBuffer.ToSizeOf();
        var outBufferSize = outBuffer.FromSizeOf();

        var inTotalBufferSize = structSizeScsiPassThrough + senseSize + inBufferSize;
        var outTotalBufferSize = structSizeScsiPassThrough + senseSize + outBufferSize;
        var sizeToAlloc = Math.Max(outTotalBufferSize, inTotalBufferSize);

        var ptr = Marshal.AllocHGlobal(sizeToAlloc);
        try
        {
            Memory.Ptr.Zero(ptr, sizeToAlloc);

            scsiPassThrough.Length = (ushort)structSizeScsiPassThrough;
            scsiPassThrough.SenseInfoLength = (byte)senseSize;
            scsiPassThrough.SenseInfoOffset = (uint)structSizeScsiPassThrough;

            // Direction comes from which buffer has a size. When both do, the input buffer wins
            // and the transfer is data-out.
            if (inBufferSize > 0)
            {
                scsiPassThrough.DataIn = Ntddscsi.SCSI_IOCTL_DATA_OUT;
                scsiPassThrough.DataTransferLength = (uint)inBufferSize;
            }
            else if (outBufferSize > 0)
            {
                scsiPassThrough.DataIn = Ntddscsi.SCSI_IOCTL_DATA_IN;
                scsiPassThrough.DataTransferLength = (uint)outBufferSize;
            }
            else
            {
                scsiPassThrough.DataIn = Ntddscsi.SCSI_IOCTL_DATA_UNSPECIFIED;
                scsiPassThrough.DataTransferLength = 0;
            }

            scsiPassThrough.DataBufferOffset = new IntPtr(structSizeScsiPassThrough + senseSize);
            // Timeout in seconds; shorter than the 10 used by the ATA pass-through route.
            scsiPassThrough.TimeOutValue = 3;
            scsiPassThrough.CdbLength = (byte)inCdb.Length;
            scsiPassThrough.Cdb = inCdb;

            Marshal.StructureToPtr(scsiPassThrough, ptr, false);
            var dataPtr = Memory.Ptr.Add(ptr, structSizeScsiPassThrough + senseSize);
            if (inBufferSize > 0)
            {
                Marshal.StructureToPtr(inBuffer, dataPtr, false);
            }

            if (!Winbase.DeviceIoControl(usedHandle.DangerousGetHandle(),
                    (uint)Ntddscsi.IOCTL_SCSI_PASS_THROUGH,
                    ptr, (uint)inTotalBufferSize,
                    ptr, (uint)outTotalBufferSize,
                    out var bytesReturned,
                    IntPtr.Zero))
            {
                Logger.Verbose("Error querying {Path} CDB via SCSI pass through. Executing command. (Error={Win32Error})", DevicePath, Marshal.GetLastWin32Error());
                outCommand = default;
                outSense = [];
                return false;
            }

            if (bytesReturned < structSizeScsiPassThrough)
            {
                Logger.Verbose("While querying {Path} CDB via SCSI pass through. Not enough data returned. (Got={BytesReturned}, Expected={CmdOutSize})", DevicePath,
                    bytesReturned, structSizeScsiPassThrough);
                outCommand = default;
                outSense = [];
                return false;
            }

            outCommand = Marshal.PtrToStructure<Ntddscsi.SCSI_PASS_THROUGH>(ptr);
            outSense = Memory.Ptr.GetBytes(ptr, (int)outCommand.SenseInfoOffset, outCommand.SenseInfoLength, null);

            // The reply is parsed into outBuffer only on GOOD status and when the returned
            // transfer length covers the whole buffer type. Otherwise outBuffer keeps its old
            // value while the method still returns true.
            if (outCommand.ScsiStatus == 0 && outCommand.DataTransferLength >= outBuffer.FromSizeOf())
            {
                outBuffer.FromNative(Memory.Ptr.Add(ptr, (int)outCommand.DataBufferOffset));
            }

            Logger.Verbose("SCSI pass through CDB query succeeded of {Path}.", DevicePath);
            return true;
        }
        finally
        {
            Marshal.FreeHGlobal(ptr);
        }
    }

    /// <summary>
    /// True only for a 28-bit command whose command register is ID_CMD.
    /// </summary>
    private bool IsIdentifyCommand<InBufferType, OutBufferType>(AcsCommand<InBufferType, OutBufferType> command)
        where InBufferType : struct, IToNative
        where OutBufferType : struct, IFromNative
    {
        if (command.Is48Bits)
        {
            return false;
        }

        return command.InRegisters_28.Command == Winioctl.ID_CMD;
    }

    /// <summary>
    /// Caller-facing non-data command: registers go in and result registers come out.
    /// </summary>
    public struct Command_28
    {
        public Winioctl.IDEREGS_28 InRegisters;
        public Winioctl.IDEREGS_RETURN_28 OutRegisters;
    }

    public struct Command_48
    {
        public Winioctl.IDEREGS_48 InRegisters;
        public Winioctl.IDEREGS_RETURN_48 OutRegisters;
    }

    /// <summary>
    /// InCommand types send Buffer to the drive, while OutCommand types receive into Buffer. The
    /// _28 and _48 variants differ only in their register structs.
    /// </summary>
    public struct InCommand_28<BufferType> where BufferType : struct, IToNative
    {
        public Winioctl.IDEREGS_28 InRegisters;
        public Winioctl.IDEREGS_RETURN_28 OutRegisters;
        public BufferType Buffer;
    }

    public struct InCommand_48<BufferType> where BufferType : struct, IToNative
    {
        public Winioctl.IDEREGS_48 InRegisters;
        public Winioctl.IDEREGS_RETURN_48 OutRegisters;
        public BufferType Buffer;
    }

    /// <summary>
    /// Buffer and OutRegisters are copied back after every send, including failed ones.
    /// </summary>
    public struct OutCommand_28<BufferType> where BufferType : struct, IFromNative
    {
        public Winioctl.IDEREGS_28 InRegisters;
        public Winioctl.IDEREGS_RETURN_28 OutRegisters;
        public BufferType Buffer;
    }

    public struct OutCommand_48<BufferType> where BufferType : struct, IFromNative
    {
        public Winioctl.IDEREGS_48 InRegisters;
        public Winioctl.IDEREGS_RETURN_48 OutRegisters;
        public BufferType Buffer;
    }

    /// <summary>
    /// Internal form of every command. Both register sets exist side by side; Is48Bits decides
    /// which set each route reads and writes, and the other is ignored.
    /// </summary>
    public struct AcsCommand<InBufferType, OutBufferType>
        where InBufferType : struct, IToNative
        where OutBufferType : struct, IFromNative
    {
        public bool Is48Bits;
        public Winioctl.IDEREGS_48 InRegisters_48;
        public Winioctl.IDEREGS_28 InRegisters_28;
        public Winioctl.IDEREGS_RETURN_48 OutRegisters_48;
        public Winioctl.IDEREGS_RETURN_28 OutRegisters_28;

        public enum CommandTypes
        {
            NonData,
            SendToDrive,
            ReadFromDrive
        }
        /// <summary>
        /// In the routes shown, only the SMART IOCTL and miniport routes read CommandType, to
        /// reject SMART status commands not marked NonData. The SAT and bridge routes take the
        /// direction from buffer sizes instead.
        /// </summary>
        public CommandTypes CommandType;

        public InBufferType InBuffer;
        public OutBufferType OutBuffer;
    }

    /// <summary>
    /// Zero-size buffer for a direction with no data. The SAT, ATA pass-through and bridge routes
    /// choose the direction from ToSizeOf and FromSizeOf, so a command with EmptyBuffer on both
    /// sides is sent as non-data.
    /// </summary>
    public struct EmptyBuffer : IFromNative, IToNative
    {
        public void FromNative(nint ptr)
        {
        }

        public int FromSizeOf() => 0;

        public int ToSizeOf() => 0;

        public void ToNative(nint ptr)
        {
        }
    }

    /// <summary>
    /// One-byte reply of the SMART status exchange; byte 0 becomes Status.
    /// </summary>
    private struct JmicronSmartStatusBuffer : IFromNative
    {
        public byte Status;

        public void FromNative(nint ptr)
        {
            Status = Memory.Ptr.GetByteAt(ptr, 0);
        }

        int IFromNative.FromSizeOf() => SizeOf();

        public int SizeOf()
        {
            return 1;
        }
    }

    /// <summary>
    /// Linux route. It builds a 12- or 16-byte SAT CDB, sends it with the SG_IO ioctl on the device
    /// handle, and reads the result registers from sense data when ck_cond is set. Data, sense and
    /// CDB live in pinned managed arrays whose addresses go into sg_io_hdr, and all pins and the
    /// pooled data array are released in finally.
    /// </summary>
    [SupportedOSPlatform("linux")]
    public bool TrySendSatLinux<InT, OutT>(ref AcsCommand<InT, OutT> command, bool cdb12)
        where InT : struct, IToNative
        where OutT : struct, IFromNative
    {
        Logger.Verbose("Attempting to query {Path} with SCSI ATA Translation (SAT) (Cdb12={Cdb12})...", DevicePath, cdb12);

        var usedHandle = DeviceHandle;
        if (usedHandle == null)
        {
            Logger.Verbose("Cannot query {Path} with SCSI ATA Translation (SAT), no handle.", DevicePath);
            return false;
        }

        SatProtocol protocol;
        byte ck_cond, t_dir, byte_block = 1, t_length;

        int inBytes = command.InBuffer.ToSizeOf();
        int outBytes = command.OutBuffer.FromSizeOf();

        // Same direction rules as the Windows SAT routes. Data-out and non-data commands ask for
        // registers (ck_cond 1) and data-in commands do not, so a data-in command returns without
        // touching its result registers.
        if (inBytes > 0)
        {
            protocol = SatProtocol.PioDataOut;
            ck_cond = 1;
            t_dir = 0;
            t_length = 2;
        }
        else if (outBytes > 0)
        {
            protocol = SatProtocol.PioDataIn;
            ck_cond = 0;
            t_dir = 1;
            t_length = 2;
        }
        else
        {
            protocol = SatProtocol.NonData;
            ck_cond = 1;
            t_dir = 0;
            t_length = 0;
        }


        Span<byte> cdbValueSpan = stackalloc byte[16];
        int cdbLen;
        if (cdb12)
        {
            // cdb12 path, too small for 48-bit by definition
            if (command.Is48Bits) return false;
            cdbLen = BuildAtaPt12Cdb(cdbValueSpan, protocol, ck_cond, t_dir, byte_block, t_length, command.InRegisters_28);
        }
        else
        {
            if (command.Is48Bits)
                cdbLen = BuildAtaPt16Cdb(cdbValueSpan, protocol, ck_cond, t_dir, byte_block, t_length, command.InRegisters_48);
            else
                cdbLen = BuildAtaPt16Cdb(cdbValueSpan, protocol, ck_cond, t_dir, byte_block, t_length, command.InRegisters_28);
        }

        // Allocate data buffer (one direction at a time)
        uint dxferLen = (uint)Math.Max(inBytes, outBytes);

        // Data buffer ownership (kept alive until ioctl finishes)
        byte[]? dataArray = null;
        GCHandle dataPinHandle = default;

        // ArrayPool may rent an array larger than dxferLen, but only dxferLen bytes go to the
        // kernel. For data-out the input is marshalled into the array; for data-in it is zeroed
        // first, which also clears bytes left by an earlier renter.
        if (dxferLen > 0)
        {
            dataArray = ArrayPool<byte>.Shared.Rent((int)dxferLen);
            try
            {
                if (inBytes > 0)
                {
                    unsafe
                    {
                        fixed (byte* pinData = dataArray)
                        {
                            command.InBuffer.ToNative((nint)pinData);
                        }
                    }
                }
                else
                {
                    Array.Fill(dataArray, (byte)0);
                }
            }
            catch
            {
                // If marshalling the input throws, the rented array is returned here, because the
                // finally below is not yet in effect.
                ArrayPool<byte>.Shared.Return(dataArray);
                throw;
            }

            dataPinHandle = GCHandle.Alloc(dataArray, GCHandleType.Pinned);
        }

        // 96 bytes is more than the 22 that a descriptor-format response with one ATA Return
        // descriptor needs; mx_sb_len passes this limit to the kernel.
        var senseArray = new byte[96];
        var senseHandle = GCHandle.Alloc(senseArray, GCHandleType.Pinned);

        // Allocate CDB buffer (pinned; we use it as cmdp)
        var cmdValueSlice = cdbValueSpan[..cdbLen];
        var cmdArray = cmdValueSlice.ToArray();
        // The CDB is copied from the stack span into a pinned array, because cmdp needs an address
        // that stays valid through the ioctl.
        var cmdHandle = GCHandle.Alloc(cmdArray, GCHandleType.Pinned);


        try
        {
            // dxfer_direction follows the buffers: no data gives SG_DXFER_NONE, an output buffer
            // gives SG_DXFER_FROM_DEV, and otherwise SG_DXFER_TO_DEV. The timeout is 10 seconds,
            // expressed as 10000 milliseconds.
            var io = new sg_io_hdr
            {
                interface_id = 83, // 'S'

                dxfer_direction = (dxferLen == 0) ? CyriLio.Platforms.linux.Acs.SG_DXFER_NONE : (outBytes > 0 ? CyriLio.Platforms.linux.Acs.SG_DXFER_FROM_DEV : CyriLio.Platforms.linux.Acs.SG_DXFER_TO_DEV),

                cmd_len = (byte)cdbLen,
                mx_sb_len = (byte)senseArray.Length,

                iovec_count = 0,
                dxfer_len = dxferLen,
                dxferp = dxferLen > 0 ? dataPinHandle.AddrOfPinnedObject() : IntPtr.Zero,
                cmdp = cmdHandle.AddrOfPinnedObject(),
                sbp = senseHandle.AddrOfPinnedObject(),

                timeout = (uint)(TimeSpan.FromSeconds(10).TotalMilliseconds),

                flags = 0
            };

            int rc = CyriLio.Platforms.linux.Acs.ioctl(usedHandle.DangerousGetHandle().ToInt32(), CyriLio.Platforms.linux.Acs.SG_IO, ref io);
            // The error code is read right after the call, before any other call can overwrite it.
            int sysErr = Marshal.GetLastWin32Error();

            // rc only tells whether the ioctl itself ran. The SCSI status of the command is
            // checked separately from io.status below.
            if (rc != 0)
            {
                Logger.Verbose("Error querying {Path} via SCSI pass through. Executing SG_IO ioctl. (ret={Ret}, errno={Errno})",
                    DevicePath, rc, sysErr);
                return false;
            }

            if (ck_cond == 0 && io.status != 0)
            {
                Logger.Verbose("While querying {Path} via SCSI pass through, SCSI status incorrect. (Got=0x{Status:X}, Expected=0x00)",
                    DevicePath, io.status);
                return false;
            }

            if (ck_cond == 1 && io.status != 0x02)
            {
                Logger.Verbose("While querying {Path} via SCSI pass through, SCSI status incorrect. (Got=0x{Status:X}, Expected=0x02)",
                    DevicePath, io.status);
                return false;
            }

            // Copy back data if we queried for outbound data and have an out buffer.
            if (outBytes > 0 && dataArray != null)
            {
                unsafe
                {
                    fixed (byte* pinData = dataArray)
                    {
                        command.OutBuffer.FromNative((nint)pinData);
                    }
                }
            }

            // Parse sense data to find ATA Return Descriptor (0x09)
            if (ck_cond == 1)
            {
                // At least 14 sense bytes are required before either sense format is examined.
                if (io.sb_len_wr < 14)
                {
                    Logger.Verbose("While querying {DevicePath} via SCSI pass through, not enough sense data returned. (sb_len_wr={Len}, Expected= >=14)", DevicePath, io.sb_len_wr);
                    return false;
                }

                // Bit 7 of byte 0 is masked off, so the response code compares the same whether or
                // not it is set. 0x72 and 0x73 mean descriptor format; 0x70 and 0x71 mean fixed
                // format.
                byte responseCode = (byte)(senseArray[0] & 0x7F);
                bool isDescriptor = (responseCode == 0x72 || responseCode == 0x73);
                bool isFixed = (responseCode == 0x70 || responseCode == 0x71);

                if (!isDescriptor && !isFixed)
                {
                    Logger.Verbose("While querying {DevicePath} via SCSI pass through, sense format unknown. (0x{rc:X})", responseCode);
                    return false;
                }

                if (isDescriptor)
                {
                    // The ATA Return descriptor (type 0x09) is searched for among all descriptors,
                    // not only the first as in the Windows SAT routes.
                    if (!TryFindAtaReturnDescriptor(senseArray, io.sb_len_wr, out var desc))
                    {
                        Logger.Verbose("While querying {DevicePath} via SCSI pass through, ATA Return Descriptor not found.", DevicePath);
                        return false;
                    }

                    if (desc.Length < 14)
                    {
                        Logger.Verbose("While querying {DevicePath} via SCSI pass through, ATA Return Descriptor too short. (len={Len})", DevicePath, desc.Length);
                        return false;
                    }

                    byte extendByte = desc[2];
                    bool extend = ((extendByte & 0x1) != 0);

                    if (extend)
                    {
                        Logger.Verbose("While querying {DevicePath} via SCSI pass through, extended ATA Return Descriptor not supported.", DevicePath);
                        return false;
                    }

                    // Registers sit at the same descriptor offsets as on Windows: error at 3,
                    // count and the LBA pairs at 4 to 11 with the high byte first, device at 12
                    // and status at 13.
                    if (command.Is48Bits)
                    {
                        command.OutRegisters_48.Err = desc[3];
                        command.OutRegisters_48.Count = (ushort)((desc[4] << 8) | desc[5]);
                        command.OutRegisters_48.LbaLow = (ushort)((desc[6] << 8) | desc[7]);
                        command.OutRegisters_48.LbaMid = (ushort)((desc[8] << 8) | desc[9]);
                        command.OutRegisters_48.LbaHigh = (ushort)((desc[10] << 8) | desc[11]);
                        command.OutRegisters_48.Device = desc[12];
                        command.OutRegisters_48.Status = desc[13];
                    }
                    else
                    {
                        command.OutRegisters_28.Err = desc[3];
                        command.OutRegisters_28.Count = desc[5];
                        command.OutRegisters_28.LbaLow = desc[7];
                        command.OutRegisters_28.LbaMid = desc[9];
                        command.OutRegisters_28.LbaHigh = desc[11];
                        command.OutRegisters_28.Device = desc[12];
                        command.OutRegisters_28.Status = desc[13];
                    }
                }
                else
                {
                    // Fixed-format sense is read as error at byte 3, status at 4, device at 5,
                    // count at 6 and LBA bytes at 9 to 11. For 48-bit commands, bytes 9 and 10
                    // form LbaLow with byte 10 high, byte 11 goes to LbaMid, and LbaHigh is
                    // zeroed.
                    if (io.sb_len_wr < 12)
                    {
                        Logger.Verbose("While querying {DevicePath} via SCSI pass through, not enough fixed sense data. (sb_len_wr={Len})", DevicePath, io.sb_len_wr);
                        return false;
                    }

                    byte err = senseArray[3];
                    byte status = senseArray[4];
                    byte countH = senseArray[6];
                    byte dev = senseArray[5];


                    if (command.Is48Bits)
                    {
                        command.OutRegisters_48.Err = err;
                        command.OutRegisters_48.Count = countH;
                        ushort lowLba = (ushort)(senseArray[9] | senseArray[10] << 8);
                        command.OutRegisters_48.LbaLow = lowLba;
                        var highLba = senseArray[11];
                        command.OutRegisters_48.LbaMid = highLba;
                        command.OutRegisters_48.LbaHigh = 0;
                        command.OutRegisters_48.Device = dev;
                        command.OutRegisters_48.Status = status;

                    }
                    else
                    {
                        command.OutRegisters_28.Err = err;
                        command.OutRegisters_28.Count = countH;
                        command.OutRegisters_28.LbaLow = senseArray[9];
                        command.OutRegisters_28.LbaMid = senseArray[10];
                        command.OutRegisters_28.LbaHigh = senseArray[11];
                        command.OutRegisters_28.Device = dev;
                        command.OutRegisters_28.Status = status;
                    }
                }
            }

            Logger.Verbose("SCSI pass through (SAT) query succeeded of {Path}. (Cdb12={Cdb12})", DevicePath, cdb12);
            return true;
        }
        finally
        {

            // Each handle is freed only if it was allocated. dataPinHandle stays default when
            // there is no data, so IsAllocated is false for it.
            if (cmdHandle.IsAllocated) cmdHandle.Free();

            if (senseHandle.IsAllocated) senseHandle.Free();

            if (dataArray != null)
            {
                if (dataPinHandle.IsAllocated) dataPinHandle.Free();

                ArrayPool<byte>.Shared.Return(dataArray);
            }
        }
    }

    /// <summary>
    /// Same layout as GetScsiPassthrough48Cdb for 28-bit registers, written into a caller span that
    /// is cleared first so unused bytes are zero. Each field is masked to its bit width before
    /// packing; for example, the protocol is limited to 5 bits. Returns the CDB length, 16.
    /// </summary>
    [SupportedOSPlatform("linux")]
    private static int BuildAtaPt16Cdb(Span<byte> cdb, SatProtocol protocol, byte ck_cond, byte t_dir, byte byte_block, byte t_length,
            in Winioctl.IDEREGS_28 r)
    {
        cdb.Clear();
        cdb[0] = CyriLio.Platforms.linux.Acs.SCSI_OPCODE_ATA_PT16;

        cdb[1] = (byte)(((byte)protocol & 0x1F) << 1);
        cdb[2] = (byte)(((ck_cond & 0x1) << 5) | ((t_dir & 0x1) << 3) |
                          ((byte_block & 0x1) << 2) | (t_length & 0x3));

        cdb[4] = r.Feature;
        cdb[6] = r.Count;
        var lba = r.GetLba();
        cdb[8] = (byte)(lba & 0xFFu);
        cdb[10] = (byte)((lba >> 8) & 0xFFu);
        cdb[12] = (byte)((lba >> 16) & 0xFFu);
        cdb[13] = (byte)((r.Device & 0xF0) | ((lba >> 24) & 0x0Fu));
        cdb[14] = r.Command;
        return 16;
    }

    /// <summary>
    /// Sets the EXTEND bit in byte 1 and writes each 16-bit register high byte first. LBA bytes
    /// interleave as in GetScsiPassthrough48Cdb, so 0x123456789ABC fills bytes 7 to 12 with 0x56,
    /// 0xBC, 0x34, 0x9A, 0x12, 0x78.
    /// </summary>
    [SupportedOSPlatform("linux")]
    private static int BuildAtaPt16Cdb(Span<byte> cdb, SatProtocol protocol, byte ck_cond, byte t_dir, byte byte_block, byte t_length,
            in Winioctl.IDEREGS_48 r)
    {
        cdb.Clear();
        cdb[0] = CyriLio.Platforms.linux.Acs.SCSI_OPCODE_ATA_PT16;

        cdb[1] = (byte)((((byte)protocol & 0x1F) << 1) | 1);
        cdb[2] = (byte)(((ck_cond & 0x1) << 5) | ((t_dir & 0x1) << 3) |
                          ((byte_block & 0x1) << 2) | (t_length & 0x3));

        cdb[3] = (byte)((r.Feature >> 8) & 0xFF);
        cdb[4] = (byte)(r.Feature & 0xFF);
        cdb[5] = (byte)((r.Count >> 8) & 0xFF);
        cdb[6] = (byte)(r.Count & 0xFF);
        var lba = r.GetLba();
        cdb[7] = (byte)((lba >> 24) & 0xFF);
        cdb[8] = (byte)(lba & 0xFF);
        cdb[9] = (byte)((lba >> 32) & 0xFF);
        cdb[10] = (byte)((lba >> 8) & 0xFF);
        cdb[11] = (byte)((lba >> 40) & 0xFF);
        cdb[12] = (byte)((lba >> 16) & 0xFF);
        cdb[13] = r.Device;
        cdb[14] = r.Command;
        return 16;
    }

    /// <summary>
    /// 12-byte SAT form: the 28-bit registers map one to one onto bytes 3 to 9, with no LBA
    /// splitting. Returns 12, which becomes cmd_len.
    /// </summary>
    [SupportedOSPlatform("linux")]
    private static int BuildAtaPt12Cdb(Span<byte> cdb, SatProtocol protocol, byte ck_cond, byte t_dir, byte byte_block, byte t_length, in Winioctl.IDEREGS_28 r)
    {
        cdb.Clear();
        cdb[0] = CyriLio.Platforms.linux.Acs.SCSI_OPCODE_ATA_PT12;
        cdb[1] = (byte)(((byte)protocol & 0x1F) << 1);
        cdb[2] = (byte)(((ck_cond & 0x1) << 5) | ((t_dir & 0x1) << 3) |
                          ((byte_block & 0x1) << 2) | (t_length & 0x3));

        cdb[3] = r.Feature;
        cdb[4] = r.Count;
        cdb[5] = r.LbaLow;
        cdb[6] = r.LbaMid;
        cdb[7] = r.LbaHigh;
        cdb[8] = r.Device;
        cdb[9] = r.Command;
        cdb[11] = 0;
        return 12;
    }

    /// <summary>
    /// Masks bit 7, so both 0x72/0x73 and 0xF2/0xF3 count as descriptor format.
    /// </summary>
    private static bool IsDescriptorSense(ReadOnlySpan<byte> sense) => ((sense[0] & 0x7F) is 0x72 or 0x73);
    /// <summary>
    /// Limits the walk to what the kernel wrote and what the sense header declares. Example:
    /// sb_len_wr 32 with additional length 14 in byte 7 gives min(32, 22) = 22. An sb_len_wr of 8
    /// or less is returned as it is, without reading byte 7.
    /// </summary>
    private static int SenseDataEffectiveLength(ReadOnlySpan<byte> sense, int sb_len_wr)
    {
        // If descriptor sense, total length is 8 + add_sense_len.
        // But the caller may pass only sb_len_wr bytes from the kernel.
        if (sb_len_wr <= 8) return sb_len_wr;

        int addLen = sense[7];
        int total = 8 + addLen;
        return Math.Min(sb_len_wr, total);
    }

    /// <summary>
    /// Walks type and length descriptors from byte 8. Example: sense[8] = 0x09 and sense[9] = 0x0C
    /// give next = 22; with len 22 that fits, and desc is the 14 bytes from offset 8. A descriptor
    /// that runs past len ends the search with false rather than reading beyond the sense data.
    /// </summary>
    private static bool TryFindAtaReturnDescriptor(ReadOnlySpan<byte> sense, int sb_len_wr, out ReadOnlySpan<byte> desc)
    {
        desc = default;

        if (!IsDescriptorSense(sense)) return false;

        int len = SenseDataEffectiveLength(sense, sb_len_wr);
        if (len < 8 + 2) return false;

        // Start of sense data descriptors
        int offs = 8;

        // Each descriptor: [type][add_len][...]
        while (offs + 2 <= len)
        {
            byte type = sense[offs];
            int add = sense[offs + 1];
            int next = offs + 2 + add;

            if (next > len) return false; // malformed

            if (type == 0x09)
            {
                // Found ATA Return Descriptor: total length = 2 + add
                desc = sense.Slice(offs, 2 + add);
                return true;
            }

            offs = next;
        }

        return false;
    }

    /// <summary>
    /// Closes and drops both cached handles only when called from Dispose; the finalizer path just
    /// sets disposedValue. The DeviceHandle getter does not check disposedValue, so using the
    /// object after Dispose opens a new handle.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
        if (!disposedValue)
        {
            if (disposing)
            {
                _deviceHandle?.Close();
                _deviceHandle?.Dispose();
                _deviceHandle = null;
                _scsiDeviceHandle?.Close();
                _scsiDeviceHandle?.Dispose();
                _scsiDeviceHandle = null;
            }

            disposedValue = true;
        }
    }

    ~PassThrough()
    {
        Dispose(disposing: false);
    }

    public void Dispose()
    {
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Guards Dispose(bool), so a second call does nothing.
    /// </summary>
    private bool disposedValue;
}
