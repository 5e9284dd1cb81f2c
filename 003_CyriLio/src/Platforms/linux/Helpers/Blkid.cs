/*
 * Probes a Linux block device with libblkid through the NativeBlkid bindings and turns the
 * findings into a tree of managed result objects. ProbeDevice opens the whole disk read-only,
 * configures one probe, copies out its name/value tags and sizes, then hands the same probe and
 * descriptor to ProbePartitions. ProbePartitions works with GetPartition and ProbePartition to
 * point the probe at each partition's byte range in turn and to recurse into nested partition
 * tables, up to a fixed depth. The probe and descriptor are shared by every step and are freed
 * only when ProbeDevice returns or throws. The result classes keep raw tags in dictionaries and
 * derive typed values, UUIDs and global-uniqueness flags from them on each read.
 */
using Serilog;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

using NativeBlkid = CyriLio.Platforms.linux.Blkid;

namespace CyriLio.Platforms.linux.Helpers
{
    /// <summary>
    /// Holds no mutable state; each ProbeDevice call creates and frees its own probe and
    /// descriptor.
    /// </summary>
    [SupportedOSPlatform("linux")]
    public static class Blkid
    {
        /// <summary>
        /// Shared with the nested result classes, whose typed getters log a warning here for tag
        /// values that match no enum member.
        /// </summary>
        private static readonly ILogger _logger = Log.ForContext(typeof(Blkid));

        /// <summary>
        /// Deepest nesting of partition tables that ProbePartitions follows; ProbeDevice starts at
        /// depth 1, so levels 1 through 16 are read and a 17th is skipped with a warning.
        /// </summary>
        private const int ProbePartitionDepthMax = 16;

        #region Data Structures

        /// <summary>
        /// Member names are matched case-insensitively against the TYPE tag string, so a name must
        /// spell the tag exactly apart from case, and a tag matching none becomes Other. Values
        /// follow declaration order after Other = 0, so inserting a member renumbers every member
        /// after it.
        /// </summary>
        public enum TypeValues
        {
            Other = 0,              // Not included in blkid's type list
            
            // Disk types.
            adaptec_raid_member,
            apfs,
            bcache,
            bcachefs,
            befs,
            bfs,
            BitLocker,
            ceph_bluestore,
            btrfs,
            cramfs,
            cs_fvault2,
            ddf_raid_member,
            drbd,
            drbdmanage_control_volume,
            drbdproxy_datalog,
            erofs,
            exfat,
            exfs,
            jbd,
            ext2,
            ext3,
            ext4,
            ext4dev,
            f2fs,
            gfs,
            gfs2,
            hfs,
            hfsplus,
            hpt45x_raid_member,
            hpt37x_raid_member,
            hpfs,
            iso9660,
            isw_raid_member,
            jfs,
            jmicron_raid_member,
            linux_raid_member,
            lsi_mega_raid_member,
            crypto_LUKS,
            LVM2_member,
            LVM1_member,
            DM_snapshot_cow,
            DM_verity_hash,
            DM_integrity,
            minix,
            mpool,
            nss,
            nilfs2,
            ntfs,
            nvidia_raid_member,
            ocfs,
            ocfs2,
            oracleasm,
            promise_fasttrack_raid_member,
            ReFS,
            reiserfs,
            reiser4,
            romfs,
            silicon_medley_raid_member,
            squashfs,
            squashfs3,
            stratis,
            swap,
            swsuspend,
            xenix,
            sysv,
            ubi,
            ubifs,
            udf,
            ufs,
            vdo,
            vfat,
            via_raid_member,
            VMFS,
            VMFS_volume_member,
            vxfs,
            xfs,
            xfs_external_log,
            zfs_member,
            zonefs
        }

