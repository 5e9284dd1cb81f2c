/*
 * Exposes only a base URI under the v3 Test path on the configured host; all request behaviour
 * comes from TokenHttpApiBase.
 */
using System;
using Newtonsoft.Json;
using System.Web;
using System.Net.Http;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    class Test : TokenHttpApiBase
    {
        protected override Uri BaseUri
        {
            get
            {
                return new Uri("https://" + Naming.Host + "/Api/v3/Test");
            }
        }
    }
}
