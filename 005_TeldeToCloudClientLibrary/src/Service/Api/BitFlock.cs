/*
 * Wraps two POST endpoints under the BitFlock path of the v4 API on Naming.Host, each sending a
 * JSON request object and reading a typed JSON reply through the token-based base class helpers.
 * Outgoing JSON passes through JsonEncode and incoming JSON through JsonDecode, so the Newtonsoft
 * $type and $values metadata keys are renamed on the wire and restored on receipt.
 */
using CyriLio.Extensions;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.BitFlock;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    class BitFlock : TokenHttpApiBase
    {
        protected override Uri BaseUri
        {
            get
            {
                // A new Uri is built on every read, so each request uses the value of Naming.Host
                // at that moment.
                return new Uri("https://" + Naming.Host + "/Api/v4/BitFlock");
            }
        }

        public async Task<LookupUsbPassthroughMethodReturnInfo> LookupUsbPassthroughMethodAsync(LookupUsbPassthroughMethodInfo info, CancellationToken cancellationToken)
            => await RequestBlockAsync(HttpMethod.Post, GetFullUrl("/LookupUsbPassthroughMethod"),
                async (request) =>
                {
                    SendJson(request, info, JsonEncode);
                    // The caller's token is passed through WithTimeout with 15 seconds, while
                    // GetSmartMeaningsAsync below allows 30 seconds.
                    return await GetJsonResponseAsync<LookupUsbPassthroughMethodReturnInfo>(request, JsonDecode,
                        cancellationToken: cancellationToken.WithTimeout(TimeSpan.FromSeconds(15)));
                },
                notFoundBehavior: NotFoundBehavior.ReturnNull);

        public async Task<GetSmartMeaningsReturnInfo> GetSmartMeaningsAsync(GetSmartMeaningsInfo info, CancellationToken cancellationToken)
            => await RequestBlockAsync(HttpMethod.Post, GetFullUrl("/GetSmartMeanings"),
                async (request) =>
                {
                    SendJson(request, info, JsonEncode);
                    return await GetJsonResponseAsync<GetSmartMeaningsReturnInfo>(request, JsonDecode,
                        cancellationToken: cancellationToken.WithTimeout(TimeSpan.FromSeconds(30)));
                },
                notFoundBehavior: NotFoundBehavior.ReturnNull);

        /// <summary>
        /// This is a plain text replace, not a parse: {"$type":"A"} becomes {"_$type":"A"}, and
        /// JsonDecode turns it back.
        /// </summary>
        private string JsonEncode(string json)
            => json.Replace(@"""$type"":", @"""_$type"":")
                   .Replace(@"""$values"":", @"""_$values"":");
        private string JsonDecode(string json)
            => json.Replace(@"""_$type"":", @"""$type"":")
                   .Replace(@"""_$values"":", @"""$values"":");
    }
}
