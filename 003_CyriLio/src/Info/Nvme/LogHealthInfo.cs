using System.Diagnostics;
using System.Numerics;

namespace CyriLio.Info.Nvme;

/// <see href="https://nvmexpress.org/wp-content/uploads/NVM-Express-Management-Interface-1.0-Ratified-TPs-20181212.zip">NVM Express Management Interface Specification Revision 1.0</see>
/// <see href="https://nvmexpress.org/wp-content/uploads/NVM-Express-1_3d-2019.10.08-Ratified.pdf">NVM Express Base Specification Revision 1.3d</see>
[DebuggerDisplay("={ToString()}")]
public class LogHealthInfo : BinaryDataInfo
{
    /// <summary>
    /// The log page must hold at least this many bytes; every offset read below lies inside it, the
    /// last read ending at byte 231.
    /// </summary>
    public static int MinimumDataSize => 512;

    [Flags]
    public enum CriticalWarningsEnum : byte
    {
        SpareCapacityBelowThreshold = 0x01,
        TemperatureAboveOverTemperatureThreshold = 0x02,
        NvmSubsystemReliabilityDegraded = 0x04,
        MediaInReadOnlyMode = 0x08,
        VolatileMemoryBackupFailed = 0x10
    }

    public CriticalWarningsEnum CriticalWarnings => (CriticalWarningsEnum)Data[0];

    /// <summary>
    /// Temperature in Kelvin
    /// </summary>
    public ushort CompositeTemperature
    {
        get
        {
            // A reading above 1273 is reported as 0, the same value as "not reported", so callers
            // cannot tell the two apart.
            var temp = ToUInt16(1);
            //value of 0h indicating that no temperature is reported
            //Values greater than 1273 indicate a temperature measurement error
            if (temp > 1273) return 0;
            return temp;
        }
    }

    public byte AvailableSpare => Data[3];

    public byte AvailableSpareThreshold => Data[4];

    public byte PercentageUsed => Data[5];

    /// <summary>
    /// Each data unit counts 1000 blocks of 512 bytes, so a raw value of 2 gives 1,024,000 bytes.
    /// </summary>
    public BigInteger DataUnitsRead => ToBigInteger(32, 47) * 1000 * 512;

    public BigInteger DataUnitsWritten => ToBigInteger(48, 63) * 1000 * 512;

    public BigInteger HostReadCommands => ToBigInteger(64, 79);

    public BigInteger HostWriteCommands => ToBigInteger(80, 95);

    /// <summary>
    /// Number of minutes controller is busy with I/O commands
    /// </summary>
    public BigInteger ControllerBusyTimeMinutes => ToBigInteger(96, 111);

    public TimeSpan ControllerBusyTime
    {
        get
        {
            // A counter too large for double becomes infinity, and FromMinutes would throw on it,
            // so that case maps to MaxValue first.
            var minutes = (double)ControllerBusyTimeMinutes;
            if (double.IsInfinity(minutes))
            {
                return TimeSpan.MaxValue;
            }
            try
            {
                // Finite values above TimeSpan's range still throw OverflowException, which is
                // also mapped to MaxValue.
                return TimeSpan.FromMinutes(minutes);
            }
            catch (OverflowException)
            {
                return TimeSpan.MaxValue;
            }
        }
    }

    public BigInteger PowerCycles => ToBigInteger(112, 127);

    public BigInteger PowerOnHours => ToBigInteger(128, 143);

    public TimeSpan PowerOnTime
    {
        get
        {
            // Same guard as ControllerBusyTime: infinity and out-of-range hour counts both yield
            // MaxValue instead of throwing.
            var hours = (double)PowerOnHours;
            if (double.IsInfinity(hours))
            {
                return TimeSpan.MaxValue;
            }
            try
            {
                return TimeSpan.FromHours(hours);
            }
            catch (OverflowException)
            {
                return TimeSpan.MaxValue;
            }
        }
    }

    public BigInteger UnsafeShutdowns => ToBigInteger(144, 159);

    public BigInteger MediaAndDataIntegrityErrors => ToBigInteger(160, 175);

    public BigInteger NumberOfErrorInformationLogEntries => ToBigInteger(176, 191);

    /// <summary>
    /// Amount of time for Composite Temperature is greater than or equal
    /// to the Warning Composite Temperature Threshold 
    /// </summary>
    public TimeSpan WarningCompositeTemperatureMinutes => TimeSpan.FromMinutes(ToUInt32(192));

    /// <summary>
    /// Amount of time for Composite Temperature is greater than or equal
    /// to the Critical Composite Temperature Threshold 
    /// </summary>
    public TimeSpan CriticalCompositeTemperatureMinutes => TimeSpan.FromMinutes(ToUInt32(196));

    /// <summary>
    /// Eight two-byte sensor slots from byte 200 to 215; a zero slot is skipped, so the sequence
    /// may be shorter than eight and does not keep slot positions.
    /// </summary>
    public IEnumerable<ushort> TemperatureSensors
    {
        get
        {
            for (var i = 0; i < 8; i++)
            {
                var temp = ToUInt16(200 + (i * 2));
                if (temp == 0) continue;
                yield return temp;
            }
        }
    }

    public uint ThermalManagementTemperature1TransitionCount => ToUInt32(216);

    public uint ThermalManagementTemperature2TransitionCount => ToUInt32(220);

    public TimeSpan TotalTimeForThermalManagementTemperature1 => TimeSpan.FromSeconds(ToUInt32(224));

    public TimeSpan TotalTimeForThermalManagementTemperature2 => TimeSpan.FromSeconds(ToUInt32(228));

    //Reserved

    public LogHealthInfo(byte[] data) : base(data)
    {
        if (data.Length < MinimumDataSize) throw new ArgumentException($"Not enough data to parse NVMe health information.", nameof(data));
    }

    public override string ToString()
    {
        return $"{CompositeTemperature} ˚K (Power on: {PowerOnTime}, Used: {PercentageUsed} %)";
    }
}
