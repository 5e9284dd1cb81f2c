/*
 * Checks that the critical-warning byte of an NVMe health log marks the matching health attributes
 * as critical and leaves the others healthy. Health builds a 512-byte log with the warning bits in
 * byte 0 and a Kelvin temperature in bytes 1–2, as GetAttributes reads them.
 */
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;
using static TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth.NvmeHealthInfoExtensions;

namespace TeldeToCloud.Tests.CommTests;

public class NvmeHealthTests
{
    static NvmeHealthInfo Health(byte criticalWarnings, ushort kelvin)
    {
        var log = new byte[512];
        log[0] = criticalWarnings;
        BitConverter.GetBytes(kelvin).CopyTo(log, 1);
        return new NvmeHealthInfo { PersistentKeyValue = "nvme0", Data = log };
    }

    [Fact]
    public void Critical_warning_bits_mark_their_attributes()
    {
        // Bit 0: spare capacity below threshold; bit 3: media placed in read-only mode.
        var attributes = Health(0x09, 310).GetAttributes(Store.Create(true, false)).Take(4).ToDictionary(a => a.Key, a => a.HealthCondition);

        Assert.Equal(NvmeAttribute.HealthConditions.Critical, attributes["SpareCapacity"]);
        Assert.Equal(NvmeAttribute.HealthConditions.Healthy, attributes["InternalMediaErrors"]);
        Assert.Equal(NvmeAttribute.HealthConditions.Critical, attributes["ReadOnlyMode"]);
        Assert.Equal(NvmeAttribute.HealthConditions.Healthy, attributes["VolatileBackupFailed"]);
    }
}
