/*
 * Outcomes of a store set operation; Saved is the zero default.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store
{
	internal enum SetResults
	{
		Saved,
		BetterAvailable,
		NoLongerExists,
		NoStorable,
		ReadOnly,
	}
}
