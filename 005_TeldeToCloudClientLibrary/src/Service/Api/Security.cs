/*
 * Calls the v1 Security endpoints to link a computer and to get an access token. Each call posts
 * its info object as JSON and returns the parsed JSON reply. The class derives from HttpApiBase
 * rather than TokenHttpApiBase and passes null to the base constructor.
 */
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using System;
using System.Net.Http;
using static TeldeTo.Cloud.ClientLibrary.Service.Api.Base.HttpApiBase;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    class Security : HttpApiBase
    {
        protected override Uri BaseUri => new Uri("https://" + Naming.Host + "/Api/v1/Security");

        public Security() : base(null)
        {
        }

        public Info.Security.LinkComputerReturnInfo LinkComputer(Info.Security.LinkComputerInfo info)
        {
            return RequestBlock<Info.Security.LinkComputerReturnInfo>(HttpMethod.Post, GetFullUrl("/LinkComputer"),
                (request) =>
                {
                    SendJson(request, info);
                    return GetJsonResponse<Info.Security.LinkComputerReturnInfo>(request);
                }, NotFoundBehavior.ThrowException);
        }

        public Info.Security.GetAccessTokenReturnInfo GetAccessToken(Info.Security.GetAccessTokenInfo info)
        {
            // Same request shape as LinkComputer; only the path and the request and reply types
            // differ.
            return RequestBlock<Info.Security.GetAccessTokenReturnInfo>(HttpMethod.Post, GetFullUrl("/GetAccessToken"),
                (request) =>
                {
                    SendJson(request, info);
                    return GetJsonResponse<Info.Security.GetAccessTokenReturnInfo>(request);
                }, NotFoundBehavior.ThrowException);
        }
    }
}
