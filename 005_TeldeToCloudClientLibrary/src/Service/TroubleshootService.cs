/*
 * Asks the troubleshoot API for an upload location for a diagnostic report, wrapping the call
 * through the task factory extension so it can be awaited. A timeout is logged, its moment is
 * recorded under a lock, and it is rethrown as a new TimeoutException that names the action.
 */
using BelviRo.OmniStore.Accessors;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Troubleshoot;
using System.Diagnostics;

namespace TeldeTo.Cloud.ClientLibrary.Service;

public class TroubleshootService
{
    private SingleItem<Comm.Info.ConnectInfo> _connectInfo = new(Main.Store, lockResource: false);
    private Stopwatch _lastTimeout;
    private object _timeoutLock = new();
    private static Serilog.ILogger _trace = Serilog.Log.ForContext<TroubleshootService>();
    private static readonly TimeSpan TimeoutRetryInterval = TimeSpan.FromMinutes(1);

    public async Task<(string submissionUrl, string reportId, IDictionary<string, string> customData)> GetSubmissionUrlAsync(string id, string name, CancellationToken cancellationToken = default)
    {
        var api = new Api.Troubleshoot();
        GetSubmissionUrlReturnInfo ret = null;
        try
        {
            ret = await Task.Factory.FromParallelAsync(() =>
                api.GetSubmissionUrl(
                    new GetSubmissionUrlInfo { Id = id, Name = name },
                    cancellationToken
                )
            );
        }
        catch (TimeoutException ex)
        {
            // TimeoutOccurred always throws, so ret is never read as null after this branch. Other
            // exceptions propagate unchanged.
            TimeoutOccurred("fetching troubleshooting submission url", ex);
        }

        return (ret.Url, ret.Id, ret.Fields);
    }

    private void TimeoutOccurred(string performingAction, Exception ex)
    {
        _trace.Warning("Timeout occurred while {PerformingAction}.", performingAction);

        // Restarts the stopwatch, so it measures time since the most recent timeout.
        lock (_timeoutLock)
            _lastTimeout = Stopwatch.StartNew();

        throw new TimeoutException("A timeout occurred while " + performingAction + ".", ex);
    }
}
