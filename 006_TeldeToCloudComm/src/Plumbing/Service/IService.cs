/*
 * Hosted service contract that adds callbacks for start failure and start completion.
 */
#nullable enable

using Microsoft.Extensions.Hosting;

namespace TeldeTo.Cloud.Comm.Plumbing.Service;

public interface IService : IHostedService
{
    void ServiceStartFailed(Exception ex);
    void ServiceStartComplete();
}
