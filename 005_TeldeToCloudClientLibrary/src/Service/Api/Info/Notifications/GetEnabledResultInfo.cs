/*
 * Holds four notification channel flags, each of which is false unless it is set.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Notifications;

using System;

[Serializable]
public class GetEnabledResultInfo
{
    /// <summary>
    /// Returns a new instance on every access, so changing one result never changes what later
    /// reads of Default return.
    /// </summary>
    public static GetEnabledResultInfo Default => new();

    public bool SmsEnabled { get; set; }
    public bool EmailEnabled { get; set; }
    public bool TwitterEnabled { get; set; }
    public bool PushoverEnabled { get; set; }
}
