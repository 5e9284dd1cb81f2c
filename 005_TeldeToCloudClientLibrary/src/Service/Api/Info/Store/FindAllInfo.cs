/*
 * Adds TypeAny, KeyAny and ParentKeyAny flags alongside the type, key and parent key filters of
 * FindInfo.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;

internal abstract class FindAllInfo : FindInfo
{
    public bool TypeAny { get; set; }
    public bool KeyAny { get; set; }
    public bool ParentKeyAny { get; set; }
}