        // Globally unique types based on https://uapi-group.org/specifications/specs/discoverable_partitions_specification/#add-a-gpt-partition-type-for-your-filesystem
        // More context here https://github.com/util-linux/util-linux/issues/2257#issuecomment-1807904052
        private static bool IsGloballyUniqueType(TypeValues typeValue) => typeValue switch
        {
            TypeValues.apfs or 
            TypeValues.bcache or 
            TypeValues.BitLocker or 
            TypeValues.btrfs or 
            TypeValues.crypto_LUKS or 
            TypeValues.cs_fvault2 or 
            TypeValues.DM_verity_hash or 
            TypeValues.drbdproxy_datalog or 
            TypeValues.erofs or 
            TypeValues.exfs or 
            TypeValues.ext2 or 
            TypeValues.ext3 or 
            TypeValues.ext4 or 
            TypeValues.ext4dev or 
            TypeValues.f2fs or 
            TypeValues.gfs or 
            TypeValues.gfs2 or 
            TypeValues.hfs or 
            TypeValues.hfsplus or 
            TypeValues.jbd or 
            TypeValues.jfs or 
            TypeValues.linux_raid_member or 
            TypeValues.LVM1_member or 
            TypeValues.LVM2_member or 
            TypeValues.mpool or 
            TypeValues.nss or 
            TypeValues.nilfs2 or 
            TypeValues.ocfs or 
            TypeValues.ocfs2 or 
            TypeValues.reiserfs or 
            TypeValues.reiser4 or 
            TypeValues.swap or 
            TypeValues.swsuspend or 
            TypeValues.ubifs or 
            TypeValues.vdo or 
            TypeValues.VMFS or 
            TypeValues.xfs or
            TypeValues.zonefs => true,
            _ => false,
        };

        /// <summary>
        /// Whole-disk result: the raw tags from the first probe, the disk's sizes, and the
        /// partition results beneath it. Every typed property is recomputed from Tags on each read.
        /// </summary>
        public class ProbeResult
        {
            /// <summary>
            /// Parsed case-insensitively from the PTTYPE tag; a value that matches no member maps
            /// to Other.
            /// </summary>
            public enum PartitionTableTypes
            {
                Other = 0,

                aix,
                atari,
                bsd,
                freebsd,
                netbsd,
                openbsd,
                dos,
                gpt,
                PMBR,
                mac,
                minix,
                sgi,
                solaris,
                sun,
                ultrix,
                unixware
            }

            /// <summary>
            /// Filled from blkid_probe_get_sectors and always greater than zero once ProbeDevice
            /// returns.
            /// </summary>
            public ulong SectorCount { get; set; }

            /// <summary>
            /// Size in bytes from blkid_probe_get_size; for example, 1,000,204,886,016 bytes go
            /// with 1,953,525,168 sectors of 512 bytes.
            /// </summary>
            public ulong Size { get; set; }

            /// <summary>
            /// Three outcomes: null when there is no PTTYPE tag, Other with a warning on every read
            /// when the tag names no member, and otherwise the parsed member.
            /// </summary>
            public PartitionTableTypes? PartitionTableType
            {
                get
                {
                    if (Tags.TryGetValue("PTTYPE", out var ptTypeValue))
                    {
                        if (Enum.TryParse<PartitionTableTypes>(ptTypeValue, true, out var ptType))
                        {
                            return ptType;
                        }
                        else
                        {
                            _logger.Warning("Unknown PTTYPE tag. (ptType={ptType})", ptTypeValue);
                            return PartitionTableTypes.Other;
                        }
                    }
                    else
                    {
                        return null;
                    }
                }
            }

            /// <summary>
            /// Same three-way rule as PartitionTableType, applied to the TYPE tag found by
            /// superblock probing.
            /// </summary>
            public TypeValues? SuperBlockType
            {
                get
                {
                    if (Tags.TryGetValue("TYPE", out var typeValue))
                    {
                        if (Enum.TryParse<TypeValues>(typeValue, true, out var type))
                        {
                            return type;
                        }
                        else
                        {
                            _logger.Warning("Unknown TYPE tag. (type={type})", typeValue);
                            return TypeValues.Other;
                        }
                    }
                    else
                    {
                        return null;
                    }
                }
            }

