/*
 * Posts a batch of metrics as JSON to the v3 Metrics ReportBatch endpoint and waits for an empty
 * response under a ten-second cancellation token.
 */
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info;
using System;
using System.Threading;
using System.Net.Http;
using static TeldeTo.Cloud.ClientLibrary.Service.Api.Base.HttpApiBase;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    class Metrics : TokenHttpApiBase
    {
        protected override Uri BaseUri => new Uri("https://" + Naming.Host + "/Api/v3/Metrics");

        public void ReportBatch(Info.Metrics.ReportBatchInfo info)
        {
            RequestBlock(HttpMethod.Post, GetFullUrl("/ReportBatch"),
                (request) =>
                {
                    SendJson(request, info);

                    // The token source is disposed as soon as GetBlankResponse returns, so its ten
                    // seconds cover only this one response read and not the JSON send above it.
                    using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(10)))
                    {
                        GetBlankResponse(request, null, cts.Token);
                    }
                }, NotFoundBehavior.ThrowException);
        }
    }
}
