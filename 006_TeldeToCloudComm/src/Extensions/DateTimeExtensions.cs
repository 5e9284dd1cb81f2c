using System.Globalization;

using NodaTime;

namespace TeldeTo.Cloud.Comm.Extensions;

public static class DateTimeExtensions
{
    /// <summary>
    /// Returns the local time string followed by the name of the system time zone in effect at that time.
    /// </summary>
    public static string ToLocalStringWithTzUtc(
        this DateTime dateTime,
        string? format = null)
    {
        // If Kind is Unspecified, we will by this method assume we got a UTC time not knowing it
        if (dateTime.Kind == DateTimeKind.Unspecified)
        {
            // An Unspecified value is taken to be UTC, so a local time passed without a Kind is
            // shifted again by the local offset.
            dateTime = DateTime.SpecifyKind(dateTime, DateTimeKind.Utc);
        }

        var local = dateTime.ToLocalTime();

        // normal local timestamp
        var localStr = local.ToString(format, CultureInfo.CurrentCulture);

        // find zone name
        try
        {
            // convert to Instant (timezone-agnostic)
            var instant = Instant.FromDateTimeUtc(dateTime.ToUniversalTime());
            // The NodaTime system default zone is used only for the name; the printed time still
            // comes from the BCL conversion above.
            var tz = DateTimeZoneProviders.Tzdb.GetSystemDefault();

            // get interval at that instant
            var zoneInterval = tz.GetZoneInterval(instant);
            // The interval name is the one in effect at that instant, so a winter date shows the
            // standard-time name even when read in summer.
            var tzName = zoneInterval.Name;

            return $"{localStr} {tzName}";
        }
        catch
        {
            // fallback to the system time zone name
            var zoneAbbr = TimeZoneInfo.Local.IsDaylightSavingTime(local)
                ? TimeZoneInfo.Local.DaylightName
                : TimeZoneInfo.Local.StandardName;

            // When the NodaTime lookup throws, the BCL display names are used, which can be long
            // names rather than abbreviations.
            return $"{localStr} {zoneAbbr}";
        }
    }
}
