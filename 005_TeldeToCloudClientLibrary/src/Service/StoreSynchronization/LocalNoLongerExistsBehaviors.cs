using BelviRo.OmniStore;
using System.Linq;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// Local no longer exists behaviors.
	/// </summary>
	public enum LocalNoLongerExistsBehaviors
	{
		/// <summary>
		/// Removes the child from the cloud, if there is an active connection.
		/// </summary>
		RemoveFromCloud,

		/// <summary>
		/// Keep the child in the cloud.
		/// Preserve the cloud settings, and allow the app to restore those settings to local, whenever the local child is instantiated again.
		/// </summary>
		KeepInCloud,
	}
}
