using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;

namespace TeldeTo.Cloud.Comm.Info;

/// <summary>
/// A storable whose persistent children find it by <see cref="PersistentKey"/>; the same key is its
/// cloud persistent key.
/// </summary>
public abstract class StorableParentInfo : StorableInfo, IPersistentStorableParent, ICloudStorableParent
{
    /// <summary>
    /// A key that stays the same across restarts of the process.
    /// </summary>
    protected abstract string PersistentKey { get; }

    public string GetPersistentKey() => PersistentKey;

    public virtual string GetCloudPersistentKey() => PersistentKey;
}