            /// <summary>
            ///     Partition table UUID (only if PartitionTableType is gpt)
            ///     See https://en.wikipedia.org/wiki/GUID_Partition_Table
            /// </summary>
            public string? PartitionTableUUID => Tags.GetValueOrDefault("PTUUID");

            /// <summary>
            ///     Superblock UUID (e.g. fs_uuid)
            ///     See https://superuser.com/questions/274731/uuid-standards-for-file-systems
            /// </summary>
            public string? SuperBlockUUID => Tags.GetValueOrDefault("UUID");

            /// <summary>
            ///     Is <see cref="PartitionTableUUID" /> globally unique
            /// </summary>
            public bool IsGloballyUniquePartitionTableUUID =>
                PartitionTableType switch
                {
                    PartitionTableTypes.gpt => PartitionTableUUID != null,
                    _ => false,
                };

            /// <summary>
            ///     Is <see cref="SuperBlockUUID" /> globally unique
            /// </summary>
            public bool IsGloballyUniqueSuperBlockUUID => SuperBlockType is { } typeValue && IsGloballyUniqueType(typeValue) && SuperBlockUUID != null;

            /// <summary>
            /// Filled by ProbeDevice in probe order; when a name repeats, the first value stays.
            /// </summary>
            public Dictionary<string, string> Tags { get; } = new();

            /// <summary>
            /// Top-level partitions from the disk's own table; empty when partition probing is off
            /// or no table is found.
            /// </summary>
            public List<PartitionProbeResult> Partitions { get; } = new();
        }

        /// <summary>
        /// Result for one partition entry; its own Partitions list holds the entries of any table
        /// found inside this partition's range.
        /// </summary>
        public class PartitionProbeResult
        {
            /// <summary>
            /// Number reported by blkid_partition_get_partno, which can differ from the entry's
            /// index in the partition list.
            /// </summary>
            public int PartitionNumber { get; set; }

            /// <summary>
            /// Byte offset computed by GetPartition as start sector times 512; for example, sector
            /// 2048 gives 1,048,576.
            /// </summary>
            public long Offset { get; set; }

            /// <summary>
            /// Byte length (sector count times 512), used together with Offset to narrow the probe
            /// in ProbePartition.
            /// </summary>
            public long Size { get; set; }

            /// <summary>
            ///     Partition UUID (only if TYPE is gpt)
            ///     See https://en.wikipedia.org/wiki/GUID_Partition_Table
            /// </summary>
            public string? PartitionUUID => Tags.GetValueOrDefault("PARTUUID");

            /// <summary>
            ///     Superblock UUID (e.g. fs_uuid)
            ///     See https://superuser.com/questions/274731/uuid-standards-for-file-systems
            /// </summary>
            public string? UUID => Tags.GetValueOrDefault("UUID");

            /// <summary>
            /// Same null, Other or member rule as ProbeResult.SuperBlockType, applied to this
            /// partition's TYPE tag.
            /// </summary>
            public TypeValues? Type
            {
                get
                {
                    if (Tags.TryGetValue("TYPE", out var typeValue))
                    {
                        if (Enum.TryParse<TypeValues>(typeValue, true, out var type))
                        {
                            return type;
                        }
                        else
                        {
                            _logger.Warning("Unknown TYPE tag. (type={type})", typeValue);
                            return TypeValues.Other;
                        }
                    }
                    else
                    {
                        return null;
                    }
                }
            }

            /// <summary>
            ///     Is <see cref="UUID" /> globally unique
            /// </summary>
            public bool IsGloballyUniqueUUID =>
                Type is { } typeValue &&
                    IsGloballyUniqueType(typeValue) &&
                    UUID != null;

