using BelviRo.OmniStore;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// Synchronization rule for the specified storable type.
	/// </summary>
	public interface ISynchronizationRule
	{
		/// <summary>
		/// Gets or sets the type of the synchronization.
		/// </summary>
		/// <value>The type of the synchronization.</value>
		SynchronizationTypes SynchronizationType { get; set; }

		/// <summary>
		/// Conflict Resolution. This decides what we do when the child setting conflicts when receiving an import.
		/// </summary>
		/// <value>The conflict resolution.</value>
		SynchronizationConflictResolutions ConflictResolution { get; set; }

		/// <summary>
		/// Gets or sets the synchronization direction.
		/// </summary>
		/// <value>The synchronization direction.</value>
		SynchronizationDirections SynchronizationDirection { get; set; }

		/// <summary>
		/// Behavior when the cloud no longer exists (wipeout or disconnect).
		/// </summary>
		/// <value>The cloud no longer exists behavior.</value>
		CloudNoLongerExistsBehaviors CloudNoLongerExistsBehavior { get; set; }

		/// <summary>
		/// Behavior when the local no longer exists.
		/// Keep in cloud: preserve the cloud store and allows the cloud to restore the settings if the local is reinstated again.
		/// Remove from cloud: removes the child from the cloud.
		/// </summary>
		LocalNoLongerExistsBehaviors LocalNoLongerExistsBehavior { get; set; }

		/// <summary>
		/// If enabled, only updates are synchronized once the web app (or the cloud) has seen the settings; and changes that happen before the settings are first seen by the cloud will only update the local.
		/// This is most often used for settings that can loop (software updates settings and similar) to prevent unexpected updates or no updates as a result of a loop.
		/// </summary>
		bool SynchronizeChangesOnlyWhenSeenOnWeb { get; set; }

		/// <summary>
		/// Sets the change throttle.
		/// </summary>
		/// <value>The change throttle.</value>
		System.TimeSpan? ChangeThrottle { get; set; }

		/// <summary>
		/// Sets the change throttle, for when the cloud store has already been seen.
		/// </summary>
		/// <value>The change throttle when settings seen on web.</value>
		System.TimeSpan? ChangeThrottleWhenSeenOnWeb { get; set; }
	}
}
