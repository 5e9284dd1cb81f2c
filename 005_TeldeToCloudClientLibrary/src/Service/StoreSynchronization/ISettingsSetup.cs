using System;
using BelviRo.OmniStore;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// Settings setup.
	/// </summary>
	public interface ISettingsSetup
	{
		/// <summary>
		/// Adds the specified type to the synchronizing store as a single instance type, meaning the type can have only one entry inside the store at any given time.
		/// A typical use of single instance types are global settings, like preferred release updates track, log level and so fort.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="conflictResolutions">Optional conflict resolutions, the default is the global conflict resolution.</param>
		/// <returns></returns>
		ISettingsSetup AddSingle<T>(SynchronizationConflictResolutions? conflictResolutions = null);

		/// <summary>
		/// Adds the specified type to the synchronizing store as multiple entry type, meaning the type can have multiple entries inside the store.
		/// </summary>
		/// <typeparam name="T">Type to synchronize.</typeparam>
		/// <param name="conflictResolutions">Optional conflict resolutions, the default is the global conflict resolution.</param>
		/// <returns></returns>
		ISettingsSetup AddMultiple<T>(SynchronizationConflictResolutions? conflictResolutions = null);

		/// <summary>
		/// Adds the specified synchronization rule.
		/// </summary>
		/// <param name="rule">Rule.</param>
		/// <returns></returns>
		ISettingsSetup Add(SynchronizationRule rule);

		/// <summary>
		/// Adds a temporary type to the list of acceptable types.
		/// As long as there are children of the specified type remaining, synchronization is not set to complete.
		/// </summary>
		/// <param name="temporaryType">Temporary type.</param>
		/// <returns></returns>
		ISettingsSetup AddTemporaryType(Type temporaryType);

		/// <summary>
		/// Invoked to force an update of the specified cloud storable.
		/// Includes the entire parent to child hierarchy, unless there is another storable in the path that is set to single or that has a synchronization conflict resolution set to replace.
		/// </summary>
		/// <param name="cloudStorable"></param>
		void ForceSynchronize(IStorable cloudStorable);

		/// <summary>
		/// Scopes the synchronization manager operations to remove child data from the cloud when the children are removed from the local store.
		/// You can use this in cases where you want the default behavior to be to keep the cloud data, and to selectively remove the cloud data, in specific
		/// cases.
		/// </summary>
		/// <returns></returns>
		IDisposable UsingForceRemoveFromCloud();
	}
}
