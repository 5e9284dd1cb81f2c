/*
 * Holds update-availability details as a storable. Each setter compares under the write lock,
 * stores only a different value and then raises Changed outside the lock, so repeated assignments
 * stay silent.
 */
using System;
using BelviRo.OmniStore;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info.Tags
{
	[Serializable]
	public class UpdateAvailableTag : IStorable, ICloneable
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
				// Recreated on demand because NonSerialized fields come back null after binary
				// deserialization.
				return _writeLock ??= new object();
			}
		}

		private string _latestVersion;
		public string LatestVersion
		{
			get
			{
				return _latestVersion;
			}
			set
			{
				lock (WriteLock)
				{
					// Returning inside the lock skips OnChange, so assigning the current value
					// raises no event; string equality here compares contents.
					if (_latestVersion == value)
						return;

					_latestVersion = value;
				}

				OnChange();
			}
		}

		private string _whatsNewUrl;
		public string WhatsNewUrl
		{
			get
			{
				return _whatsNewUrl;
			}
			set
			{
				lock (WriteLock)
				{
					if (_whatsNewUrl == value)
						return;

					_whatsNewUrl = value;
				}

				OnChange();
			}
		}

		private bool _rebootRequired;
		public bool RebootRequired
		{
			get
			{
				return _rebootRequired;
			}
			set
			{
				lock (WriteLock)
				{
					if (_rebootRequired == value)
						return;

					_rebootRequired = value;
				}

				OnChange();
			}
		}

		public object Clone()
		{
			lock (WriteLock)
			{
				return this.MemberwiseClone();
			}
		}
	}
}
