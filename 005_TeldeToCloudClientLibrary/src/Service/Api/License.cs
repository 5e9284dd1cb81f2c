/*
 * Asks the v3 License endpoint to find a license by posting the caller's current activation id as
 * JSON and reading a JSON FindReturnInfo back. The request runs through RequestBlock from the
 * token-based API base.
 */
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info;
using System;
using System.Net.Http;
using static TeldeTo.Cloud.ClientLibrary.Service.Api.Base.HttpApiBase;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    class License : TokenHttpApiBase
    {
        /// <summary>
        /// Builds a new Uri on every read, so it follows whatever Host returns at that moment.
        /// </summary>
        protected override Uri BaseUri => new Uri("https://" + Naming.Host + "/Api/v3/License");

        public Info.License.FindReturnInfo Find(Guid? currentActivationId)
        {
            return RequestBlock<Info.License.FindReturnInfo>(HttpMethod.Post, GetFullUrl("/Find"),
                (request) =>
                {
                    // A null currentActivationId is passed through as-is in the posted body.
                    SendJson(request, new Info.License.FindInfo()
                    {
                        CurrentActivationId = currentActivationId
                    });
                    return GetJsonResponse<Info.License.FindReturnInfo>(request);
                }, NotFoundBehavior.ThrowException);
        }
    }
}