            /// <summary>
            /// Starts with PARTUUID when GetPartition found one; probe values are added after it,
            /// and a name that already exists keeps its earlier value.
            /// </summary>
            public Dictionary<string, string> Tags { get; } = new();

            public List<PartitionProbeResult> Partitions { get; } = new();
        }

        /// <summary>
        /// These defaults, used when ProbeDevice receives null, enable superblock, partition and
        /// topology probing.
        /// </summary>
        public class ProbeDeviceOptions
        {
            /// <summary>
            /// Null skips both enabling the superblock chain and setting its flags; any other value
            /// is passed unchanged to blkid_probe_set_superblocks_flags.
            /// </summary>
            public NativeBlkid.BLKID_SUBLKS? SuperBlockProbeFlags { get; set; } = NativeBlkid.BLKID_SUBLKS.DEFAULT;
            /// <summary>
            /// Also decides whether ProbeDevice walks the partitions at all after the first probe.
            /// </summary>
            public bool PartitionProbing { get; set; } = true;
            public bool TopologyProbing { get; set; } = true;
        }

        #endregion

        /// <summary>
        /// Throws on any failure in setup or in the whole-disk probe, but problems inside
        /// partitions only log warnings, so a returned result can have partial or empty Partitions
        /// lists.
        /// </summary>
        public static ProbeResult ProbeDevice(string devicePath, ProbeDeviceOptions? options = null)
        {
            options ??= new ProbeDeviceOptions();

            var probeResult = new ProbeResult();

            // The descriptor must stay open for the whole walk, because every nested probe reads
            // through it.
            var fd = Handles.OpenHandle(devicePath, isReadOnly: true);
            if (fd.IsInvalid)
            {
                throw new Exception($"Failed to open device. (DevicePath={devicePath})");
            }

            var probe = NativeBlkid.blkid_new_probe();
            if (probe == IntPtr.Zero)
            {
                // The try block has not started yet, so the descriptor is closed here by hand
                // before throwing.
                fd.Dispose();
                throw new Exception($"Failed to create probe. (DevicePath={devicePath})");
            }

            try
            {
                // Offset 0 and size 0 make libblkid probe the whole device.
                if (NativeBlkid.blkid_probe_set_device(probe, (int)fd.DangerousGetHandle(), 0, 0) != 0)
                {
                    throw new Exception($"Failed to set device for probe. (DevicePath={devicePath})");
                }

                // Rejects devices that are not whole disks, so the walk always starts from a disk
                // and finds its partition table itself.
                if (NativeBlkid.blkid_probe_is_wholedisk(probe) == 0)
                {
                    throw new Exception($"Device is not a whole disk. (DevicePath={devicePath})");
                }

                if (options.SuperBlockProbeFlags != null)
                {
                    if (NativeBlkid.blkid_probe_enable_superblocks(probe, 1) != 0)
                    {
                        throw new Exception($"Failed to enable superblocks. (DevicePath={devicePath})");
                    }

                    if (NativeBlkid.blkid_probe_set_superblocks_flags(probe, options.SuperBlockProbeFlags.Value) != 0)
                    {
                        throw new Exception($"Failed to set superblocks flags. (DevicePath={devicePath})");
                    }
                }

                // Must be enabled before blkid_do_safeprobe, because ProbePartitions depends on
                // the partition list this chain produces.
                if (options.PartitionProbing)
                {
                    if (NativeBlkid.blkid_probe_enable_partitions(probe, 1) != 0)
                    {
                        throw new Exception($"Failed to enable partitions. (devicePath={devicePath})");
                    }
                }

                if (options.TopologyProbing)
                {
                    if (NativeBlkid.blkid_probe_enable_topology(probe, 1) != 0)
                    {
                        throw new Exception($"Failed to enable topology. (DevicePath={devicePath})");
                    }
                }

                // Only negative codes throw; a return of 1, meaning nothing was detected, carries
                // on and leaves Tags empty.
                var probeResultCode = NativeBlkid.blkid_do_safeprobe(probe);
                if (probeResultCode < 0)
                {
                    throw new Exception($"Failed to probe device. (DevicePath={devicePath}, ProbeResult={probeResultCode})");
                }

                // Tags are copied out now because ProbePartition later points this same probe at
                // other ranges, which replaces its values.
                var valueCount = NativeBlkid.blkid_probe_numof_values(probe);
                for (int i = 0; i < valueCount; i++)
                {
                    // A failed read of any value aborts the whole probe here, whereas
                    // ProbePartition skips such a value and goes on.
                    if (NativeBlkid.blkid_probe_get_value(probe, i, out nint namePtr, out nint dataPtr, out nuint sizePtr) != 0)
                    {
                        throw new Exception($"Failed to get {i}th value. (DevicePath={devicePath})");
                    }

                    var name = Marshal.PtrToStringUTF8(namePtr);
                    var data = Marshal.PtrToStringUTF8(dataPtr);
                    // A null name or value is logged and skipped; a repeated name keeps its first
                    // value.
                    if (name != null && data != null)
                    {
                        if (!probeResult.Tags.TryAdd(name, data))
                        {
                            _logger.Warning("Failed to add {i}th tag to dictionary. (DevicePath={devicePath}, Tag={tag}, Value={value})", i, devicePath, name, data);
                        }
                    }
                    else
                    {
                        _logger.Warning("Failed to get {i}th tag. (DevicePath={devicePath})", i, devicePath);
                    }
                }

                // Read before the partition walk for the same reason as the tags: after it, the
                // probe describes a partition range, not the disk.
                var sectorCount = NativeBlkid.blkid_probe_get_sectors(probe);
                if (sectorCount <= 0)
                {
                    throw new Exception($"Failed to get sector count. (DevicePath={devicePath})");
                }
                probeResult.SectorCount = (ulong)sectorCount;

                var size = NativeBlkid.blkid_probe_get_size(probe);
                if (size <= 0)
                {
                    throw new Exception($"Failed to get size. (DevicePath={devicePath})");
                }
                probeResult.Size = (ulong)size;

                // Reading the typed properties here re-parses the tags, so an unknown TYPE or
                // PTTYPE also logs its warning at this point.
                _logger.Debug(
                    "Probed device {DevicePath}.\r\n" +
                    "  (SectorCount={SectorCount:#,0}, Size={Size:#,0})\r\n" +
                    "  (IsGloballyUniquePartitionTableUUID={IsGloballyUniquePartitionTableUUID}, PartitionTableType={PartitionTableType}, PartitionTableUUID={PartitionTableUUID})\r\n" +
                    "  (IsGloballyUniqueSuperBlockUUID={IsGloballyUniqueSuperBlockUUID}, SuperBlockType={SuperBlockType}, SuperBlockUUID={SuperBlockUUID})\r\n" +
                    "  (Tags={Tags})",
                    devicePath, 
                    probeResult.SectorCount, probeResult.Size,
                    probeResult.IsGloballyUniquePartitionTableUUID, probeResult.PartitionTableType, probeResult.PartitionTableUUID,
                    probeResult.IsGloballyUniqueSuperBlockUUID, probeResult.SuperBlockType, probeResult.SuperBlockUUID,
                    probeResult.Tags);

                // Builds the tree into probeResult.Partitions by depth-first recursion that starts
                // at depth 1.
                if (options.PartitionProbing)
                {
                    ProbePartitions(devicePath, probe, fd, probeResult.Partitions); // recursive
                }

                return probeResult;
            }
            finally
            {
                // Runs on both return and throw; the probe is released while the descriptor it
                // reads from is still open.
                NativeBlkid.blkid_free_probe(probe);
                fd.Dispose();
            }
        }

