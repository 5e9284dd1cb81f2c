/*
 * Adds to StoreSynchronizationService a private flags enum of options for how changes are tracked.
 */
using BelviRo;
using BelviRo.Disposable;
using BelviRo.OmniStore.Accessors;
using Serilog.Context;
using TeldeTo.Cloud.ClientLibrary;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.App;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.AppState;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.DeviceIds;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;

public partial class StoreSynchronizationService : IDisposableSafe, IDisposable
{
	/// <summary>
	/// Flags allows bitwise combination; because None is zero, testing None for NoThrottling gives
	/// false.
	/// </summary>
	[Flags]
	private enum ChangeTrackingOptions
	{
		None = 0,
		NoThrottling = 1
	}
}
