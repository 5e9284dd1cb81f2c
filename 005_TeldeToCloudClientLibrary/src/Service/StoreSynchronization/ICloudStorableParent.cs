using System;
using BelviRo.OmniStore;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// Interface for cloud storable parent.
	/// </summary>
	public interface ICloudStorableParent : IStorable, ICloneable
	{
		/// <summary>
		/// Gets the cloud persistent key.
		/// </summary>
		/// <returns></returns>
		public string GetCloudPersistentKey();
	}
}