        /// <summary>
        /// Reads the partition list for whatever range the probe covers now, adds one result per
        /// readable entry to the given list, then probes each entry. A missing list, a failed count
        /// or the depth limit ends it quietly.
        /// </summary>
        private static void ProbePartitions(string devicePath, IntPtr probe, SafeHandle fd, List<PartitionProbeResult> partitionProbeResults, int probeDepth = 1)
        {
            // For example, a disk's table is at depth 1 and a table inside one of its partitions
            // is at depth 2; at depth 17 nothing is read.
            if (probeDepth > ProbePartitionDepthMax)
            {
                _logger.Warning("Maximum partition probe depth exceeded. (DevicePath={DevicePath}, ProbeDepth={ProbeDepth})", devicePath, probeDepth);
                return;
            }

            var partitionList = NativeBlkid.blkid_probe_get_partitions(probe);
            // A null list is normal for a range with no partition table, so this is logged only at
            // debug level.
            if (partitionList == IntPtr.Zero)
            {
                _logger.Debug("No partition information available. (DevicePath={DevicePath}, ProbeDepth={ProbeDepth})", devicePath, probeDepth);
                return;
            }

            var n = NativeBlkid.blkid_partlist_numof_partitions(partitionList);
            // A negative count is an error from libblkid; zero simply gives an empty loop.
            if (n < 0)
            {
                _logger.Warning("Failed to get number of partitions. (DevicePath={DevicePath}, ProbeDepth={ProbeDepth})", devicePath, probeDepth);
                return;
            }

            _logger.Debug("Found {N} partitions. (DevicePath={DevicePath}, ProbeDepth={ProbeDepth})", n, devicePath, probeDepth);

            // Every entry is copied out before any is probed, because ProbePartition calls
            // blkid_probe_set_device on the shared probe, after which the list returned above
            // can't be relied on.
            var partitionProbeQueue = new Queue<PartitionProbeResult>();

            for (int i = 0; i < n; i++)
            {
                var partitionProbeResult = GetPartition(devicePath, probe, fd, partitionList, i);
                if (partitionProbeResult == null)
                {
                    // Unreadable entries are skipped, so positions in the caller's list may not
                    // match entry indexes.
                    continue;
                }

                partitionProbeQueue.Enqueue(partitionProbeResult);
                partitionProbeResults.Add(partitionProbeResult);
            }

            // Each partition is probed and fully recursed into before the next sibling is
            // dequeued, so the walk is depth-first.
            while (partitionProbeQueue.Count > 0)
            {
                var partitionProbeResult = partitionProbeQueue.Dequeue();
                ProbePartition(devicePath, probe, fd, partitionProbeResult, probeDepth); // recursive
            }
        }

