/*
 * Reply with a CheckResults value, an optional validity span and an optional typed stored entry.
 * An unset Result reads as NotFound, the enum's zero value.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
using System;

internal class CheckReturnInfo
{
    public CheckResults Result { get; set; }
    public TimeSpan? ValidFor { get; set; }
    public CloudStorableTypedInfo? CloudStorable { get; set; }

    public enum CheckResults
    {
        NotFound = 0,
        FoundBetter = 1,
        YouHaveTheBestCopy = 2
    }
}
