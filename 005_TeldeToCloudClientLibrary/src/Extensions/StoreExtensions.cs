/*
 * Links local store objects to their cloud identity. GetCloudStorable finds the store object that
 * a synchronization record points to. The two GetCloudObjectId overloads return an object's id,
 * preferring a set CloudObjectId and otherwise deriving one from the type name, the parent key and
 * the object's own key.
 */
using BelviRo.Extensions;
using BelviRo.Info;
using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Info;
using TeldeTo.Cloud.ClientLibrary.Service;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using System;
using System.Linq;

namespace TeldeTo.Cloud.ClientLibrary.Extensions
{
    public static class StoreExtensions
    {
        internal static ICloudStorable GetCloudStorable(this CloudStoreSynchronizationInfo sync, Store store)
        {
            using (store.UsingLockContext())
            {
                // An object matches when its type name, its cloud key and its parent's cloud key
                // equal the record's Type, Key and ParentKey. A parent that is missing or is not
                // an ICloudStorableParent gives a null key, so such objects match only records
                // whose ParentKey is null. The first match is returned, or null.
                return (from a in
                        (from a in
                            (from a in store.GetObjects(true).OfType<ICloudStorable>()
                             select new
                             {
                                 cs = a,
                                 typeName = a.GetType().GetPartialAssemblyQualifiedName()
                             })
                        where a.typeName == sync.Type && a.cs.GetCloudPersistentKey() == sync.Key
                        select new
                        {
                            a.cs,
                            parent = store.GetParent(a.cs) as ICloudStorableParent
                        })
                        where a.parent?.GetCloudPersistentKey() == sync.ParentKey
                        select a.cs).FirstOrDefault();
            }
        }

        public static Guid GetCloudObjectId(this ICloudStorable storable, string parentCloudPersistentKey)
        {
            dynamic dynamicStorable = storable;

            if (storable.GetType().GetProperty("CloudObjectId") != null) // Avoid exceptions on V1
            {
                var cloudObjectId = dynamicStorable.CloudObjectId;
                // Only a non-empty Guid counts. A value of another type or Guid.Empty falls back
                // to the derived id below.
                if (cloudObjectId is Guid)
                {
                    if (cloudObjectId != Guid.Empty)
                    {
                        return cloudObjectId;
                    }
                }
            }

            // Example: type name "A.B, Lib", parent key "p" and key "k" give the string "A.B,
            // Lib~p~k"; a null parent key leaves an empty segment, "A.B, Lib~~k".
            return new GuidV5(storable.GetType().GetPartialAssemblyQualifiedName() + "~" + parentCloudPersistentKey + "~" + storable.GetCloudPersistentKey()).Value;
        }

        public static Guid GetCloudObjectId(this ICloudStorable storable, ICloudStorableParent parent)
        {
            dynamic dynamicStorable = storable;

            if (storable.GetType().GetProperty("CloudObjectId") != null) // Avoid exceptions on V1
            {
                var cloudObjectId = dynamicStorable.CloudObjectId;
                if (cloudObjectId is Guid)
                {
                    if (cloudObjectId != Guid.Empty)
                    {
                        return cloudObjectId;
                    }
                }
            }

            // A null parent adds an empty segment, so the string built here matches the one the
            // other overload builds for a null parent key.
            return new GuidV5(storable.GetType().GetPartialAssemblyQualifiedName() + "~" + parent?.GetCloudPersistentKey() + "~" + storable.GetCloudPersistentKey()).Value;
        }
    }
}
