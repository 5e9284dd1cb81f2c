namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// Synchronization types.
	/// </summary>
	public enum SynchronizationTypes
	{
		/// <summary>
		/// Automatically allows multiple or single, based on whether or not the parent type has a single child instance.
		/// </summary>
		Auto,

		/// <summary>
		/// Synchronizes multiple instances of the <seealso cref="ICloudStorable"/>, this is most often used when the store object contains a collection inside it.
		/// </summary>
		Multiple,

		/// <summary>
		/// Synchronizes a single instances of the <seealso cref="ICloudStorable"/>, this is most often used for global settings, e.g. release updates preferences.
		/// </summary>
		Single,

		/// <summary>
		/// Don't synchronize.
		/// </summary>
		None,
	}
}
