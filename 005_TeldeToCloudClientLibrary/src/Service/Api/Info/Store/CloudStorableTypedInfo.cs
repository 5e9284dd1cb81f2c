/*
 * Adds a type name and an optional validity span to a stored entry.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

using System;

internal class CloudStorableTypedInfo : CloudStorableInfo
{
    public string? Type { get; set; }
    public TimeSpan? ValidFor { get; set; }
}
