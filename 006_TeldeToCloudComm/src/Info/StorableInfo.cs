namespace TeldeTo.Cloud.Comm.Info;

/// <summary>
/// Base of Comm's storables: ClientLibrary's StorableInfo (WriteLock, OnChanged, Clone) under the
/// namespace Comm's storables name.
/// </summary>
public abstract class StorableInfo : TeldeTo.Cloud.ClientLibrary.Info.StorableInfo
{
}
