/*
 * Looks up and updates a device's ID through the cloud's DeviceIds API. Each call builds its
 * request from IDeviceInfo and creates a fresh Api.DeviceIds client. When either call fails with a
 * secure-connection error, the time of that failure is recorded in _lastTimeout under _timeoutLock
 * and the exception is rethrown, so the caller still sees the failure.
 */
using BelviRo;
using BelviRo.OmniStore;
using BelviRo.OmniStore.Accessors;
using Newtonsoft.Json;
using Serilog;
using Serilog.Context;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.DeviceIds;
using System;
using System.Diagnostics;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web;

namespace TeldeTo.Cloud.ClientLibrary.Service.DeviceIds;

public class DeviceIdService
{
	private static Serilog.ILogger _trace = global::Serilog.Log.ForContext<DeviceIdService>();

	private static readonly TimeSpan TimeoutRetryInterval = TimeSpan.FromMinutes(1.0);

	private SingleItem<ConnectInfo> _connectInfo = new SingleItem<ConnectInfo>(Main.Store, false);

	/// <summary>
	/// Null until the first secure-connection failure; each later failure replaces it with a new
	/// stopwatch, so its Elapsed time measures from the latest failure.
	/// </summary>
	private Stopwatch? _lastTimeout;

	private object _timeoutLock = new object();

	public async Task<Guid?> LookupKeyAsync(IDeviceInfo deviceInfo, Guid? newDeviceKeyHint = null, CancellationToken cancellationToken = default(CancellationToken))
	{
		GetReturnInfo ret;
		try
		{
			var info = GetInfo.CreateFrom(deviceInfo);
			info.HintId = newDeviceKeyHint;
			ret = await new Api.DeviceIds().GetAsync(info, cancellationToken);
		}
		catch (HttpRequestException x)
		{
			// Only secure-connection errors are recorded; any other HttpRequestException is
			// rethrown without touching _lastTimeout.
			if (x.HttpRequestError == HttpRequestError.SecureConnectionError)
			{
				TimeoutOccurred("looking up key");
			}
			throw;
		}
		// A null reply returns null, as does a reply whose Id is null, but only the second case is
		// logged.
		if (ret != null)
		{
			_trace.Information<Guid?>("Found Device ID {DeviceKey}", ret.Id);
			return ret.Id;
		}
		return null;
	}

	public async Task<bool> UpdateKeyAsync(IDeviceInfo deviceInfo, Guid deviceKey, CancellationToken cancellationToken = default(CancellationToken))
	{
		UpdateReturnInfo ret;
		try
		{
			var info = Api.Info.DeviceIds.UpdateInfo.CreateFrom(deviceInfo);
			info.Id = deviceKey;
			ret = await new Api.DeviceIds().UpdateAsync(info, cancellationToken);
		}
		catch (HttpRequestException x)
		{
			if (x.HttpRequestError == HttpRequestError.SecureConnectionError)
			{
				TimeoutOccurred("updating key");
			}
			throw;
		}
		// The result is the server's Updated flag exactly as returned.
		return ret.Updated;
	}

	private void TimeoutOccurred(string performingAction)
	{
		// The warning is logged outside the lock and only the stopwatch swap is guarded, so when
		// failures race, the last one to take the lock wins.
		_trace.Warning("Timeout occurred while {PerformingAction}.", new object[1] { performingAction });
		lock (_timeoutLock)
		{
			_lastTimeout = Stopwatch.StartNew();
		}
	}
}
