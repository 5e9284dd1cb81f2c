/*
 * Declares how a component lists its temporary types and binds itself into a store through a
 * binder, with a nested spawner that builds spawn-context functions.
 */
using Store = BelviRo.OmniStore.Store;
using IStorable = BelviRo.OmniStore.IStorable;
using Binder = CyriLio.Util.DataInfoBinder.Binder;

namespace TeldeTo.Cloud.Comm.Interfaces.Cloud
{
    public interface IBinder
    {
        IEnumerable<Type> GetTemporaryTypes();

        void Bind(Store store, Binder binder, ITargetSpawner targetSpawner);

        public interface ITargetSpawner
        {
            /// <summary>
            /// Wraps a storable factory into a function that maps a binder spawn context to a
            /// target object.
            /// </summary>
            Func<Binder.SpawnContext, object> CreateTargetSpawner(bool parentRequired, CloudStorableFactoryDelegate cloudStorableFactory);

            public delegate IStorable CloudStorableFactoryDelegate(IStorable parent);
        }
    }
}
