/*
 * Reply with a SetResults value, an optional validity span, an optional type name and an optional
 * stored entry.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

using System;

internal class SetReturnInfo
{
    public SetResults Result { get; set; }
    public TimeSpan? ValidFor { get; set; }
    public string? Type { get; set; }
    public CloudStorableInfo? CloudStorable { get; set; }
}
