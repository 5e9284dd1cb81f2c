/*
 * Chooses the service host that every API class here builds its base URI from, and holds the user
 * features from the app hello reply. An environment variable outranks the release channel when the
 * host is picked. Storing features while none are held calls CloseAllConnections first.
 */
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api
{
    public static class Naming
    {
        private static Info.App.HelloReturnInfo.UserFeatures _features;
        public static Info.App.HelloReturnInfo.UserFeatures Features
        {
            get
            {
                return _features;
            }
            set
            {
                // True on the first assignment and after features were set to null; swapping one
                // non-null value for another skips the call.
                if (_features == null)
                {
                    CloseAllConnections();
                }
                _features = value;
            }
        }

        public static string Host
        {
            get
            {
                // Allow for local testing.
                var cloudHost = Environment.GetEnvironmentVariable("TELDETO_CLOUD_HOST") ?? "";
                // Example: TELDETO_CLOUD_HOST set to " Beta " trims and lowercases to "beta" and
                // picks the beta host. An unset or unrecognised value falls through to the release
                // channel.
                switch (cloudHost.Trim().ToLowerInvariant())
                {
                    case "local":
                        return "local.service-host.example";
                    case "beta":
                        return "beta.service-host.example";
                    case "dev":
                        return "dev.service-host.example";
                }

                // If Main.Setup is null, the switch sees null and matches no case, so the default
                // host is returned.
                switch (Main.Setup?.ReleaseChannel)
                {
                    case Setup.ReleaseChannels.BETA:
                        return "beta.service-host.example";
                    case Setup.ReleaseChannels.DEV:
                        return "dev.service-host.example";
                }
                return "service-host.example";
            }
        }

        public static void CloseAllConnections()
        {
            HttpApiBase.CreateHttpClient();
        }
    }
}
