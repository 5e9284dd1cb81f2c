/*
 * Contract for components that report temporary types and bind a Store through a Binder, using a
 * spawner that supplies target factories.
 */
#nullable enable

using BelviRo.OmniStore;
using CyriLio.Util.DataInfoBinder;

namespace TeldeTo.Cloud.Comm.Plumbing.Cloud;

public interface IBinder
{
    IEnumerable<Type> GetTemporaryTypes();
    void Bind(Store store, Binder binder, IBinder.ITargetSpawner targetSpawner);

    public interface ITargetSpawner
    {
        /// <summary>
        /// Returns a nullable function, so an implementation may give null instead of a spawner.
        /// </summary>
        Func<Binder.SpawnContext, object?>? CreateTargetSpawner(bool parentRequired, CloudStorableFactoryDelegate cloudStorableFactory);

        public delegate IStorable CloudStorableFactoryDelegate(IStorable parent);
    }
}
