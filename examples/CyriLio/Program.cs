// Prints what CyriLio reads of a block device or a disk image:
//   dotnet run --project examples/CyriLio -- /dev/sda
//   dotnet run --project examples/CyriLio -- disk.img
// blkid probes the device (an image file is attached read-only to a loop device first, which
// needs root); for a disk, IDENTIFY and SMART are read through ATA pass-through, and for an
// NVMe disk its identify data and health log.
using System.Diagnostics;
using CyriLio;
using CyriLio.Acs;
using CyriLio.Info.Acs;
using CyriLio.Info.Acs.Smart;
using CyriLio.Info.Nvme;
using CyriLio.Platforms.universal.Helpers;
using Blkid = CyriLio.Platforms.linux.Helpers.Blkid;

if (args.Length != 1 || !OperatingSystem.IsLinux())
{
    Console.Error.WriteLine("Usage (Linux): CyriLio.Example <block device or image file>");
    return 2;
}

var path = args[0];
string? loopDevice = null;
// A regular file outside /dev is treated as a disk image; a path under /dev, or one that is not an
// existing file, is passed on unchanged as the device to read.
if (File.Exists(path) && !path.StartsWith("/dev/"))
{
    // -f takes the first free loop device, --show prints its path and -r attaches read-only; Run
    // returns that printed path, or null when losetup exits nonzero.
    loopDevice = Run("losetup", "-f", "--show", "-r", path);
    if (loopDevice is null)
    {
        Console.Error.WriteLine($"Cannot attach {path} to a loop device (root and loop devices are needed).");
        return 1;
    }
    Console.WriteLine($"{path} attached read-only as {loopDevice}");
}

try
{
    var device = loopDevice ?? path;
    PrintProbe(device);
    // IDENTIFY and SMART are read only for a device given directly; an attached image is only
    // probed, since its loop device has no disk behind it to answer them.
    if (loopDevice is null)
        PrintIdentifyAndSmart(device);
    return 0;
}
catch (Exception e)
{
    Console.Error.WriteLine($"Error: {e.Message}");
    return 1;
}
finally
{
    // The image is detached in finally, so a thrown probe or read still releases the loop device;
    // the detach result is ignored.
    if (loopDevice is not null)
        Run("losetup", "-d", loopDevice);
}

static void PrintProbe(string device)
{
    var probe = Blkid.ProbeDevice(device);
    Console.WriteLine($"blkid: {probe.Size:#,0} bytes in {probe.SectorCount:#,0} sectors");
    if (probe.PartitionTableType is { } table)
        Console.WriteLine($"  partition table {table}, UUID {probe.PartitionTableUUID}");
    if (probe.SuperBlockType is { } type)
        Console.WriteLine($"  filesystem {type}, label {probe.Tags.GetValueOrDefault("LABEL")}, UUID {probe.SuperBlockUUID}");
    foreach (var p in probe.Partitions)
        Console.WriteLine($"  partition {p.PartitionNumber}: offset {p.Offset:#,0}, size {p.Size:#,0}, {p.Type}, label {p.Tags.GetValueOrDefault("LABEL")}, UUID {p.UUID}");
}

static void PrintIdentifyAndSmart(string device)
{
    using var commands = new PassThroughCommands(device);
    // When IDENTIFY gets no answer, a device whose file name starts with "nvme" (for example
    // /dev/nvme0n1) is read through NVMe identify and the health log instead.
    if (!commands.TryIDENTIFY(out var identify))
    {
        Console.WriteLine("IDENTIFY: no answer (not an ATA disk, or no access)");
        if (Path.GetFileName(device).StartsWith("nvme"))
            PrintNvme(device);
        return;
    }
    var info = new IdentifyDeviceInfo(identify);
    Console.WriteLine($"IDENTIFY via {commands.LastSuccessfulPassThroughMethod}: {identify.Model}, serial {identify.SerialNumber}, firmware {identify.Firmware}");
    Console.WriteLine($"  {info.GetMajorVersionText()}, {info.Size:#,0} bytes, sectors {info.SectorSize}/{info.PhysicalSectorSize}, SMART {(info.IsSmartEnabled ? "on" : "off")}");

    // Thresholds are read only after the attributes succeed; both tables are needed because each
    // attribute is paired with its threshold.
    if (commands.TrySMARTAttributes(out Smart.SMART_ATTRIBUTE_DATA attributes)
        && commands.TrySMARTThresholds(out Smart.SMART_THRESHOLD_DATA thresholds))
    {
        foreach (var pair in new SmartAttributeThresholdData(attributes, thresholds).AttributeThresholdPairs)
        {
            var a = pair.Attribute;
            // A pair past its threshold is flagged as such even if it also has a warning;
            // HasWarning is awaited synchronously through Result.
            var flag = pair.IsPastThreshold() ? " PAST THRESHOLD" : a.HasWarning().Result ? " warning" : "";
            // Columns: attribute ID, name padded to 40, current value, Minimum, the threshold
            // value, then the readable raw value and any flag.
            Console.WriteLine($"  {a.Native.ID,3} {a.Name,-40} {a.Native.Value,3} {a.Native.Minimum,3} {pair.Threshold.Native.Value,3}  {a.GetRawHumanText()}{flag}");
        }
    }
    else
    {
        Console.WriteLine("SMART: no answer");
    }
}

static void PrintNvme(string device)
{
    var controller = new ControllerIdentifyInfo(NVMe.GetIdentifyController(device).ToArray());
    Console.WriteLine($"NVMe: {controller.ModelNumber}, serial {controller.SerialNumber}, firmware {controller.FirmwareRevision}");
    var health = new LogHealthInfo(NVMe.GetLog(device, NVMe.NVME_LOG_PAGE.HEALTH_INFO).ToArray());
    Console.WriteLine($"  {health.CompositeTemperature} K, {health.PercentageUsed}% used, spare {health.AvailableSpare}%, {health.PowerOnHours} hours on, warnings {health.CriticalWarnings}");
}

static string? Run(string file, params string[] arguments)
{
    var psi = new ProcessStartInfo(file) { RedirectStandardOutput = true, RedirectStandardError = true };
    foreach (var a in arguments) psi.ArgumentList.Add(a);
    using var process = Process.Start(psi)!;
    // Stdout is read to its end before WaitForExit, and the trailing newline is trimmed so
    // losetup's printed path can be used directly as the device.
    var output = process.StandardOutput.ReadToEnd().Trim();
    process.WaitForExit();
    return process.ExitCode == 0 ? output : null;
}