        /// <summary>
        /// Builds a result from one list entry using only the table's own data, without changing
        /// the probe's range; returns null with a warning when the entry can't be read.
        /// </summary>
        private static PartitionProbeResult? GetPartition(string devicePath, IntPtr probe, SafeHandle fd, IntPtr ls, int index)
        {
            var partition = NativeBlkid.blkid_partlist_get_partition(ls, index);
            if (partition == IntPtr.Zero)
            {
                _logger.Warning("Failed to get {I}th partition. (DevicePath={DevicePath})", index, devicePath);
                return null;
            }

            var partitionNumber = NativeBlkid.blkid_partition_get_partno(partition);
            var start = NativeBlkid.blkid_partition_get_start(partition) * 512; // always 512 bytes - https://github.com/systemd/systemd/issues/8372
            // Scaled the same way as the start; for example, 409,600 sectors give 209,715,200
            // bytes.
            var size = NativeBlkid.blkid_partition_get_size(partition) * 512;

            var result = new PartitionProbeResult
            {
                PartitionNumber = partitionNumber,
                Offset = start,
                Size = size,
            };
            // Only the partition table holds this UUID (GPT), so probing the partition's range never gives it.
            if (Marshal.PtrToStringUTF8(NativeBlkid.blkid_partition_get_uuid(partition)) is { } partitionUuid)
                result.Tags["PARTUUID"] = partitionUuid;
            return result;
        }

