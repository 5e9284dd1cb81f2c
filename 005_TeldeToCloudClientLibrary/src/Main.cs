/*
 * Holds the library's process-wide state in static members: the backing Store, the records kept in
 * it, and one instance of each service. Initialize must run first. It records the calling assembly
 * and keeps the store. When the store is writable, it makes sure the store holds exactly one
 * InstallationIdInfo, one ConnectInfo and one SecretInfo. It then constructs the services in a
 * fixed order, starting with the token, connect and auto-connect services. Start enables the store
 * synchronization, update and macOS uninstall services, and Stop disposes ten services in the
 * reverse of their construction order.
 */
using BelviRo.OmniStore;
using Serilog;
using Serilog.Context;
using TeldeTo.Cloud.ClientLibrary.Comm;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Service;
using TeldeTo.Cloud.ClientLibrary.Service.DeviceIds;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using System;
using System.Linq;
using System.Net.Http;
using System.Reflection;

namespace TeldeTo.Cloud.ClientLibrary
{
	public class Main
	{
		/// <summary>
		/// Set by Initialize to the assembly whose code called Initialize, not to this library's
		/// own assembly.
		/// </summary>
		internal static Assembly ApplicationAssembly;

		public static Setup Setup { get; set; } = new Setup();

		internal static Service.TokenService TokenService;
		internal static Service.AutoConnectService AutoConnectService;
		internal static Service.ConnectService ConnectService;

		public static StoreSynchronizationService StoreSynchronizationService
		{
			get;
			internal set;
		}
		public static DeviceIdService DeviceIdService
		{
			get;
			internal set;
		}
		public static BitFlockService BitFlockService
		{
			get;
			internal set;
		}
		public static TroubleshootService TroubleshootService
		{
			get;
			internal set;
		}
		internal static UpdateService UpdateService
		{
			get;
			set;
		}
		public static MetricsService MetricsService
		{
			get;
			internal set;
		}
		public static CommandsService CommandsService
		{
			get;
			internal set;
		}
		public static AppStatesService AppStatesService
		{
			get;
			internal set;
		}
		public static NotificationsService NotificationsService
		{
			get;
			internal set;
		}
		internal static UninstallMacOSService UninstallMacOSService { get; set; }
		internal static TestService TestService { get; set; }

		internal static Store Store;
		internal static CommActions CommActions { get; private set; }

		static ILogger _trace = Log.ForContext<Main>();

		public static bool IsLinked
		{
			get
			{
				// The null-conditional makes IsLinked return false before Initialize has set
				// Store, and also when the store holds no ConnectInfo.
				var connectInfo = Store?.GetFirstObject<ConnectInfo>();
				if (connectInfo == null)
					return false;
				return connectInfo.IsConnected;
			}
		}

		public static void Initialize(Store store)
		{
			_trace.Information("Initializing...");

			// GetCallingAssembly resolves to the immediate caller of Initialize, so Initialize
			// should be called directly from the application's code.
			ApplicationAssembly = Assembly.GetCallingAssembly();

			Store = store;

			// A read-only store is used as found, so none of the three records below is created or
			// deduplicated.
			if (Store.IsWritable)
			{
				// The initializer runs only when no InstallationIdInfo exists, so an id already in
				// the store is kept and a fresh Guid is generated just once.
				EnsureSingle<InstallationIdInfo>(true, (iid) => { iid.InstallationId = Guid.NewGuid(); });
				EnsureSingle<ConnectInfo>(true);
				EnsureSingle<SecretInfo>(true);
			}

			CommActions = CommActions.Local;

			_trace.Information("Initializing token service...");
			TokenService = new Service.TokenService();
			_trace.Information("Initializing connect service...");
			ConnectService = new Service.ConnectService();
			_trace.Information("Initializing auto connect service...");
			AutoConnectService = new Service.AutoConnectService();

			_trace.Information("Initializing store synchronization service...");
			StoreSynchronizationService = new Service.StoreSynchronization.StoreSynchronizationService();
			_trace.Information("Initializing device ID service...");
			DeviceIdService = new Service.DeviceIds.DeviceIdService();
			_trace.Information("Initializing BitFlock service...");
			BitFlockService = new Service.BitFlockService();
			_trace.Information("Initializing troubleshoot service...");
			TroubleshootService = new Service.TroubleshootService();
			_trace.Information("Initializing update service...");
			UpdateService = new Service.UpdateService();
			_trace.Information("Initializing metrics service...");
			MetricsService = new Service.MetricsService();
			_trace.Information("Initializing commands service...");
			CommandsService = new Service.CommandsService();
			_trace.Information("Initializing app state service...");
			AppStatesService = new Service.AppStatesService();
			_trace.Information("Initializing notifications service...");
			NotificationsService = new Service.NotificationsService();
			_trace.Information("Initializing uninstall MacOS service...");
			UninstallMacOSService = new Service.UninstallMacOSService();
			TestService = new Service.TestService();

			_trace.Information("Initialization complete.");
		}

		public static void Start()
		{
			_trace.Information("Starting StoreSynchronizationService...");
			StoreSynchronizationService?.Enable(true);

			_trace.Information("Starting UpdateService...");
			UpdateService?.Enable();

			_trace.Information("Starting UninstallMacOSService...");
			// Unlike the two calls above, this one has no null-conditional, so Start needs
			// Initialize to have run.
			UninstallMacOSService.Enable();

			_trace.Information("Start complete.");
		}

		public static void Stop()
		{
			_trace.Information("Stopping...");

			// The null-conditionals let Stop run even if Initialize never ran or stopped partway.
			TestService?.Dispose();
			UninstallMacOSService?.Dispose();
			AppStatesService?.Dispose();
			CommandsService?.Dispose();
			MetricsService?.Dispose();
			UpdateService?.Dispose();
			StoreSynchronizationService?.Dispose();
			AutoConnectService?.Dispose();
			ConnectService?.Dispose();
			TokenService?.Dispose();

			_trace.Information("Stopped");
		}

		/// <summary>
		/// Keeps the first stored object of type T, removes every later one, and creates one when
		/// none exist. For example, three stored ConnectInfo objects leave only the first. Zero
		/// objects yield a new one, which is passed to initializeAction and then added with
		/// AddPersistent or Add depending on isPersistent.
		/// </summary>
		static T EnsureSingle<T>(bool isPersistent = false, Action<T> initializeAction = null) where T : IStorable, new()
		{
			var objs = Store.GetObjects<T>();

			foreach (var obj in objs.Skip(1))
				Store.Remove(obj, true);

			if (!objs.Any())
			{
				var newObj = new T();

				initializeAction?.Invoke(newObj);

				if (isPersistent)
					Store.AddPersistent(newObj);
				else
					Store.Add(newObj);

				return newObj;
			}

			return objs.First();
		}
	}
}
