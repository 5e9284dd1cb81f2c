/*
 * Attribute form of a synchronization rule, carrying the settings of ISynchronizationRule. Each
 * nullable throttle has a Text twin that reads and writes it as a string, because attribute
 * arguments cannot be TimeSpan values.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

public class CloudSynchronizationRuleAttribute : Attribute, ISynchronizationRule
{
	/// <summary>
	/// Returns a new instance on every read, so changing one Default never affects another.
	/// </summary>
	internal static CloudSynchronizationRuleAttribute Default => new CloudSynchronizationRuleAttribute();

	public SynchronizationTypes SynchronizationType { get; set; }

	public SynchronizationConflictResolutions ConflictResolution { get; set; }

	public SynchronizationDirections SynchronizationDirection { get; set; }

	public CloudNoLongerExistsBehaviors CloudNoLongerExistsBehavior { get; set; }

	public LocalNoLongerExistsBehaviors LocalNoLongerExistsBehavior { get; set; }

	public bool SynchronizeChangesOnlyWhenSeenOnWeb { get; set; }

	public TimeSpan? ChangeThrottle { get; set; }

	public string ChangeThrottleText
	{
		get
		{
			// An unset throttle reads back as "00:00:00", which cannot be told apart from a zero
			// throttle.
			return ChangeThrottle.GetValueOrDefault().ToString();
		}
		set
		{
			// Parsing uses the invariant culture, so "00:05:00" sets five minutes; a malformed
			// string throws FormatException and leaves the throttle unchanged.
			ChangeThrottle = TimeSpan.Parse(value, (IFormatProvider?)global::System.Globalization.CultureInfo.InvariantCulture);
		}
	}

	public TimeSpan? ChangeThrottleWhenSeenOnWeb { get; set; }

	public string ChangeThrottleWhenSeenOnWebText
	{
		get
		{
			return ChangeThrottleWhenSeenOnWeb.GetValueOrDefault().ToString();
		}
		set
		{
			ChangeThrottleWhenSeenOnWeb = TimeSpan.Parse(value, (IFormatProvider?)global::System.Globalization.CultureInfo.InvariantCulture);
		}
	}

	public TimeSpan? ChangeThrottleFree { get; set; }

	public string ChangeThrottleFreeText
	{
		get
		{
			return ChangeThrottleFree.GetValueOrDefault().ToString();
		}
		set
		{
			ChangeThrottleFree = TimeSpan.Parse(value, (IFormatProvider?)global::System.Globalization.CultureInfo.InvariantCulture);
		}
	}
}
