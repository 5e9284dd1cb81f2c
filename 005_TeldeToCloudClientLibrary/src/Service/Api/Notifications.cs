/*
 * Fetches the notification settings with a GET to the v3 Notifications GetEnabled endpoint. It
 * reads the JSON reply and passes a ten-second cancellation token to that read.
 */
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using System;
using System.Net.Http;
using System.Threading;
using static TeldeTo.Cloud.ClientLibrary.Service.Api.Base.HttpApiBase;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    class Notifications : TokenHttpApiBase
    {
        protected override Uri BaseUri => new Uri("https://" + Naming.Host + "/Api/v3/Notifications");

        public Info.Notifications.GetEnabledResultInfo GetEnabled()
        {
            return RequestBlock<Info.Notifications.GetEnabledResultInfo>(HttpMethod.Get, GetFullUrl("/GetEnabled"),
                (request) =>
                {
                    // The result is returned from inside the using block, so the token source is
                    // disposed only after GetJsonResponse has finished.
                    using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(10)))
                    {
                        return GetJsonResponse<Info.Notifications.GetEnabledResultInfo>(request, null, cts.Token);
                    }
                }, NotFoundBehavior.ThrowException);
        }
    }
}
