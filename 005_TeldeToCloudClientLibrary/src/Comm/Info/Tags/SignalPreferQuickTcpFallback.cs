/*
 * A storable with no data fields of its own; it carries just the change event, a lazily recreated
 * write lock and a shallow clone taken under that lock.
 */
using BelviRo.OmniStore;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info.Tags
{
	[Serializable]
	public class SignalPreferQuickTcpFallback : IStorable, ICloneable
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
				return _writeLock ??= new object();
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
