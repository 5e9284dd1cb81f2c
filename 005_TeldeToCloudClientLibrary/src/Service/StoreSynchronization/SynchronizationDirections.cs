namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// Synchronization directions.
	/// </summary>
	public enum SynchronizationDirections
	{
		/// <summary>
		/// Store is two-way synchronized.
		/// </summary>
		TwoWay,

		/// <summary>
		/// Store is one-way synchronized, local to cloud; one way synchronizing from local to cloud.
		/// </summary>
		OneWayToCloud,
	}
}
