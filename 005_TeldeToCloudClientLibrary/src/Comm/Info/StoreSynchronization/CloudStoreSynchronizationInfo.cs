/*
 * Bundles the synchronization bookkeeping for one stored entry into a storable. Each persisted
 * property write takes the write lock, stores the value and then raises Changed outside the lock,
 * so handlers never run while the lock is held. Reads take no lock. The in-memory TouchedAtUtc is
 * left out of serialization and raises no event.
 */
using BelviRo.OmniStore;
using Newtonsoft.Json;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info.StoreSynchronization
{
	[Serializable]
	internal class CloudStoreSynchronizationInfo : IStorable, ICloneable
	{
		[NonSerialized]
		private object _writeLock = new object();
		public object WriteLock
		{
			get
			{
				// Field initializers don't run on binary deserialization, so a NonSerialized lock
				// comes back null and is recreated here on first use.
				return _writeLock ??= new object();
			}
		}

		[field: NonSerialized]
		public event IStorable.ChangedEventHandler Changed;
		private void OnChange()
		{
			Changed?.Invoke(this);
		}

		private string _key;
		public string Key
		{
			get
			{
				return _key;
			}
			set
			{
				lock (WriteLock)
				{
					_key = value;
				}

				// Raised on every write, including one that stores the same value again, because
				// no setter here compares old and new values.
				OnChange();
			}
		}

		private string _parentKey;
		public string ParentKey
		{
			get
			{
				return _parentKey;
			}
			set
			{
				lock (WriteLock)
				{
					_parentKey = value;
				}

				OnChange();
			}
		}

		private string _type;
		public string Type
		{
			get
			{
				return _type;
			}
			set
			{
				lock (WriteLock)
				{
					_type = value;
				}

				OnChange();
			}
		}

		private ulong? _cloudRevision;
		public ulong? CloudRevision
		{
			get
			{
				return _cloudRevision;
			}
			set
			{
				lock (WriteLock)
				{
					_cloudRevision = value;
				}

				OnChange();
			}
		}

		/// <summary>
		/// A fresh instance starts with a new random id.
		/// </summary>
		private Guid _changeId = Guid.NewGuid();
		public Guid ChangeId
		{
			get
			{
				return _changeId;
			}
			set
			{
				lock (WriteLock)
				{
					_changeId = value;
				}

				OnChange();
			}
		}

		private string _groupKey;
		public string GroupKey
		{
			get
			{
				return _groupKey;
			}
			set
			{
				lock (WriteLock)
				{
					_groupKey = value;
				}

				OnChange();
			}
		}

		private DateTime? _expiresAtUtc;
		public DateTime? ExpiresAtUtc
		{
			get
			{
				return _expiresAtUtc;
			}
			set
			{
				lock (WriteLock)
				{
					_expiresAtUtc = value;
				}

				OnChange();
			}
		}

		[NonSerialized]
		private DateTime _touchedAtUtc = DateTime.UtcNow;
		[JsonIgnore]
		public DateTime TouchedAtUtc
		{
			get
			{
				return _touchedAtUtc;
			}
			set
			{
				// Unlike the other setters, this one raises no Changed event.
				lock (WriteLock)
				{
					_touchedAtUtc = value;
				}
			}
		}

		public CloudStoreSynchronizationInfo CloneMe()
		{
			lock (WriteLock)
			{
				// Shallow copy taken under the lock so the fields are read in one consistent
				// state.
				return (CloudStoreSynchronizationInfo)this.MemberwiseClone();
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
