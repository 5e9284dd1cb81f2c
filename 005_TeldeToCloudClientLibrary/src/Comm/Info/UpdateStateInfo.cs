/*
 * Tracks the state of the update process as a JSON-persisted storable. Setters compare under the
 * write lock, store a changed value and raise Changed outside the lock; an equal value returns
 * early with no event. Public getters with internal setters let outside code read the state while
 * only this library writes it. JsonProperty makes Newtonsoft serialize the internal properties as
 * well.
 */
using System;
using BelviRo.OmniStore;
using Newtonsoft.Json;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
	[Serializable]
	public class UpdateStateInfo : IStorable, ICloneable
	{
		[field: NonSerialized]
		public event IStorable.ChangedEventHandler Changed;
		private void OnChange()
		{
			Changed?.Invoke(this);
		}

		[NonSerialized]
		private object _writeLock = new object();
		public object WriteLock
		{
			get
			{
				// NonSerialized, so after binary deserialization it is null and is recreated
				// lazily here.
				return _writeLock ??= new object();
			}
		}

		private string _forceDownloadVersion;
		/// <summary>
		/// JsonProperty is needed for Newtonsoft to include an internal property; without it this
		/// value would not be persisted.
		/// </summary>
		[JsonProperty]
		internal string ForceDownloadVersion
		{
			get
			{
				return _forceDownloadVersion;
			}
			set
			{
				lock (WriteLock)
				{
					if (_forceDownloadVersion == value)
						return;

					_forceDownloadVersion = value;
				}

				OnChange();
			}
		}

		private string _cancelDownloadVersion;
		[JsonProperty]
		public string CancelDownloadVersion
		{
			get
			{
				return _cancelDownloadVersion;
			}
			internal set
			{
				lock (WriteLock)
				{
					if (_cancelDownloadVersion == value)
						return;

					_cancelDownloadVersion = value;
				}

				OnChange();
			}
		}

		/// <summary>
		/// A new instance starts in None, the zero value of this enum.
		/// </summary>
		public enum UpdatingStates
		{
			None,
			Downloading,
			WaitingToDownload,
			UpdateError,
			Installing
		}

		private UpdatingStates _updatingState;
		[JsonProperty]
		public UpdatingStates UpdatingState
		{
			get
			{
				return _updatingState;
			}
			internal set
			{
				lock (WriteLock)
				{
					if (_updatingState == value)
						return;

					_updatingState = value;
				}

				OnChange();
			}
		}

		private string _lastUpdateError;
		[JsonProperty]
		public string LastUpdateError
		{
			get
			{
				return _lastUpdateError;
			}
			internal set
			{
				lock (WriteLock)
				{
					if (_lastUpdateError == value)
						return;

					_lastUpdateError = value;
				}

				OnChange();
			}
		}
		
		private int _lastUpdateErrorCount;
		[JsonProperty]
		public int LastUpdateErrorCount
		{
			get
			{
				return _lastUpdateErrorCount;
			}
			internal set
			{
				lock (WriteLock)
				{
					if (_lastUpdateErrorCount == value)
						return;

					_lastUpdateErrorCount = value;
				}

				OnChange();
			}
		}

		private DateTime? _lastUpdateErrorTimeUtc;
		[JsonProperty]
		public DateTime? LastUpdateErrorTimeUtc
		{
			get
			{
				return _lastUpdateErrorTimeUtc;
			}
			internal set
			{
				lock (WriteLock)
				{
					// Lifted equality is true for two nulls and false for null against a time, so
					// first setting or clearing the time raises Changed.
					if (_lastUpdateErrorTimeUtc == value)
						return;

					_lastUpdateErrorTimeUtc = value;
				}

				OnChange();
			}
		}

		private double _downloadPercent;
		[JsonProperty]
		internal double DownloadPercent
		{
			get
			{
				return _downloadPercent;
			}
			set
			{
				lock (WriteLock)
				{
					// Exact floating-point comparison, so any difference in the percentage,
					// however small, raises Changed.
					if (_downloadPercent == value)
						return;

					_downloadPercent = value;
				}

				OnChange();
			}
		}

		private string _tempDirectory;
		[JsonProperty]
		internal string TempDirectory
		{
			get
			{
				return _tempDirectory;
			}
			set
			{
				lock (WriteLock)
				{
					if (_tempDirectory == value)
						return;

					_tempDirectory = value;
				}

				OnChange();
			}
		}

		private string _autoInstallingVersion;
		[JsonProperty]
		internal string AutoInstallingVersion
		{
			get
			{
				return _autoInstallingVersion;
			}
			set
			{
				lock (WriteLock)
				{
					if (_autoInstallingVersion == value)
						return;

					_autoInstallingVersion = value;
				}

				OnChange();
			}
		}

		private string _autoInstallingFailedVersion;
		/// <summary>
		/// Public to read, while the matching AutoInstallingFailedTime stays internal, though both
		/// are persisted.
		/// </summary>
		[JsonProperty]
		public string AutoInstallingFailedVersion
		{
			get
			{
				return _autoInstallingFailedVersion;
			}
			internal set
			{
				lock (WriteLock)
				{
					if (_autoInstallingFailedVersion == value)
						return;

					_autoInstallingFailedVersion = value;
				}

				OnChange();
			}
		}

		private DateTime? _autoInstallingFailedTime;
		[JsonProperty]
		internal DateTime? AutoInstallingFailedTime
		{
			get
			{
				return _autoInstallingFailedTime;
			}
			set
			{
				lock (WriteLock)
				{
					if (_autoInstallingFailedTime == value)
						return;

					_autoInstallingFailedTime = value;
				}

				OnChange();
			}
		}

		private int _downloadedFileMissingCount;
		[JsonProperty]
		internal int DownloadedFileMissingCount
		{
			get
			{
				return _downloadedFileMissingCount;
			}
			set
			{
				lock (WriteLock)
				{
					if (_downloadedFileMissingCount == value)
						return;

					_downloadedFileMissingCount = value;
				}

				OnChange();
			}
		}

		private bool _appBusy;
		[JsonProperty]
		public bool AppBusy
		{
			get
			{
				return _appBusy;
			}
			internal set
			{
				lock (WriteLock)
				{
					if (_appBusy == value)
						return;

					_appBusy = value;
				}

				OnChange();
			}
		}

		public object Clone()
		{
			lock (WriteLock)
			{
				// Shallow copy taken under the write lock so all fields come from one moment; the
				// strings and value types it copies cannot be changed through the copy.
				return this.MemberwiseClone();
			}
		}
	}
}
