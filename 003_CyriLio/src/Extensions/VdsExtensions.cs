using static CyriLio.Com.VdsCom;
using System.Collections;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.Extensions
{
    /// <summary>
    /// Extension helpers over the VDS COM interfaces. Enumerators are lazy, so every COM call runs
    /// on whichever thread iterates the result.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public static class VdsExtensions
    {
        /// <summary>
        /// Matches the out-parameter shape of the VDS Query* methods, so each one can be wrapped in
        /// a lambda and passed to GetEnumVds.
        /// </summary>
        private delegate void GetVdsEnumAction(out IEnumVdsObject vdsEnum);

        #region Provider Get ids, Service Get Provider(ById)

        /// <summary>
        /// Provider ids that GetProviderById compares with VDS_PROVIDER_PROP.id. Only software
        /// providers are queried, so these must be software provider ids.
        /// </summary>
        public static readonly Guid BasicVdsProviderId = new("{ca7de14f-5bc8-48fd-93de-a19527b0459e}");
        public static readonly Guid DynamicVdsProviderId = new("{a86ae501-ef73-4c8d-827e-98ba5046b05f}");

        /// <summary>
        /// Gets basic VDS provider
        /// </summary>
        /// <param name="service">VDS service instance</param>
        /// <returns>Basic VDS provider</returns>
        public static IVdsSwProvider GetBasicProvider(this IVdsService service) =>
            (IVdsSwProvider)service.GetProviderById(BasicVdsProviderId);

        /// <summary>
        /// Gets dynamic VDS provider
        /// </summary>
        /// <param name="service">VDS service instance</param>
        /// <returns>Dynamic VDS provider</returns>
        public static IVdsSwProvider GetDynamicProvider(this IVdsService service) =>
            (IVdsSwProvider)service.GetProviderById(DynamicVdsProviderId);

        /// <summary>
        /// Gets provider by id
        /// </summary>
        /// <param name="Id">Provider id</param>
        /// <param name="service">VDS service instance</param>
        /// <returns>VDS provider</returns>
        public static IVdsProvider? GetProviderById(this IVdsService service, Guid Id)
        {
            //Software providers query
            service.QueryProviders(VDS_QUERY_PROVIDER_FLAG.VDS_QUERY_SOFTWARE_PROVIDERS, out IEnumVdsObject? providersEnum);
            //Match provider by id
            foreach (IVdsProvider provider in providersEnum.EnumVds<IVdsProvider>())
            {
                // Properties are read for every provider until one matches, so the cost grows with
                // the number of installed software providers.
                provider.GetProperties(out VDS_PROVIDER_PROP props);
                // The first provider whose id matches is returned. Providers that come after it
                // are never fetched.
                if (props.id == Id)
                    return provider;
            }
            // Reached when no software provider has the id. GetBasicProvider and
            // GetDynamicProvider then cast null, which yields a null provider and does not throw.
            return null;
        }

        #endregion

        #region Service Disk & Drive

        /// <summary>
        /// Gets all disks which doesn't belongs to any pack
        /// </summary>
        /// <param name="service">VDS service instance</param>
        /// <returns>Disks enumerable</returns>
        public static IEnumerable<IVdsDisk> EnumUnallocatedDisks(this IVdsService service)
        {
            // Returns a lazy sequence. Disks are fetched one at a time only while the caller
            // iterates.
            IEnumVdsObject? enumObject = GetEnumVds((out IEnumVdsObject eVds) => service.QueryUnallocatedDisks(out eVds));
            return EnumVds<IVdsDisk>(enumObject);
        }

        /// <summary>
        /// Query drives on the node and its drive letters allocation info.
        /// </summary>
        /// <param name="service">VDS service instance</param>
        /// <returns>Drive letter prop array</returns>
        public static unsafe VDS_DRIVE_LETTER_PROP[] EnumDriveLetters(this IVdsService service)
        {
            //Query drive letters allocation info
            int letterPropSize = Marshal.SizeOf(typeof(VDS_DRIVE_LETTER_PROP));
            // One entry per letter A through Z. The query starts at 'A', so index 0 is A and index
            // 25 is Z.
            int length = 26;
            // Stack buffer sized from the marshaled struct size rather than the managed size,
            // because the native side fills it with the native layout.
            byte* supportedLetters = stackalloc byte[letterPropSize * length];
            // The native call writes straight into the stack buffer. The buffer lives only until
            // this method returns, so every entry is copied out below first.
            service.QueryDriveLetters('A', (uint)length, (nint)supportedLetters);

            VDS_DRIVE_LETTER_PROP[] retVal = new VDS_DRIVE_LETTER_PROP[length];

            // Walks the buffer one marshaled struct at a time. For example, entry 3 ('D') starts
            // at 3 * letterPropSize bytes.
            byte* vPtr = supportedLetters;
            for (int i = 0; i < length; i++)
            {
                // Copies each native struct into a managed value, so the returned array does not
                // depend on the stack memory.
                retVal[i] = Marshal.PtrToStructure<VDS_DRIVE_LETTER_PROP>((nint)vPtr);
                vPtr += letterPropSize;
            }
            return retVal;
        }

        #endregion

        #region Provider object

        /// <summary>
        /// Gets the properties for this VDS provider, including provider ID,
        /// name, type, supported VDS version, software version, and path.
        /// </summary>
        /// <param name="vdsProvider">VDS provider</param>
        /// <returns>Vds provider properties</returns>
        public static VDS_PROVIDER_PROP GetProperties(this IVdsProvider vdsProvider)
        {
            vdsProvider.GetProperties(out VDS_PROVIDER_PROP prop);
            return prop;
        }

        #endregion

        #region SW Provider

        /// <summary>
        /// Enums packs
        /// </summary>
        /// <param name="swProvider">Software provider of VDS</param>
        /// <returns>Packs enumerable</returns>
        public static IEnumerable<IVdsPack> EnumPacks(this IVdsSwProvider swProvider)
        {
            // Lazy: packs are fetched only while the caller iterates the result.
            IEnumVdsObject? enumObject = GetEnumVds((out IEnumVdsObject eVds) => swProvider.QueryPacks(out eVds));
            return EnumVds<IVdsPack>(enumObject);
        }

        #endregion

        #region Pack object

        /// <summary>
        /// Gets information about the pack object.
        /// </summary>
        /// <returns>Pack properties</returns>
        public static VDS_PACK_PROP GetProperties(this IVdsPack pack)
        {
            pack.GetProperties(out VDS_PACK_PROP prop);
            return prop;
        }

        /// <summary>
        /// Query disks
        /// </summary>
        /// <param name="pack">Pack</param>
        /// <returns>Disks enumerable</returns>
        public static IEnumerable<IVdsDisk> EnumDisks(this IVdsPack pack)
        {
            IEnumVdsObject? enumObject = GetEnumVds((out IEnumVdsObject eVds) => pack.QueryDisks(out eVds));
            return EnumVds<IVdsDisk>(enumObject);
        }

        /// <summary>
        /// Query volumes
        /// </summary>
        /// <param name="pack">Pack</param>
        /// <returns>Volumes enumerable</returns>
        public static IEnumerable<IVdsVolume> EnumVolumes(this IVdsPack pack)
        {
            IEnumVdsObject? enumObject = GetEnumVds((out IEnumVdsObject eVds) => pack.QueryVolumes(out eVds));
            return EnumVds<IVdsVolume>(enumObject);
        }

        #endregion

        #region Disk object

        /// <summary>
        /// Query disk properties
        /// </summary>
        /// <param name="disk">Disk</param>
        /// <returns>Disk properties</returns>
        public static VDS_DISK_PROP GetProperties(this IVdsDisk disk)
        {
            disk.GetProperties(out VDS_DISK_PROP prop);
            return prop;
        }

        /// <summary>
        /// Query extents
        /// </summary>
        /// <param name="disk">Disk</param>
        /// <returns>Array of VDS_DISK_EXTENT structures</returns>
        public static VDS_DISK_EXTENT[] GetExtents(this IVdsDisk disk)
        {
            // When the count is 0, the marshaled array may not be a usable empty array, so a new
            // empty one is returned. Callers always get a non-null array.
            disk.QueryExtents(out VDS_DISK_EXTENT[] diskExtents, out int numberOfDiskExtents);
            if (numberOfDiskExtents == 0)
                return new VDS_DISK_EXTENT[0];
            else
                return diskExtents;
        }

        #endregion

        #region Disk3 object

        /// <summary>
        /// Query disk properties
        /// </summary>
        /// <param name="disk3">Disk3 interface</param>
        /// <returns>Disk properties</returns>
        public static VDS_DISK_PROP2 GetProperties2(this IVdsDisk3 disk3)
        {
            disk3.GetProperties2(out VDS_DISK_PROP2 prop);
            return prop;
        }

        /// <summary>
        /// Gets free extents of disk3
        /// </summary>
        /// <param name="align">Desired alignment of the free extent with respect to the beginning of the disk in megabytes.
        /// If zero, alignment is unimportant.</param>
        /// <param name="disk3">Disk3 interface</param>
        /// <returns>Array of VDS_DISK_FREE_EXTENT structures</returns>
        public static VDS_DISK_FREE_EXTENT[] GetFreeExtents(this IVdsDisk3 disk3, uint align = 0)
        {
            // align is in megabytes. 0 means any position is accepted.
            disk3.QueryFreeExtents(align, out VDS_DISK_FREE_EXTENT[] freeExtents,
                out int numberOfFreeExtents);
            // Normalizes to a non-null empty array when there are no free extents, the same as
            // GetExtents.
            if (numberOfFreeExtents == 0)
                return new VDS_DISK_FREE_EXTENT[0];
            else
                return freeExtents;
        }

        #endregion

        #region Volume object

        /// <summary>
        /// Query volume properties
        /// </summary>
        /// <param name="volume">Volume</param>
        /// <returns>Volume properties</returns>
        public static VDS_VOLUME_PROP GetProperties(this IVdsVolume volume)
        {
            volume.GetProperties(out VDS_VOLUME_PROP prop);
            return prop;
        }

        /// <summary>
        /// Gets volume plexes
        /// </summary>
        /// <param name="volume">Volume</param>
        /// <returns>Plexes enumerable</returns>
        public static IEnumerable<IVdsVolumePlex> EnumPlexes(this IVdsVolume volume)
        {
            IEnumVdsObject? enumObject = GetEnumVds((out IEnumVdsObject eVds) => volume.QueryPlexes(out eVds));
            return EnumVds<IVdsVolumePlex>(enumObject);
        }

        #endregion

        #region VolumeShrink object
        /// <summary>
        /// Query maximum reclaimable bytes
        /// </summary>
        /// <param name="volumeShrink">Volume Shrink object</param>
        /// <returns>Maximum number of reclaimable bytes</returns>
        public static ulong QueryMaxReclaimableBytes(this IVdsVolumeShrink volumeShrink)
        {
            // Only reports the limit. Nothing is changed on the volume.
            volumeShrink.QueryMaxReclaimableBytes(out ulong maxNum);
            return maxNum;
        }

        /// <summary>
        /// Shrinks volume
        /// </summary>
        /// <param name="volumeShrink">Volume Shrink object</param>
        /// <param name="desiredNumberOfReclaimableBytes">Desired number of reclaimable bytes to shrink</param>
        /// <param name="minNumberOfReclaimableBytes">Minimum number of reclaimable bytes</param>
        public static void Shrink(this IVdsVolumeShrink volumeShrink, ulong desiredNumberOfReclaimableBytes,
            ulong minNumberOfReclaimableBytes)
        {
            // The shrink runs asynchronously in VDS. This blocks until it completes and throws if
            // the final HRESULT is a failure.
            volumeShrink.Shrink(desiredNumberOfReclaimableBytes, minNumberOfReclaimableBytes, out IVdsAsync vdsAsync);
            // Blocking wait. Any non-zero HRESULT from the operation is rethrown by the Wait
            // extension.
            vdsAsync.Wait();
        }

        #endregion

        #region VolumeMF object
        /// <summary>
        /// Gets volume MF's access paths 
        /// </summary>
        /// <param name="volumeMF">Volume MF object</param>
        /// <returns>Array of VDS_PATH structures</returns>
        public static VDS_PATH[] GetAccessPaths(this IVdsVolumeMF volumeMF)
        {
            // Always returns a non-null array. It is empty when the volume has no access paths.
            volumeMF.QueryAccessPaths(out VDS_PATH[] volumeMFPaths, out int numberOfPaths);
            if (numberOfPaths == 0)
                return new VDS_PATH[0];
            else
                return volumeMFPaths;
        }

        /// <summary>
        /// Gets file system properties
        /// </summary>
        /// <param name="volumeMF">Volume MF object</param>
        /// <returns>File system properties</returns>
        public static VDS_FILE_SYSTEM_PROP GetFileSystemProperties(this IVdsVolumeMF volumeMF)
        {
            volumeMF.GetFileSystemProperties(out VDS_FILE_SYSTEM_PROP prop);
            return prop;
        }
        #endregion

        #region VolumeMF3 object
        /// <summary>
        /// Gets volume guid path names
        /// </summary>
        /// <param name="volumeMF3">Volume MF 3 object</param>
        /// <returns>Array of VDS_PATH structures</returns>
        public static VDS_PATH[] GetVolumeGuidPathNames(this IVdsVolumeMF3 volumeMF3)
        {
            // Always returns a non-null array. It is empty when no volume GUID paths are reported.
            volumeMF3.QueryVolumeGuidPathnames(out VDS_PATH[] volumeGuidPaths, out int numberOfPaths);
            if (numberOfPaths == 0)
                return new VDS_PATH[0];
            else
                return volumeGuidPaths;
        }
        #endregion

        #region VolumePlex object

        /// <summary>
        /// Query volume plex properties
        /// </summary>
        /// <param name="volumePlex">IVdsVolumePlex interface</param>
        /// <returns>Volume plex properties</returns>
        public static VDS_VOLUME_PLEX_PROP GetProperties(this IVdsVolumePlex volumePlex)
        {
            volumePlex.GetProperties(out VDS_VOLUME_PLEX_PROP prop);
            return prop;
        }

        /// <summary>
        /// Query volume plex parent volume
        /// </summary>
        /// <param name="volumePlex">IVdsVolumePlex interface</param>
        /// <returns>Volume interface</returns>
        public static IVdsVolume GetVolume(this IVdsVolumePlex volumePlex)
        {
            volumePlex.GetVolume(out IVdsVolume volume);
            return volume;
        }

        /// <summary>
        /// Gets volume plex extents
        /// </summary>
        /// <param name="volumePlex">IVdsVolumePlex interface</param>
        /// <returns>Array of VDS_DISK_EXTENT structures</returns>
        public static VDS_DISK_EXTENT[] EnumExtents(this IVdsVolumePlex volumePlex)
        {
            // Extents of this plex only. An empty array, never null, is returned when there are
            // none.
            volumePlex.QueryExtents(out VDS_DISK_EXTENT[] extents, out int numberOfExtents);
            if (numberOfExtents == 0)
                return new VDS_DISK_EXTENT[0];
            else
                return extents;
        }

        #endregion

        #region Async

        /// <summary>
        /// Extension method for void operations, e.g. lba creation
        /// </summary>
        /// <param name="async">Async object</param>
        public static void Wait(this IVdsAsync async)
        {
            // The first call blocks until the operation finishes. hr is the operation's own
            // result, which is separate from the Wait call succeeding.
            async.Wait(out uint hr, out VDS_ASYNC_OUTPUT vdsAsyncOutput);
            // GetExceptionForHR returns null for success codes. The fallback keeps the non-zero
            // code in the message.
            if (hr != 0) throw Marshal.GetExceptionForHR((int)hr) ?? new Exception($"Error waiting. (HR: {hr})");
        }

        /// <summary>
        /// Extension method for volume creation operations
        /// </summary>
        /// <param name="async">Async object</param>
        /// <returns>Created volume</returns>
        public static IVdsVolume WaitCreateVolume(this IVdsAsync async)
        {
            async.Wait(out uint hr, out VDS_ASYNC_OUTPUT vdsAsyncOutput);
            if (hr != 0) throw Marshal.GetExceptionForHR((int)hr) ?? new Exception($"Error waiting for volume creation. (HR: {hr})");
            // The created volume is only valid after a successful wait. It is read from the union
            // member for volume output.
            return (IVdsVolume)Marshal.GetObjectForIUnknown(vdsAsyncOutput.cv.pUnknown);
        }

        /// <summary>
        /// Extension method for partition creation operations
        /// </summary>
        /// <param name="async">Async object</param>
        /// <returns>Created partition extents</returns>
        /// <exception cref="Exception">Thrown when the operation failed</exception>
        public static VDS_ASYNC_OUTPUT_CP WaitCreatePartition(this IVdsAsync async)
        {
            async.Wait(out uint hr, out VDS_ASYNC_OUTPUT vdsAsyncOutput);
            if (hr != 0) throw Marshal.GetExceptionForHR((int)hr) ?? new Exception($"Error waiting for partition creation. (HR: {hr})");
            // Returns the partition-creation part of the async output union. It is meaningful only
            // for partition operations.
            return vdsAsyncOutput.cp;
        }
        #endregion

        #region Generic

        /// <summary>
        /// Fetches one object per Next call until fetched is 0. This is lazy, so an exception from
        /// Next surfaces during iteration rather than at the call.
        /// </summary>
        public static IEnumerable<T> EnumVds<T>(this IEnumVdsObject enumObject)
        {
            uint fetched = 0;
            while (true)
            {
                // Requests one element at a time, so each result arrives as a single object.
                enumObject.Next(1, out object? unknown, out fetched);
                if (fetched == 0)
                    yield break;
                else
                    yield return (T)unknown;
            }
        }

        /// <summary>
        /// Runs a VDS Query* call and returns its enumerator without iterating it.
        /// </summary>
        private static IEnumVdsObject GetEnumVds(this GetVdsEnumAction getEnum)
        {
            getEnum(out IEnumVdsObject eVds);
            return eVds;
        }
        #endregion
    }
}
