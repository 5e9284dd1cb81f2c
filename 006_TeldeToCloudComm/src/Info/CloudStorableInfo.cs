using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;

namespace TeldeTo.Cloud.Comm.Info;

/// <summary>
/// A storable synchronized with the cloud store. Each change renews <see cref="ChangeId"/>, so the
/// synchronizer can tell a local edit made while a cloud update was under way.
/// </summary>
public abstract class CloudStorableInfo : StorableInfo, ICloudStorable, ISetDefaults
{
    private Guid _changeId = Guid.NewGuid();

    /// <summary>
    /// A key that stays the same across restarts of the process; also the cloud persistent key.
    /// </summary>
    protected abstract string PersistentKey { get; }

    public virtual string GetCloudPersistentKey() => PersistentKey;

    public Guid ChangeId
    {
        get => _changeId;
        set
        {
            lock (WriteLock)
                _changeId = value;
        }
    }

    /// <summary>
    /// The local parent keeps the key it has in the cloud.
    /// </summary>
    public virtual string GetParentLocalPersistentKeyFromCloudPersistentKey(string cloudPersistentKey) => cloudPersistentKey;

    /// <summary>
    /// Sets the defaults; derived classes call this first and then apply their own.
    /// </summary>
    public virtual void SetDefaults(Store store)
    {
    }

    protected override void OnChanged()
    {
        ChangeId = Guid.NewGuid();
        base.OnChanged();
    }
}

/// <summary>
/// A cloud storable that has cloud-synchronized children.
/// </summary>
public abstract class CloudStorableParentInfo : CloudStorableInfo, IPersistentStorableParent
{
    public string GetPersistentKey() => PersistentKey;
}

/// <summary>
/// A cloud storable stored as a child of a <typeparamref name="TParent"/>.
/// </summary>
public abstract class CloudStorableChildInfo<TParent> : CloudStorableInfo where TParent : IPersistentStorableParent
{
}
