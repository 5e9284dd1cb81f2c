/*
 * Reports which notification channels the cloud service has enabled, caching the API result for
 * five minutes. All of GetEnabled runs under one lock, so concurrent callers share a single fetch.
 * The four Is...Enabled properties all go through that call.
 */
using BelviRo.OmniStore.Accessors;

namespace TeldeTo.Cloud.ClientLibrary.Service;

public class NotificationsService
{
    private Api.Info.Notifications.GetEnabledResultInfo _enabledResult;
    private SingleItem<Comm.Info.ConnectInfo> _connectInfo = new(Main.Store, lockResource: false);
    private object _lock = new();
    private static readonly TimeSpan EnabledUpdateThrottle = TimeSpan.FromMinutes(5);
    private DateTime _enabledResultLastUpdate = DateTime.MinValue;
    private static Serilog.ILogger _trace = Serilog.Log.ForContext<NotificationsService>();

    internal NotificationsService()
    {
    }

    public Api.Info.Notifications.GetEnabledResultInfo GetEnabled(bool force = false)
    {
        lock (_lock)
        {
            // Only an explicit false skips the fetch. A missing connect item gives null, which is
            // not false, so the API is still tried.
            if (_connectInfo.Item?.IsConnected == false)
                return Api.Info.Notifications.GetEnabledResultInfo.Default;

            var now = DateTime.UtcNow;
            // A result fetched 3 minutes ago is returned, while one fetched 6 minutes ago is
            // refetched. The first time check rejects a timestamp in the future.
            if (_enabledResult != null && !force && _enabledResultLastUpdate < now && (now - _enabledResultLastUpdate < EnabledUpdateThrottle))
                return _enabledResult;

            try
            {
                var notificationsApi = new Api.Notifications();
                _enabledResult = notificationsApi.GetEnabled();
                _enabledResultLastUpdate = DateTime.UtcNow;
                return _enabledResult;
            }
            catch (Exception ex)
            {
                _trace.Warning(ex, "Error querying GetEnabled.");
                // The cache is left untouched on failure, so the next call tries again.
                return Api.Info.Notifications.GetEnabledResultInfo.Default;
            }
        }
    }

    public bool IsSmsEnabled => GetEnabled().SmsEnabled;
    public bool IsEmailEnabled => GetEnabled().EmailEnabled;
    public bool IsTwitterEnabled => GetEnabled().TwitterEnabled;
    public bool IsPushoverEnabled => GetEnabled().PushoverEnabled;
}
