/*
 * Bundles four delegates that let callers update, delete, refresh and query a store without
 * knowing where it lives. Local builds a set that acts directly on Main.Store, reports IsRemote as
 * false and treats UpdateStore as a no-op.
 */
using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary.Service;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm
{
    public class CommActions
    {
        public Action<Guid, IStorable> UpdateStorableObject { get; set; }
        public Action<Guid> DeleteStorableObject { get; set; }
        public Action<bool> UpdateStore { get; set; }
        public Func<bool> IsRemote { get; set; }
        /// <summary>
        /// A new instance with fresh delegates is built on every read, so replacing a delegate on
        /// one result does not affect later reads.
        /// </summary>
        public static CommActions Local
        {
            get
            {
                return new CommActions()
                {
                    DeleteStorableObject = (objectId) =>
                    {
                        using (Main.Store.UsingLockContext())
                        {
                            var oldStorable = Main.Store.GetObjectById(objectId);
                            // An id with no object in the store is ignored, not treated as an
                            // error.
                            if (oldStorable != null)
                            {
                                Main.Store.Remove(oldStorable);
                            }
                        }
                    },
                    UpdateStorableObject = (objectId, storable) =>
                    {
                        // The lookup and the exchange run inside the same lock context on
                        // Main.Store.
                        using (Main.Store.UsingLockContext())
                        {
                            var oldStorable = Main.Store.GetObjectById(objectId);
                            Main.Store.Exchange(oldStorable, storable);
                        }
                    },
                    IsRemote = () => false,
                    UpdateStore = (force) => { }
                };
            }
        }
    }
}
