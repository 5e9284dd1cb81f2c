/*
 * Works out whether the machine is running on a UPS, an internal battery or external power by
 * reading the kernel's power supply entries under /sys/class/power_supply. Each subdirectory
 * becomes a SupplyInfo holding its type, online, status, present and scope values, and entries
 * without a type are left out. The list is then checked in a fixed order: a discharging UPS, then
 * a discharging internal battery, then any online AC-like source or UPS. All file reads are
 * best-effort, so a missing, unreadable or unparseable attribute becomes null rather than an
 * error.
 */
using Serilog;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.linux.Helpers;

[SupportedOSPlatform("linux")]
public static class Power
{
    private static readonly ILogger _logger = Log.ForContext(typeof(Power));

    /// <summary>
    /// Snapshot of one supply directory; Online and Present are null when the attribute file is
    /// missing, unreadable, or not a plain number or 0/1.
    /// </summary>
    private sealed class SupplyInfo
    {
        public SupplyInfo(string name, string type, int? online, string status, bool? present, string scope)
        {
            Name    = name;
            Type    = type;
            Online  = online;
            Status  = status;
            Present = present;
            Scope   = scope;
        }

        public string Name    { get; }
        public string Type    { get; }
        public int?   Online  { get; }
        public string Status  { get; }
        public bool?  Present { get; }
        public string? Scope  { get; }
    }

    public enum PowerSourceTypes
    {
        Unknown = 0,
        AC      = 1,
        Battery = 2,
        UPS     = 3,
    }

    /// <summary>
    /// Returns Unknown when the sysfs directory does not exist, when no entry has a type, or when
    /// nothing is discharging and no source reports online.
    /// </summary>
    public static PowerSourceTypes GetPowerSourceType()
    {
        const string basePath = "/sys/class/power_supply";
        if (!Directory.Exists(basePath))
        {
            _logger.Debug("Power supply information not found at {Path}", basePath);
            return PowerSourceTypes.Unknown;
        }

        // 1) Gather relevant fields for each supply object
        List<SupplyInfo> supplies = [];

        foreach (var dir in Directory.EnumerateDirectories(basePath))
        {
            var name = Path.GetFileName(dir);

            // Read core properties (best-effort)
            var type   = ReadFirstLineSafe(Path.Combine(dir, "type"))?.Trim();

            // Some entries might lack a type; skip those
            if (string.IsNullOrEmpty(type))
            {
                _logger.Debug("Skipping power supply '{Supply}' with missing or empty type", name);
                continue;
            }

            // Any of these may be null, and a null fails the checks below, except Present, where
            // null counts as present.
            var online = ReadIntSafe(Path.Combine(dir, "online")); // 0/1 for AC/UPS
            var status = ReadFirstLineSafe(Path.Combine(dir, "status"))?.Trim(); // "Charging" "Discharging" "Full" "Not charging" "Unknown"
            var present = ReadBool01Safe(Path.Combine(dir, "present")); // 0/1 battery present
            var scope   = ReadFirstLineSafe(Path.Combine(dir, "scope"))?.Trim(); // "System" for UPS, "Device" for peripherals

            supplies.Add(new SupplyInfo(name, type, online, status, present, scope));
        }

        if (supplies.Count == 0)
        {
            _logger.Debug("No valid power supplies found in {Path}", basePath);
            return PowerSourceTypes.Unknown;
        }

        // 2) Decide:
        // - Closest to .NET intent: UPS => running on battery
        // - Keep Battery as a fallback only if no UPS is actively discharging

        var upsDischarging =
            supplies.Exists(s => IsUps(s.Type) && IsStatusDischarging(s.Status));

        // A battery counts when its scope is not Device, its present value is 1 or unknown, and
        // its status reads Discharging, so a battery without a present file still qualifies.
        var internalBatDischarging = supplies.Exists(s =>
            IsBattery(s.Type) &&
            !IsDeviceScope(s.Scope) &&          // avoid peripheral batteries (e.g., Wacom)
            (!s.Present.HasValue || s.Present.Value) &&
            IsStatusDischarging(s.Status));

        var anyAcOnline =
            supplies.Exists(s => IsAcLike(s.Type) && IsOnline(s.Online));

        var anyUpsOnline =
            supplies.Exists(s => IsUps(s.Type) && IsOnline(s.Online));

        // Precedence matters here. With a UPS and a laptop battery both Discharging, the result is
        // UPS. With a Mains entry at online=1 and a battery Discharging, the result is Battery,
        // because the AC check comes last.
        if (upsDischarging)
        {
            _logger.Debug("Power source classified as UPS (UPS discharging)");
            return PowerSourceTypes.UPS;
        }

        // Optional: prefer Battery only when no UPS discharging exists.
        // This keeps semantics tighter and matches “running on UPS” intent.
        if (internalBatDischarging)
        {
            _logger.Debug("Power source classified as Battery (internal battery discharging)");
            return PowerSourceTypes.Battery;
        }

        if (anyAcOnline || anyUpsOnline)
        {
            _logger.Debug("Power source classified as AC (external power online)");
            return PowerSourceTypes.AC;
        }

        _logger.Debug("Power source classification unknown");
        return PowerSourceTypes.Unknown;
    }

    // ---------- helpers ----------

    private static bool IsUps(string type)
        => string.Equals(type, "UPS", StringComparison.OrdinalIgnoreCase);

    private static bool IsBattery(string type)
        => string.Equals(type, "Battery", StringComparison.OrdinalIgnoreCase);

    private static bool IsDeviceScope(string? scope)
        => string.Equals(scope, "Device", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Only called with a non-empty type, since typeless entries were skipped earlier, so
    /// StartsWith never sees null; for example, USB_PD matches through the prefix test.
    /// </summary>
    private static bool IsAcLike(string type)
    {
        // "Mains" is the canonical name on many systems; "USB" and "USB_*" can also represent wall-powered chargers.
        return string.Equals(type, "Mains", StringComparison.OrdinalIgnoreCase)
               || string.Equals(type, "USB", StringComparison.OrdinalIgnoreCase)
               || type.StartsWith("USB_", StringComparison.OrdinalIgnoreCase)
               || string.Equals(type, "Wireless", StringComparison.OrdinalIgnoreCase); // e.g., Qi wireless chargers
    }

    /// <summary>
    /// Values 1 and 2 count as online; 0, any other number and null do not.
    /// </summary>
    private static bool IsOnline(int? online)
        => online is 1 or 2;

    private static bool IsStatusDischarging(string? status)
        => status is not null && status.Equals("Discharging", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Returns the first line without its line ending, or null when the file is missing or empty,
    /// or when opening or reading it throws.
    /// </summary>
    private static string? ReadFirstLineSafe(string path)
    {
        try
        {
            if (!File.Exists(path)) return null;
            using var sr = new StreamReader(path);
            return sr.ReadLine();
        }
        catch
        {
            return null;
        }
    }

    private static int? ReadIntSafe(string path)
    {
        var line = ReadFirstLineSafe(path);
        // Whitespace is trimmed before parsing, so " 1 " yields 1, while non-numeric text yields
        // null.
        return int.TryParse(line?.Trim(), out var v) ? v : null;
    }

    private static bool? ReadBool01Safe(string path)
    {
        var line = ReadFirstLineSafe(path);
        // Only exactly 0 or 1 after trimming map to a value; anything else, including a missing
        // file, gives null.
        return line?.Trim() switch
        {
            "0" => false,
            "1" => true,
            _ => null
        };
    }
}
