using BelviRo.OmniStore;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// Enumerates the possible behaviors when the customer store changes
	/// and the synchronized child no longer exists.
	/// </summary>
	public enum CloudNoLongerExistsBehaviors
	{
		/// <summary>
		/// Keep the local child (discard changes).
		/// </summary>
		KeepLocal,

		/// <summary>
		/// Replace the local child with the default.
		/// </summary>
		ReplaceLocalWithDefault,

		/// <summary>
		/// Remove the local child.
		/// </summary>
		RemoveLocal,
	}

	/// <summary>
	/// Interface for synchronizable cloud storables.
	/// </summary>
	public interface ICloudStorable : ICloudStorableParent, IStorable, ICloneable
	{
		/// <summary>
		/// Gets or sets a change Id for the store.
		/// A change Id is required for consistent persistent key generation when the user changes a parent store's persistent key via
		/// the cloud, otherwise, some children's keys may be derived from the cloud's persistent key, while others will be derived from
		/// the device's persistent key, resulting in a mix.
		/// </summary>
		public Guid ChangeId { get; set; }

		/// <summary>
		/// Gets the local parent persistent key from the cloud persistent key.
		/// </summary>
		/// <param name="cloudPersistentKey"></param>
		/// <returns></returns>
		string GetParentLocalPersistentKeyFromCloudPersistentKey(string cloudPersistentKey);
	}

	/// <summary>
	/// Cloud storable actions.
	/// </summary>
	public interface ICloudStorableActions
	{
		/// <summary>
		/// Occurs when the object was deserialized from a cloud document.
		/// </summary>
		void OnDeserialized();
	}
}