        /// <summary>
        /// Narrows the shared probe to this partition's byte range on the same descriptor, reads
        /// its tags into result, then looks for a nested table one level deeper. Any failure logs
        /// and returns, leaving result with only what GetPartition stored.
        /// </summary>
        private static void ProbePartition(string devicePath, IntPtr probe, SafeHandle fd, PartitionProbeResult result, int probeDepth)
        {
            // Uses result's byte Offset and Size on the descriptor that ProbeDevice opened for the
            // disk.
            if (NativeBlkid.blkid_probe_set_device(probe, (int)fd.DangerousGetHandle(), result.Offset, result.Size) != 0)
            {
                _logger.Warning("Failed to set device for partition probe. (DevicePath={DevicePath}, PartitionNumber={PartitionNumber}, ProbeDepth={ProbeDepth})", devicePath, result.PartitionNumber, probeDepth);
                return;
            }

            // As in ProbeDevice, a positive code still carries on and may leave only PARTUUID in
            // the tags.
            var probeResultCode = NativeBlkid.blkid_do_safeprobe(probe);
            if (probeResultCode < 0)
            {
                _logger.Warning("Failed to probe device. (DevicePath={DevicePath}, ProbeResult={ProbeResult}, ProbeDepth={ProbeDepth})", devicePath, probeResultCode, probeDepth);
                return;
            }

            var valueCount = NativeBlkid.blkid_probe_numof_values(probe);
            for (int i = 0; i < valueCount; i++)
            {
                // Unlike ProbeDevice, an unreadable value is skipped so the remaining tags are
                // still collected.
                if (NativeBlkid.blkid_probe_get_value(probe, i, out nint namePtr, out nint dataPtr, out nuint sizePtr) != 0)
                {
                    _logger.Warning("Failed to get {I}th value.  (DevicePath={DevicePath}, ProbeDepth={ProbeDepth})", i, devicePath, probeDepth);
                    continue;
                }

                var name = Marshal.PtrToStringUTF8(namePtr);
                var data = Marshal.PtrToStringUTF8(dataPtr);
                if (name != null && data != null)
                {
                    // A name that is already present keeps its existing value, and the conflict is
                    // logged.
                    if (!result.Tags.TryAdd(name, data))
                    {
                        _logger.Warning("Failed to add {I}th tag to dictionary. (DevicePath={DevicePath}, Tag={Tag}, Value={Value}, ProbeDepth={ProbeDepth})", i, devicePath, name, data, probeDepth);
                        continue;
                    }
                }
                else
                {
                    _logger.Warning("Failed to get {I}th tag. (DevicePath={DevicePath}, ProbeDepth={ProbeDepth})", i, devicePath, probeDepth);
                    continue;
                }
            }

            // Reading Type and IsGloballyUniqueUUID here re-parses TYPE and may log the
            // unknown-type warning.
            _logger.Debug(
                "Probed partition {PartitionNumber} of device {DevicePath}.\r\n" +
                "  (Offset={Offset:#,0}, Size={Size:#,0})\r\n" +
                "  (Type={Type}, UUID={UUID}, IsGloballyUniqueUUID={IsGloballyUniqueUUID}, PartitionUUID={PartitionUUID})\r\n" +
                "  (ProbeDepth={ProbeDepth})\r\n" +
                "  (Tags={Tags})",
                result.PartitionNumber, devicePath,
                result.Offset, result.Size,
                result.Type, result.UUID, result.IsGloballyUniqueUUID, result.PartitionUUID,
                probeDepth,
                result.Tags);

            // Recursion comes after this partition's tags are stored, because the next level
            // points the probe at other ranges again.
            ProbePartitions(devicePath, probe, fd, result.Partitions, probeDepth + 1); // recursive
        }
    }
}
