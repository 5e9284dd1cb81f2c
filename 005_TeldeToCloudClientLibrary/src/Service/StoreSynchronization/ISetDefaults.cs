using BelviRo.OmniStore;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// An interface that provides a set defaults method, to support the <seealso cref="CloudNoLongerExistsBehaviors"/> enum value of ReplaceLocalWithDefault.
	/// </summary>
	public interface ISetDefaults : ICloudStorable
	{
		/// <summary>
		/// Sets the defaults (<seealso cref="CloudNoLongerExistsBehaviors"/> enum value of <code>ReplaceLocalWithDefault</code>).
		/// </summary>
		/// <param name="store">Store.</param>
		void SetDefaults(Store store);
	}
}
