/*
 * Checks that the service answers by sending a GET to the v1 Status Check endpoint. It waits for
 * an empty response under a ten-second cancellation token.
 */
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using System;
using System.Net.Http;
using System.Threading;
using static TeldeTo.Cloud.ClientLibrary.Service.Api.Base.HttpApiBase;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    public class Status : HttpApiBase
    {
        protected override Uri BaseUri => new Uri("https://" + Naming.Host + "/Api/v1/Status");

        /// <summary>
        /// Passes null to the base constructor, as Security does, and derives from HttpApiBase
        /// rather than the token-based base.
        /// </summary>
        public Status() : base(null)
        {
        }

        public void Check()
        {
            RequestBlock(HttpMethod.Get, GetFullUrl("/Check"),
                (request) =>
                {
                    using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(10)))
                    {
                        GetBlankResponse(request, null, cts.Token);
                    }
                }, NotFoundBehavior.ThrowException);
        }
    }
}
