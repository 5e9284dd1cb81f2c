/*
 * Turns failures from calls to the cloud service into an error category, and the category into a
 * sentence for the user. GetServiceStatusErrorType classifies an exception.
 * GetServiceStatusErrorTypeDescription takes that category and an optional detail message and
 * builds the text to show.
 */
#region Imports

using BelviRo.Extensions;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Service;
using System;
using System.Net.Http;

#endregion Imports

namespace TeldeTo.Cloud.ClientLibrary.Extensions
{
    public static class ServiceStatusExtensions
    {
        public static ServiceStatusInfo.ErrorTypes GetServiceStatusErrorType(this Exception ex)
        {
            // Only four HTTP status codes are mapped. A missing status code or any other code
            // falls through to Nonspecific at the end, as does every exception type other than
            // these two.
            if (ex is HttpRequestException httpEx)
            {
                if (httpEx.StatusCode is not null)
                {
                    switch (httpEx.StatusCode)
                    {
                        // Example: a 401 response maps to Security, the same category as a
                        // SecurityException, while 403 gets its own NotAllowed category.
                        case System.Net.HttpStatusCode.Unauthorized:
                            return ServiceStatusInfo.ErrorTypes.Security;
                        case System.Net.HttpStatusCode.Forbidden:
                            return ServiceStatusInfo.ErrorTypes.NotAllowed;
                        case System.Net.HttpStatusCode.InternalServerError:
                        case System.Net.HttpStatusCode.ServiceUnavailable:
                            return ServiceStatusInfo.ErrorTypes.Unavailable;
                    }
                }
            }
            else if (ex is System.Security.SecurityException)
            {
                return ServiceStatusInfo.ErrorTypes.Security;
            }

            return ServiceStatusInfo.ErrorTypes.Nonspecific;
        }

        public static string GetServiceStatusErrorTypeDescription(this ServiceStatusInfo.ErrorTypes errorType, string errorMessage = null)
        {
            // A null, empty or whitespace-only message yields only the fixed sentence for the
            // category. NotAllowed has no sentence of its own and gets the generic one from the
            // default branch.
            if (string.IsNullOrWhiteSpace(errorMessage))
            {
                switch (errorType)
                {
                    case ServiceStatusInfo.ErrorTypes.Security:
                        return "You have been deauthorized from TeldeTo Cloud.";
                    case ServiceStatusInfo.ErrorTypes.Unavailable:
                        return "TeldeTo Cloud is temporarily unavailable.";
                    default:
                        return "There was a problem communicating with TeldeTo Cloud.";
                }
            }
            else
            {
                // With a message, the result joins the fixed sentence, a space and the message as
                // returned by Str.EnsurePeriodAtEnd. For example, Unavailable with "Maintenance"
                // gives the unavailable sentence, then " ", then EnsurePeriodAtEnd("Maintenance").
                switch (errorType)
                {
                    case ServiceStatusInfo.ErrorTypes.Security:
                        if (string.IsNullOrWhiteSpace(errorMessage))
                        {
                            return "You have been deauthorized from TeldeTo Cloud.";
                        }
                        else
                        {
                            return "You have been deauthorized from TeldeTo Cloud. " + BelviRo.Extensions.Str.EnsurePeriodAtEnd(errorMessage);
                        }
                    case ServiceStatusInfo.ErrorTypes.Unavailable:
                        if (string.IsNullOrWhiteSpace(errorMessage))
                        {
                            return "TeldeTo Cloud is temporarily unavailable.";
                        }
                        else
                        {
                            return "TeldeTo Cloud is temporarily unavailable. " + BelviRo.Extensions.Str.EnsurePeriodAtEnd(errorMessage);
                        }
                    default:
                        if (string.IsNullOrWhiteSpace(errorMessage))
                        {
                            return "There was a problem communicating with TeldeTo Cloud.";
                        }
                        else
                        {
                            return "There was a problem communicating with TeldeTo Cloud. " + BelviRo.Extensions.Str.EnsurePeriodAtEnd(errorMessage);
                        }
                }
            }
        }
    }
}
