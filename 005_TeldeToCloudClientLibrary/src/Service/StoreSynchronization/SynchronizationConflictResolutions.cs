namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization
{
	/// <summary>
	/// Synchronization conflict resolutions.
	/// </summary>
	public enum SynchronizationConflictResolutions
	{
		/// <summary>
		/// <para>The cloud import value will be assigned to the child value for each of the synchronized properties.</para>
		/// <para>This is the default option, and it allows the settings to sync to a cloud account from multiple computers. Typical applications include: selecting what date format to show in the UI, showing or hiding the splash screen, etc.</para>
		/// </summary>
		CloudWins,

		/// <summary>
		/// <para>The local store's value will always continue to be used, and the cloud's import will not be adopted into the child.</para>
		/// <para>This option allows users to manage different configurations depending on which computer they are on, while still having the ability to manage all of the configurations over the cloud in one place. Typical applications include: HTTP proxy servers that are different depending on what is the local network, directory paths that are are different depending on the local computer's directories, and enabling or disabling features, like an overlay, every time the computer starts up.</para>
		/// </summary>
		LocalWins,
	}
}
