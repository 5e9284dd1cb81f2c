/*
 * Plain, settable form of a synchronization rule, linked to a Type through ObjectType. The copy
 * constructor and From take the settings of any ISynchronizationRule, such as the attribute, so a
 * rule from either source becomes this one class.
 */
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;

public class SynchronizationRule : ISynchronizationRule
{
	private CloudNoLongerExistsBehaviors _cloudNoLongerExistsBehavior;

	internal static SynchronizationRule Default => new SynchronizationRule();

	public Type ObjectType { get; set; }

	public SynchronizationTypes SynchronizationType { get; set; }

	public SynchronizationConflictResolutions ConflictResolution { get; set; }

	public SynchronizationDirections SynchronizationDirection { get; set; }

	public CloudNoLongerExistsBehaviors CloudNoLongerExistsBehavior
	{
		get
		{
			// One-way-to-cloud rules report KeepLocal whatever was stored; the stored value shows
			// again once the direction changes.
			if (SynchronizationDirection == SynchronizationDirections.OneWayToCloud)
			{
				return CloudNoLongerExistsBehaviors.KeepLocal;
			}
			return _cloudNoLongerExistsBehavior;
		}
		set
		{
			_cloudNoLongerExistsBehavior = value;
		}
	}

	public LocalNoLongerExistsBehaviors LocalNoLongerExistsBehavior { get; set; }

	public bool SynchronizeChangesOnlyWhenSeenOnWeb { get; set; }

	public TimeSpan? ChangeThrottle { get; set; }

	public TimeSpan? ChangeThrottleWhenSeenOnWeb { get; set; }

	public SynchronizationRule()
	{
	}

	public SynchronizationRule(ISynchronizationRule otherRule)
	{
		// ObjectType is not copied and stays null in the new rule.
		ConflictResolution = otherRule.ConflictResolution;
		SynchronizationType = otherRule.SynchronizationType;
		SynchronizationDirection = otherRule.SynchronizationDirection;
		// This reads the source's getter, so copying a one-way-to-cloud SynchronizationRule stores
		// KeepLocal rather than its stored value.
		CloudNoLongerExistsBehavior = otherRule.CloudNoLongerExistsBehavior;
		LocalNoLongerExistsBehavior = otherRule.LocalNoLongerExistsBehavior;
		SynchronizeChangesOnlyWhenSeenOnWeb = otherRule.SynchronizeChangesOnlyWhenSeenOnWeb;
		ChangeThrottle = otherRule.ChangeThrottle;
		ChangeThrottleWhenSeenOnWeb = otherRule.ChangeThrottleWhenSeenOnWeb;
	}

	/// <summary>
	/// Same as the copy constructor, for use where a method reads better.
	/// </summary>
	public static SynchronizationRule From(ISynchronizationRule otherRule)
	{
		return new SynchronizationRule(otherRule);
	}
}
