/*
 * Wraps one VDS volume COM object. The constructor reads the volume properties, access paths,
 * file-system properties, GUID paths and the first plex's extents, and keeps the IVdsVolumeMF
 * interface for later calls. AddAccessPath, DeleteAccessPath, Mount and Resize go through that
 * interface and then read back whatever state they change. RefreshFreeSpace recomputes the
 * allocation-unit counts from the free-space figures of the first GUID path and raises
 * FreeSpace_Changed only when the free space actually moves. The ToString variants build display
 * and sort text from the shortest or first access path, the disk index and the label.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.Versioning;
using static CyriLio.Com.VdsCom;
using CyriLio.Extensions;
using CyriLio.Helpers;
using BelviRo;
using BelviRo.Extensions;

namespace CyriLio.Info.Vds
{
#pragma warning disable IDE0055
	[Serializable]
	[SupportedOSPlatform( "windows" )]
	[DebuggerDisplay( "{ToString()}" )]
	public class VdsVolume : ICloneable
	{
		public readonly VDS_VOLUME_PROP   VolumeProperties;
		public          VDS_PATH[]        AccessPaths     { get; private set; }
		public          VDS_VOLUME_PLEX_PROP PlexProperties  { get; private set; }
		public          VDS_DISK_EXTENT[] PlexDiskExtents { get; private set; }
		public          VDS_FILE_SYSTEM_PROP FileSystemProperties { get; private set; }
		public readonly VDS_PATH[]        VolumeGuidPaths; // Guid paths for this volume

		/// <summary>
		/// The interface is not serialized, so a deserialized copy holds null here.
		/// </summary>
		[NonSerialized]
		private IVdsVolumeMF _volumeMF;

		/// <summary>
		/// Unit size times unit count, for example 4096 × 1,000,000 = 4,096,000,000 bytes.
		/// </summary>
		public ulong Size => FileSystemProperties.ulAllocationUnitSize * FileSystemProperties.ullTotalAllocationUnits;

		public ulong FreeSpace => FileSystemProperties.ulAllocationUnitSize * FileSystemProperties.ullAvailableAllocationUnits;

		[field: NonSerialized]
		public event Action<VdsVolume> FreeSpace_Changed;


		public VdsVolume( IVdsVolume volume )
		{
			VolumeProperties = volume.GetProperties();
			_volumeMF        = (IVdsVolumeMF)volume;
			AccessPaths      = _volumeMF.GetAccessPaths();

			// File-system properties are read only for an online volume, and a failed read is
			// ignored, leaving the property at its default.
			if( VolumeProperties.status == VDS_VOLUME_STATUS.VDS_VS_ONLINE )
			{
				try
				{
					FileSystemProperties = _volumeMF.GetFileSystemProperties();
				}
				catch( Exception ) { }
			}

			// When the volume does not offer IVdsVolumeMF3, one GUID path is worked out from the
			// first access path, or the array is left empty.
			try
			{
				var volmf3       = (IVdsVolumeMF3)volume;
				VolumeGuidPaths = volmf3.GetVolumeGuidPathNames();
			}
			catch
			{
				if( AccessPaths != null && AccessPaths.Any() )
				{
					VolumeGuidPaths    = new VDS_PATH[ 1 ];
					VolumeGuidPaths[ 0 ].sAccessPath =
						Helpers.Volume.GetVolumeGuidPathForVolumeMountPoint( AccessPaths[ 0 ].sAccessPath );
				}
				else
				{
					VolumeGuidPaths = new VDS_PATH[ 0 ];
				}
			}

			// First throws if the volume has no plex.
			var plex = volume.EnumPlexes().First();
			PlexProperties  = plex.GetProperties();
			PlexDiskExtents = plex.EnumExtents();
		}


		/// <summary>
		/// Update the volume's space usage (e.g. how much space is free).
		/// </summary>
		/// <returns>True if the Free Space changed (so listeners were notified).</returns>
		public bool RefreshFreeSpace()
		{
			if( VolumeProperties.status == VDS_VOLUME_STATUS.VDS_VS_NO_MEDIA )
				return false;

			var freeSpaceBefore = FreeSpace;
			if( VolumeGuidPaths == null || VolumeGuidPaths.Length == 0 )
				return false;

			// The first output is thrown away; the total and available byte counts are turned back
			// into allocation units below.
			if( !Kernel32.GetDiskFreeSpaceEx( VolumeGuidPaths[ 0 ].sAccessPath,
				                              out _,
				                              out ulong totalSize,
				                              out ulong availBytes ) )
				return false;

			var fsproperties = FileSystemProperties;
			if( fsproperties.ulAllocationUnitSize == 0 )
			{
				// Unformatted volume
				return false;
			}

			// Integer division rounds down: 10,000 bytes with 4096-byte units gives 2 units, so
			// Size then reports 8192.
			fsproperties.ullTotalAllocationUnits     = totalSize / fsproperties.ulAllocationUnitSize;
			fsproperties.ullAvailableAllocationUnits = availBytes / fsproperties.ulAllocationUnitSize;
			FileSystemProperties = fsproperties;

			if( freeSpaceBefore != FreeSpace )
			{
				FreeSpace_Changed?.Invoke( this );
				return true;
			}

			return false;
		}


		/// <summary>
		/// Access paths are read again so the cached array matches the volume after the change.
		/// </summary>
		public void AddAccessPath( string path )
		{
			_volumeMF.AddAccessPath( path );
			AccessPaths = _volumeMF.GetAccessPaths();
		}


		public void DeleteAccessPath( string path, bool force )
		{
			_volumeMF.DeleteAccessPath( path, force );
			AccessPaths = _volumeMF.GetAccessPaths();
		}


		public void Mount()
		{
			_volumeMF.Mount();
		}


		public IEnumerable<VdsDiskT> GetVolumeDisks<VdsDiskT>( IEnumerable<VdsDiskT> allDisks )
			where VdsDiskT : VdsDisk
		{
			// The selection is deferred, so the extents are enumerated again for each disk tested
			// in Where.
			var volumeDiskIds = PlexDiskExtents.Select( pde => pde.diskId );
			return allDisks.Where( d => volumeDiskIds.Contains( d.DiskProperties2.Id ) ).ToArray();
		}

		public ulong QueryMaxReclaimableBytes()
		{
			IVdsVolumeShrink vol = (IVdsVolumeShrink)_volumeMF;
			return vol.QueryMaxReclaimableBytes();
		}

		/// <summary>
		/// VolumeProperties is readonly, so the online check further down uses the status taken at
		/// construction.
		/// </summary>
		public void Resize( ulong newSize )
		{
			// Sizes are compared against the volume's current properties, read again on each call.
			IVdsVolume vol = (IVdsVolume)_volumeMF;
			ulong currentSize = vol.GetProperties().ullSize;
			if( newSize == currentSize )
				return;

			if( newSize < currentSize )
			{
				IVdsVolumeShrink shrinkMf = (IVdsVolumeShrink)_volumeMF;
				// Going from 100 GiB to 80 GiB asks for 20 GiB, passed as both the desired and the
				// minimum amount.
				ulong            sizeNeeded = currentSize - newSize;
				shrinkMf.Shrink( sizeNeeded, sizeNeeded );
			}
			else
			{
				// Single throws unless the plex has exactly one extent, so extending works only on
				// a volume that sits on one disk.
				var diskInput = new VDS_INPUT_DISK {
					diskId   = PlexDiskExtents.Single().diskId,
					plexId   = PlexProperties.id,
					memberIdx = PlexDiskExtents.Single().memberIdx,
					ullSize  = newSize - currentSize
				};

				var diskInputArr = new []
				{
					diskInput
				};

				vol.Extend( diskInputArr, 1, out var vdsAsyncOut );
				// Blocks until the extend finishes, so the refresh below sees the new size.
				vdsAsyncOut.Wait();
			}

			if( VolumeProperties.status == VDS_VOLUME_STATUS.VDS_VS_ONLINE )
			{
				try
				{
					FileSystemProperties = _volumeMF.GetFileSystemProperties();
				}
				catch( Exception ) { }
			}

			var plex = vol.EnumPlexes().First();
			PlexProperties  = plex.GetProperties();
			PlexDiskExtents = plex.EnumExtents();
		}


		public override string ToString()
		{
			return VolumeProperties.ToString();
		}


		public string ToString( VdsDisk disk )
		{
			string volStr = "";
			if( AccessPaths != null && AccessPaths.Any() )
			{
				// The shortest path wins, so "C:\" comes before a longer folder mount point.
				volStr = AccessPaths.OrderBy( a => a.sAccessPath.Length ).First().sAccessPath;
			}
			else
			{
				if( disk == null )
					volStr = "Disk ?";
				else
					volStr = "Disk " + disk.DiskIndex;
			}


			if( string.IsNullOrWhiteSpace( FileSystemProperties.pwszLabel ) )
			{
				return "(" + volStr + ")";
			}
			else
			{
				return FileSystemProperties.pwszLabel + " (" + volStr + ")";
			}
		}


		public string ToMountPathSortString( VdsDisk disk )
		{
			string volStr = "";
			if( AccessPaths != null && AccessPaths.Any() )
			{
				volStr = AccessPaths.OrderBy( a => a.sAccessPath.Length ).First().sAccessPath;
			}
			else
			{
				if( disk == null )
					volStr = " Disk";
				else
					volStr = " Disk " + disk.DiskIndex.ToString( "0000" );
			}

			return volStr;
		}


		public string ToShortString( VdsDisk disk )
		{
			string volStr = "";
			if( AccessPaths != null && AccessPaths.Any() )
			{
				// Unlike ToString, this picks the alphabetically first path rather than the
				// shortest one.
				volStr = AccessPaths.OrderBy( a => a.sAccessPath ).First().sAccessPath;
			}
			else
			{
				if( disk == null )
					volStr = "Disk ?";
				else
					volStr = "Disk " + disk.DiskIndex;
			}

			// A label, when present, replaces the path entirely.
			if( string.IsNullOrWhiteSpace( FileSystemProperties.pwszLabel ) )
			{
				return volStr;
			}
			else
			{
				return FileSystemProperties.pwszLabel;
			}
		}


		public string ToShortString()
		{
			string volStr = "";
			if( AccessPaths != null && AccessPaths.Any() )
			{
				volStr = AccessPaths.OrderBy( a => a.sAccessPath ).First().sAccessPath;
			}
			else
			{
				// With no access path, the size is shown in binary units instead.
				volStr = Size.ToHumanSize(IsDecimal: false);
			}

			return volStr;
		}


		public string ToFileSystemString()
		{
			switch( FileSystemProperties.type )
			{
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_CDFS:	return "CDFS";
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_CSVFS:	return "CSVFS";
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_EXFAT:	return "ExFAT";
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_FAT:		return "FAT";
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_FAT32:	return "FAT32";
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_NTFS:	return "NTFS";
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_RAW:		return "RAW";
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_REFS:	return "ReFS";			
			case VDS_FILE_SYSTEM_TYPE.VDS_FST_UDF:		return "UDF";			
			default: return "[UNKNOWN]";
			}
		}


		/// <summary>
		/// The copy is shallow: arrays, the COM interface and the event handlers are shared with
		/// the original.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
#pragma warning restore IDE0055
}
