/*
 * Exposes libblkid, the Linux block-device identification library, to .NET as raw P/Invoke
 * declarations plus the flag and result enums those functions take. Three flows run through it: a
 * cache flow (get a cache, probe or iterate devices and tags, put the cache back), a low-level
 * probe flow (create a probe, enable and filter the superblock, partition or topology chains, run
 * a probe, read values, free the probe), and standalone helpers for strings, device numbers and
 * versions. Native handles and returned C strings all arrive as IntPtr, so the caller pairs each
 * begin, new or get call with its matching end, free or put call and converts strings itself.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace CyriLio.Platforms.linux
{
#pragma warning disable 1591
    /// <summary>
    /// Lets the platform analyzer warn about calls to any member from code that can run on other
    /// operating systems.
    /// </summary>
    [System.Runtime.Versioning.SupportedOSPlatform("linux")]
    public static class Blkid
    {
        /// <summary>
        /// Used by every DllImport below and resolved through the normal dynamic loader search, so
        /// a machine without this library fails with DllNotFoundException on the first call.
        /// </summary>
        private const string LIBBLKID = "libblkid.so.1";
        /// <summary>
        /// Flags for blkid_get_dev: FIND is 0, meaning no bits set, and NORMAL equals CREATE |
        /// VERIFY (1 | 2 = 3).
        /// </summary>
        [System.Flags]
        public enum BLKID_DEV
        {
            FIND = 0,
            CREATE = 1,
            VERIFY = 2,
            NORMAL = 3
        }

        /// <summary>
        /// Mode for the filter_* calls: NOTIN excludes the listed types or usages, ONLYIN keeps
        /// only them.
        /// </summary>
        public enum BLKID_FLTR
        {
            NOTIN = 1,
            ONLYIN = 2
        }

        /// <summary>
        /// Bits for blkid_probe_set_partitions_flags, combined with |.
        /// </summary>
        [System.Flags]
        public enum BLKID_PARTS
        {
            FORCE_GPT = 2,
            ENTRY_DETAILS = 4,
            MAGIC = 8
        }
        /// <summary>
        /// Return codes of the probe calls: 0 means a signature was found, 1 means none, -1 an
        /// error, and -2 that safeprobe met conflicting signatures.
        /// </summary>
        public enum BLKID_PROBE
        {
            AMBIGUOUS = -2,
            ERROR = -1,
            OK = 0,
            NONE = 1
        }
        /// <summary>
        /// Selects which values the superblock chain reports; pass to
        /// blkid_probe_set_superblocks_flags combined with |.
        /// </summary>
        [System.Flags]
        public enum BLKID_SUBLKS
        {
            LABEL = 2,
            LABELRAW = 4,
            UUID = 8,
            UUIDRAW = 16,
            TYPE = 32,
            SECTYPE = 64,
            USAGE = 128,
            VERSION = 256,
            MAGIC = 512,
            BADCSUM = 1024,
            FSINFO = 2048,
            /// <summary>
            /// Written as a literal rather than an expression: 2 + 8 + 32 + 64 = 106, so it has to
            /// be edited by hand if any of those four members change.
            /// </summary>
            DEFAULT = 106 // = (LABEL | UUID | TYPE | SECTYPE)
        }
        /// <summary>
        /// Usage classes used both to filter superblock probing and as the out value of
        /// blkid_superblocks_get_name.
        /// </summary>
        [System.Flags]
        public enum BLKID_USAGE
        {
            FILESYSTEM = 2,
            RAID = 4,
            CRYPTO = 8,
            OTHER = 16
        }
        /// <summary>
        /// Releases a cache from blkid_get_cache; the handle is not used again afterwards.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern void blkid_put_cache(IntPtr cache);

        /// <summary>
        /// Returns 0 on success with the handle in cache; a null filename selects the library's
        /// default cache file.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_get_cache(out IntPtr cache, string filename);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern void blkid_gc_cache(IntPtr cache);

        /// <summary>
        /// The three probe_all calls fill the cache with devices: every device, only ones not yet
        /// cached, or removable ones.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_all(IntPtr cache);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_all_new(IntPtr cache);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_all_removable(IntPtr cache);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_verify(IntPtr cache, IntPtr dev);

        /// <summary>
        /// The returned name is a C string pointer; read it with Marshal.PtrToStringAnsi or
        /// PtrToStringUTF8.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_dev_devname(IntPtr dev);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_dev_has_tag(IntPtr dev, string type, string value);

        /// <summary>
        /// Device iteration protocol: begin, optionally blkid_dev_set_search, call blkid_dev_next
        /// while it returns 0, then blkid_dev_iterate_end with the same iterator.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_dev_iterate_begin(IntPtr cache);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern void blkid_dev_iterate_end(IntPtr iter);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_dev_next(IntPtr iter, out IntPtr dev);

        /// <summary>
        /// Restricts the iterator to devices whose tag search_type has the value search_value.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_dev_set_search(IntPtr iter, string search_type, string search_value);

        /// <summary>
        /// The lookup calls return IntPtr.Zero when no device or tag matches.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_find_dev_with_tag(IntPtr cache, string type, string value);

        /// <summary>
        /// flags decide whether a missing device is looked up only, created or verified against
        /// disk.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_get_dev(IntPtr cache, string devname, Blkid.BLKID_DEV flags);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_get_devname(IntPtr cache, string token, string value);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_get_tag_value(IntPtr cache, string tagname, string devname);

        /// <summary>
        /// Tags use the same begin, next-until-nonzero, end protocol as devices; blkid_tag_next
        /// yields type and value as C string pointers.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_tag_iterate_begin(IntPtr dev);

        [DllImport(LIBBLKID)]
        public static extern void blkid_tag_iterate_end(IntPtr iter);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_tag_next(IntPtr iter, out IntPtr type, out IntPtr value);

        [DllImport(LIBBLKID)]
        public static extern void blkid_free_probe(IntPtr probe);

        /// <summary>
        /// Probe handles come from one of these two constructors, IntPtr.Zero signals failure, and
        /// each is released with blkid_free_probe.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_new_probe();

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_new_probe_from_filename(string filename);

        /// <summary>
        /// These getters describe the device bound to the probe: devnos are dev_t values widened to
        /// 64 bits, get_size is in bytes and get_sectors counts sectors of get_sectorsize bytes.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_probe_get_devno(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_get_fd(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern long blkid_probe_get_offset(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern long blkid_probe_get_sectors(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern uint blkid_probe_get_sectorsize(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern long blkid_probe_get_size(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_probe_get_wholedisk_devno(IntPtr probe);

        /// <summary>
        /// off and len are byte positions; that range is excluded from later probing.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_hide_range(IntPtr probe, UInt64 off, UInt64 len);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_is_wholedisk(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_reset_buffers(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern void blkid_probe_reset_hints(IntPtr probe);

        /// <summary>
        /// Binds an already open descriptor; a size of 0 means the rest of the device from off.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_set_device(IntPtr probe, int fd, long off, long size);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_set_hint(IntPtr probe, string name, UInt64 value);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_set_sectorsize(IntPtr probe, uint sz);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_step_back(IntPtr probe);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern void blkid_reset_probe(IntPtr probe);

        /// <summary>
        /// Runs every enabled chain and keeps all results, returning a BLKID_PROBE code.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern Blkid.BLKID_PROBE blkid_do_fullprobe(IntPtr probe);
        /// <summary>
        /// Acts on the signature found by the preceding blkid_do_probe; a nonzero dryrun reports
        /// without erasing.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern int blkid_do_wipe(IntPtr probe, int dryrun);
        [DllImport(LIBBLKID)]
        public static extern int blkid_wipe_all(IntPtr probe);


        /// <summary>
        /// Returns BLKID_PROBE codes as int; call it in a loop to step through signatures one by
        /// one.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern int blkid_do_probe(IntPtr probe);

        /// <summary>
        /// Like fullprobe but returns AMBIGUOUS (-2) instead of choosing when several signatures
        /// conflict.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern Blkid.BLKID_PROBE blkid_do_safeprobe(IntPtr probe);

        /// <summary>
        /// num runs from 0 to blkid_probe_numof_values minus one; tag and value are C string
        /// pointers and length is a size_t.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_get_value(IntPtr probe, int num, out IntPtr tag, out IntPtr value, out UIntPtr length);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_has_value(IntPtr probe, string tag);

        /// <summary>
        /// Returns 0 when the probe holds a value for tag.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_lookup_value(IntPtr probe, string tag, out IntPtr value, out IntPtr length);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_numof_values(IntPtr probe);
        /// <summary>
        /// enable is a C boolean: nonzero turns the superblock chain on.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_enable_superblocks(IntPtr probe, int enable);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_known_fstype(string fstype);

        /// <summary>
        /// Enumerates supported filesystems: start idx at 0 and increase it until the call returns
        /// nonzero.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_superblocks_get_name(UIntPtr idx, out IntPtr name, out BLKID_USAGE usage);

        /// <summary>
        /// names is a C array of string pointers ending with IntPtr.Zero; the caller allocates the
        /// strings (for example with Marshal.StringToHGlobalAnsi) and frees them after the call.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_filter_superblocks_type(IntPtr probe, BLKID_FLTR flag, [In] IntPtr[] names);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_filter_superblocks_usage(IntPtr probe, BLKID_FLTR flag, Blkid.BLKID_USAGE usage);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_invert_superblocks_filter(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_reset_superblocks_filter(IntPtr probe);

        /// <summary>
        /// Call before probing so the chain reports the chosen values.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_set_superblocks_flags(IntPtr probe, Blkid.BLKID_SUBLKS flags);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_enable_partitions(IntPtr probe, int enable);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_set_partitions_flags(IntPtr probe, Blkid.BLKID_PARTS flags);

        /// <summary>
        /// Same null-terminated pointer array and allocation rule as
        /// blkid_probe_filter_superblocks_type.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_probe_filter_partitions_type(IntPtr probe, BLKID_FLTR flag, [In] IntPtr[] names);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_invert_partitions_filter(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_reset_partitions_filter(IntPtr probe);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_known_pttype(string pttype);

        /// <summary>
        /// Enumerates supported partition table types the same way as blkid_superblocks_get_name,
        /// from idx 0 until nonzero.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_partitions_get_name(UIntPtr idx, out IntPtr name);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_partition_get_name(IntPtr partition);

        [DllImport(LIBBLKID)]
        public static extern ulong blkid_partition_get_flags(IntPtr partition);

        [DllImport(LIBBLKID)]
        public static extern int blkid_partition_get_partno(IntPtr partition);

        /// <summary>
        /// Partition start and size are counted in 512-byte sectors.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern long blkid_partition_get_size(IntPtr partition);

        [DllImport(LIBBLKID)]
        public static extern long blkid_partition_get_start(IntPtr partition);

        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_partition_get_table(IntPtr partition);

        [DllImport(LIBBLKID)]
        public static extern int blkid_partition_get_type(IntPtr partition);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_partition_get_type_string(IntPtr partition);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_partition_get_uuid(IntPtr partition);

        [DllImport(LIBBLKID)]
        public static extern int blkid_partition_is_extended(IntPtr partition);

        [DllImport(LIBBLKID)]
        public static extern int blkid_partition_is_logical(IntPtr partition);

        [DllImport(LIBBLKID)]
        public static extern int blkid_partition_is_primary(IntPtr partition);

        /// <summary>
        /// n is a zero-based index below blkid_partlist_numof_partitions, whereas the by_partno
        /// variant takes the partition number itself.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_partlist_get_partition(IntPtr partlist, int n);

        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_partlist_get_partition_by_partno(IntPtr partlist, int n);

        [DllImport(LIBBLKID)]
        public static extern int blkid_partlist_numof_partitions(IntPtr partlist);

        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_partlist_devno_to_partition(IntPtr partlist, ulong devno);

        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_partlist_get_table(IntPtr partlist);

        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_parttable_get_id(IntPtr tab);

        [DllImport(LIBBLKID)]
        public static extern long blkid_parttable_get_offset(IntPtr tab);

        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_parttable_get_parent(IntPtr tab);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_parttable_get_type(IntPtr tab);

        /// <summary>
        /// Yields the partition list only after a probe with the partition chain enabled.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_probe_get_partitions(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern int blkid_probe_enable_topology(IntPtr probe, int enable);

        /// <summary>
        /// Yields the topology after a probe with blkid_probe_enable_topology turned on; the
        /// getters below read fields from it.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern IntPtr blkid_probe_get_topology(IntPtr probe);

        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_topology_get_alignment_offset(IntPtr tp);

        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_topology_get_dax(IntPtr tp);

        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_topology_get_diskseq(IntPtr tp);

        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_topology_get_logical_sector_size(IntPtr tp);

        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_topology_get_minimum_io_size(IntPtr tp);

        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_topology_get_optimal_io_size(IntPtr tp);

        [DllImport(LIBBLKID)]
        public static extern UInt64 blkid_topology_get_physical_sector_size(IntPtr tp);

        /// <summary>
        /// len is the destination buffer size in bytes and should not exceed the StringBuilder's
        /// capacity, which sizes the native buffer.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_encode_string(string str, [Out]System.Text.StringBuilder str_enc, UIntPtr len);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_safe_string(string str, [Out]StringBuilder str_safe, UIntPtr len);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern IntPtr blkid_devno_to_devname(ulong devno);

        /// <summary>
        /// Writes the whole-disk name into diskname, bounded by len, and its device number into
        /// diskdevno.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_devno_to_wholedisk(ulong dev,
            [Out] StringBuilder diskname,
            UIntPtr len,
            out ulong diskdevno);

        /// <summary>
        /// Returns the size in bytes of the device open on fd.
        /// </summary>
        [DllImport(LIBBLKID)]
        public static extern long blkid_get_dev_size(int fd);

        /// <summary>
        /// Returns the version as an integer and points the two out values at C strings.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_get_library_version(out IntPtr ver_string, out IntPtr date_string);

        /// <summary>
        /// Splits a NAME=value token into its two parts as C strings.
        /// </summary>
        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_parse_tag_string(string token, out IntPtr ret_type, out IntPtr ret_val);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_parse_version_string(string ver_string);

        [DllImport(LIBBLKID, CharSet = CharSet.Ansi)]
        public static extern int blkid_send_uevent(string devname, string action);

        /// <summary>
        /// The load runs only when Value is first read.
        /// </summary>
        private static readonly Lazy<IntPtr> _lib = new(
            () => NativeLibrary.Load("libblkid.so.1"));

    }
#pragma warning restore 1591
}
