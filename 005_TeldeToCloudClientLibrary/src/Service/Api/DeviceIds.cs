/*
 * Client for the DeviceIds path of the v4 API, offering a blocking Get, an awaitable GetAsync and
 * UpdateAsync, all POSTing JSON through the request helpers of the token base class. Request and
 * response bodies pass through the JsonEncode and JsonDecode renames of the $type and $values
 * keys, and every call gets a 15-second limit.
 */
using CyriLio.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.DeviceIds;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    class DeviceIds : TokenHttpApiBase
    {
        protected override Uri BaseUri
        {
            get
            {
                return new Uri("https://" + Naming.Host + "/Api/v4/DeviceIds");
            }
        }

        /// <summary>
        /// Unlike GetAsync, the blocking Get takes no caller token and passes ThrowException rather
        /// than ReturnNull for not found.
        /// </summary>
        public GetReturnInfo Get(GetInfo info)
            => RequestBlock(HttpMethod.Post, GetFullUrl("/Get"),
                (request) =>
                {
                    SendJson(request, info, JsonEncode);

                    // The source is disposed only after GetJsonResponse returns, so its 15-second
                    // token stays live for the whole read.
                    using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(15)))
                        return GetJsonResponse<GetReturnInfo>(request, JsonDecode, cts.Token);
                },
                notFoundBehavior: NotFoundBehavior.ThrowException);

        public async Task<GetReturnInfo> GetAsync(GetInfo info, CancellationToken cancellationToken)
            => await RequestBlockAsync(HttpMethod.Post, GetFullUrl("/Get"),
                async (request) =>
                {
                    SendJson(request, info, JsonEncode);
                    return await GetJsonResponseAsync<GetReturnInfo>(request, JsonDecode,
                        cancellationToken: cancellationToken.WithTimeout(TimeSpan.FromSeconds(15)));
                },
                notFoundBehavior: NotFoundBehavior.ReturnNull);

        /// <summary>
        /// Update passes ThrowException for not found, like the blocking Get rather than GetAsync.
        /// </summary>
        public async Task<UpdateReturnInfo> UpdateAsync(UpdateInfo info, CancellationToken cancellationToken)
            => await RequestBlockAsync(HttpMethod.Post, GetFullUrl("/Update"),
                async (request) =>
                {
                    SendJson(request, info, JsonEncode);
                    return await GetJsonResponseAsync<UpdateReturnInfo>(request, JsonDecode,
                        cancellationToken: cancellationToken.WithTimeout(TimeSpan.FromSeconds(15)));
                },
                notFoundBehavior: NotFoundBehavior.ThrowException);

        /// <summary>
        /// "$values": becomes "_$values": going out, and JsonDecode maps it back on the reply.
        /// </summary>
        private string JsonEncode(string json)
            => json.Replace(@"""$type"":", @"""_$type"":")
                   .Replace(@"""$values"":", @"""_$values"":");
        private string JsonDecode(string json)
            => json.Replace(@"""_$type"":", @"""$type"":")
                   .Replace(@"""_$values"":", @"""$values"":");
    }
}
