/*
 * Keeps when the probe last ran and whether access was granted; a false PermissionGranted
 * alongside a null PermissionProbedAtUtc is just the default state. Each setter calls OnChanged,
 * outside WriteLock, only when its value changes.
 */
using BelviRo.Info;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner.Permissions
{
	/// <summary>
	/// Persisted probe result for macOS Full Disk Access.
	/// </summary>
	public class MacOSFullDiskAccessStateInfo : StorableInfo
	{
		DateTime? _permissionProbedAtUtc;
		public DateTime? PermissionProbedAtUtc
		{
			get => _permissionProbedAtUtc;
			set
			{
				lock (WriteLock)
				{
					if (_permissionProbedAtUtc == value)
						return;

					_permissionProbedAtUtc = value;
				}

				OnChanged();
			}
		}

		bool _permissionGranted;
		public bool PermissionGranted
		{
			get => _permissionGranted;
			set
			{
				lock (WriteLock)
				{
					if (_permissionGranted == value)
						return;

					_permissionGranted = value;
				}

				OnChanged();
			}
		}
	}
}
