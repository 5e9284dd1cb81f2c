/*
 * Keeps block ranges keyed by start offset, each with a condition, retry count and check date. It
 * offers union, difference, merging of adjacent compatible ranges, condition filters and
 * offset-to-index lookup, all under one private lock. Union first cuts overlaps with Difference,
 * so the newest range wins for the bytes it covers. Changes are announced on the static OnChanged
 * sender after each public call or, for work batched through a DiskRangesChangeContext, once when
 * that context is disposed.
 */
using BelviRo.Actions;
using BelviRo.Messaging;
using Newtonsoft.Json;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner.Ranges
{
	[JsonObject(MemberSerialization.OptIn)]
	public class BlockDeviceRanges : ICloneable, IEquatable<BlockDeviceRanges>
	{
		public static BlockDeviceRanges GetEmpty()
		{
			return new BlockDeviceRanges();
		}

		/// <summary>
		/// Sorted by start offset; Compact, IndexOf and Equals all depend on this order.
		/// </summary>
		[JsonProperty]
		private readonly SortedDictionary<long, BlockDeviceRange> _ranges = new SortedDictionary<long, BlockDeviceRange>();
		readonly object _lock = new object();

		[JsonConstructor]
		public BlockDeviceRanges()
		{
			// Needs to be initialized on construction, otherwise the [JsonProperty] initialization won't happen first and
			// will overwrite the initialization made here.
			_sendOnChangedAction = new RepeatableAction(() => OnChanged.SendMessage(this), 100, 500);
		}

		/// <summary>
		/// Later inputs override earlier ones where they overlap; one Compact at the end merges
		/// neighbours, and no notification is sent.
		/// </summary>
		public BlockDeviceRanges(IEnumerable<BlockDeviceRange> ranges)
			: this()
		{
			foreach (BlockDeviceRange range in ranges)
				Union(range, compactRanges: false, noRaiseChanges: true);
			Compact(noRaiseChanges: true);
		}

		/// <summary>
		/// Gaps between ranges do not count toward the total.
		/// </summary>
		public long Size
		{
			get
			{
				lock (_lock)
					return _ranges.Values.Sum(v => v.Length);
			}
		}

		public BlockDeviceRange[] Values
		{
			get
			{
				lock (_lock)
					return _ranges.Values.ToArray();
			}
		}

		public int Count
		{
			get
			{
				lock (_lock)
					return _ranges.Count;
			}
		}

		/// <summary>
		/// Overloads taking the returned context skip compaction and notification; disposing it
		/// compacts once and sends one OnChanged, synchronously if requested.
		/// </summary>
		public DiskRangesChangeContext UsingChangeContext(bool synchronous = false)
		{
			return new DiskRangesChangeContext(this, synchronous);
		}

		/// <summary>
		/// Stores a clone, so the caller's object stays detached from the set; SortedDictionary.Add
		/// throws if a range already starts at the same offset.
		/// </summary>
		void Add(BlockDeviceRange theDiskRange)
		{
			_ranges.Add(theDiskRange.Offset, theDiskRange.CloneMe());
		}

		void Remove(long key)
		{
			_ranges.Remove(key);
		}

		/// <summary>
		/// The context argument is unused; it only selects the batched form.
		/// </summary>
		public void Union(DiskRangesChangeContext change, BlockDeviceRanges other)
		{
			Union(other, compactRanges: false, noRaiseChanges: true);
		}
		public void Union(BlockDeviceRanges other)
		{
			Union(other, compactRanges: true, noRaiseChanges: false);
		}
		void Union(BlockDeviceRanges other, bool compactRanges, bool noRaiseChanges)
		{
			// The other set is snapshotted under its own lock before ours is taken, so the two
			// locks are never held together.
			BlockDeviceRange[] values = other.Values;
			lock (_lock)
			{
				foreach (BlockDeviceRange range in values)
					Union(range, compactRanges, noRaiseChanges: true);
			}

			if (!noRaiseChanges)
				SendOnChanged(false);
		}

		public void Union(BlockDeviceRange other)
		{
			Union(other, compactRanges: true, noRaiseChanges: false);
		}
		public void Union(DiskRangesChangeContext change, BlockDeviceRange other)
		{
			Union(other, compactRanges: false, noRaiseChanges: true);
		}
		void Union(BlockDeviceRange other, bool compactRanges, bool noRaiseChanges)
		{
			lock (_lock)
			{
				// Empty or negative-length ranges are ignored.
				if (other.Length <= 0)
					return;

				// We must first remove any overlapping ranges so they don't conflict with the new union.
				Difference(other, noRaiseChanges: true);
				// After Difference no stored range overlaps other, so the incoming range replaces
				// whatever condition the overlapped part had.
				Add(other);

				if (compactRanges)
					Compact(noRaiseChanges: true);
			}

			if (!noRaiseChanges)
				SendOnChanged(false);
		}

		public void Difference(DiskRangesChangeContext change, BlockDeviceRanges other)
		{
			Difference(other, noRaiseChanges: true);
		}
		public void Difference(BlockDeviceRanges other)
		{
			Difference(other, noRaiseChanges: false);
		}
		void Difference(BlockDeviceRanges other, bool noRaiseChanges)
		{
			BlockDeviceRange[] values = other.Values;
			lock (_lock)
			{
				foreach (BlockDeviceRange range in values)
				{
					Difference(range, noRaiseChanges: true);
				}
			}

			if (!noRaiseChanges)
				SendOnChanged(false);
		}

		public void Difference(DiskRangesChangeContext change, BlockDeviceRange other)
		{
			Difference(other, noRaiseChanges: true);
		}
		public void Difference(BlockDeviceRange other)
		{
			Difference(other, noRaiseChanges: false);
		}
		/// <summary>
		/// Each overlapping range is replaced by what remains after subtracting other, e.g. stored
		/// 0..99 minus 40..59 leaves 0..39 and 60..99.
		/// </summary>
		void Difference(BlockDeviceRange other, bool noRaiseChanges)
		{
			lock (_lock)
			{
				if (other.Length <= 0)
					return;

				// Keys and pieces are collected first because the dictionary cannot change while
				// it is enumerated; removal comes before adding because a piece can reuse the
				// removed key, as 0..39 does in the summary example.
				Queue<long> toRemove = new Queue<long>();
				List<BlockDeviceRange> diffs = new List<BlockDeviceRange>();

				foreach (BlockDeviceRange p in _ranges.Values)
				{
					if (!p.Overlaps(other))
						continue;

					toRemove.Enqueue(p.Offset);
					diffs.AddRange(p - other);
				}

				while (toRemove.Count > 0)
					Remove(toRemove.Dequeue());

				foreach (BlockDeviceRange p in diffs)
					Add(p);
			}

			if (!noRaiseChanges)
				SendOnChanged(false);
		}

		/// <summary>
		/// Merges each range into the running one when it starts right after that one ends and
		/// CanCombine allows it. A chain keeps the first range's condition and retry count and
		/// takes its check date from UpdateCheckDate. Example: 0..9, 10..19 and 20..29 become one
		/// range at offset 0 with length 30.
		/// </summary>
		void Compact(bool noRaiseChanges = false)
		{
			bool didSomething = false;

			lock (_lock)
			{
				// First collect the keys that we're going to remove and the ranges that we're going to add. This is because we can't fiddle 
				// with the collection as we're enumerating on it.
				HashSet<long> toRemove = new HashSet<long>();
				Queue<BlockDeviceRange> toAdd = new Queue<BlockDeviceRange>();

				BlockDeviceRange lastRange = null;
				BlockDeviceRange combinedRange = null;

				foreach (BlockDeviceRange range in _ranges.Values)
				{
					// toRemove is a set because in a chain the first range's offset is added again
					// on every merge.
					if (lastRange != null && lastRange.OffsetEnd + 1 == range.Offset && lastRange.CanCombine(range))
					{
						// Merge
						toRemove.Add(lastRange.Offset);
						toRemove.Add(range.Offset);
						combinedRange = new BlockDeviceRange(lastRange.Offset, lastRange.Length + range.Length,
							lastRange.Condition, lastRange.ReadRetryCount, lastRange.UpdateCheckDate(range.CheckedDate));
						lastRange = combinedRange;
					}
					else
					{
						if (combinedRange != null)
						{
							toAdd.Enqueue(combinedRange);
							combinedRange = null;
						}
						lastRange = range;
					}
				}

				if (combinedRange != null)
				{
					// Finished enumerating and we have a combined range to add so enqueue it.
					toAdd.Enqueue(combinedRange);
				}

				// Removals go first because a merged range reuses its first range's offset as its
				// key.
				foreach (long offset in toRemove)
				{
					Remove(offset);
					didSomething = true;
				}

				while (toAdd.Count > 0)
				{
					Add(toAdd.Dequeue());
					didSomething = true;
				}
			}

			if (didSomething && !noRaiseChanges)
				SendOnChanged(false);
		}

		/// <summary>
		/// Returns a new, uncompacted set of clones with the given condition; nothing is announced.
		/// </summary>
		public BlockDeviceRanges OfCondition(BlockDeviceRange.Conditions condition)
		{
			lock (_lock)
			{
				BlockDeviceRanges r = new BlockDeviceRanges();
				foreach (BlockDeviceRange range in _ranges.Values)
				{
					if (range.Condition != condition)
						continue;
					r.Add(range);
				}

				return r;
			}
		}
		public BlockDeviceRanges OfCondition(BlockDeviceRange.Conditions condition, Func<BlockDeviceRange, bool> predicate)
		{
			lock (_lock)
			{
				BlockDeviceRanges r = new BlockDeviceRanges();
				foreach (BlockDeviceRange range in _ranges.Values)
				{
					if (range.Condition != condition)
						continue;
					if (!predicate(range))
						continue;
					r.Add(range);
				}

				return r;
			}
		}

		/// <summary>
		/// Position of an offset within the ranges laid end to end, or -1 if no range covers it.
		/// Example: with ranges 0..9 and 100..119, offset 105 gives 10 + 5 = 15.
		/// </summary>
		public long IndexOf(long value)
		{
			lock (_lock)
			{
				long r = 0;
				foreach (var p in _ranges)
				{
					BlockDeviceRange range = p.Value;
					if (range.Offset <= value && range.OffsetEnd >= value)
						return r + (value - range.Offset);

					r += range.Length;
				}

				return -1;
			}
		}

		public void Clear(DiskRangesChangeContext change)
		{
			Clear(noRaiseChanges: true);
		}
		public void Clear()
		{
			Clear(noRaiseChanges: false);
		}
		void Clear(bool noRaiseChanges)
		{
			lock (_lock)
				_ranges.Clear();

			if (!noRaiseChanges)
				SendOnChanged(false);
		}

		/// <summary>
		/// The action runs under the lock and gets a clone of each range, so stored ranges cannot
		/// be altered through it.
		/// </summary>
		public void ForEach(Action<BlockDeviceRange> action)
		{
			lock (_lock)
			{
				foreach (var p in _ranges)
				{
					// Make sure we don't mutate the active list.
					action(p.Value.CloneMe());
				}
			}
		}

		public delegate void AbortAction<in T1>(T1 item, ref bool abort);
		public void ForEach(AbortAction<BlockDeviceRange> action)
		{
			bool abort = false;

			lock (_lock)
			{
				foreach (var p in _ranges)
				{
					// Make sure we don't mutate the active list.
					action(p.Value.CloneMe(), ref abort);
					if (abort)
						return;
				}
			}
		}

		/// <summary>
		/// Monitor locks are reentrant, so the delegate may call this set's own members.
		/// </summary>
		public T WithRanges<T>(Func<BlockDeviceRanges, T> func)
		{
			lock (_lock)
				return func(this);
		}

		public void WithRanges(Action<BlockDeviceRanges> action)
		{
			lock (_lock)
				action(this);
		}

		public object Clone()
		{
			return CloneMe();
		}

		/// <summary>
		/// Deep copy that sends no notification; the new set gets its own RepeatableAction.
		/// </summary>
		public BlockDeviceRanges CloneMe()
		{
			lock (_lock)
			{
				BlockDeviceRanges r = new BlockDeviceRanges();
				foreach (var p in _ranges)
					r._ranges.Add(p.Key, p.Value.CloneMe());

				return r;
			}
		}

		/// <summary>
		/// Compares ranges position by position in offset order; both locks are held, this one
		/// first, and Count and Values re-enter the other set's lock.
		/// </summary>
		public bool Equals(BlockDeviceRanges other)
		{
			if (other == null)
				return false;

			lock (_lock)
			{
				lock (other._lock)
				{
					if (_ranges.Count != other.Count)
						return false;

					BlockDeviceRange[] ranges1 = _ranges.Values.ToArray();
					BlockDeviceRange[] ranges2 = other.Values.ToArray();

					return !ranges1.Where((t, i) => !t.Equals(ranges2[i])).Any();
				}
			}
		}

		#region Helpers

		RepeatableAction _sendOnChangedAction { get; init; }
		/// <summary>
		/// Non-synchronous sends go through CallDelayed on the action built in the constructor
		/// instead of sending immediately.
		/// </summary>
		void SendOnChanged(bool synchronous)
		{
			if (synchronous)
				OnChanged.SendMessage(this);
			else
				_sendOnChangedAction.CallDelayed();
		}

		/// <summary>
		/// One sender is shared by all instances; the message carries the instance that changed.
		/// </summary>
		public static MessageSender<BlockDeviceRanges> OnChanged = new MessageSender<BlockDeviceRanges>("OnChanged");

		/// <summary>
		/// Adds clones directly without Union, so overlaps stay unresolved, neighbours stay
		/// uncompacted, and a repeated start offset makes Add throw.
		/// </summary>
		public static BlockDeviceRanges FromDiskRangeCollection(IEnumerable<BlockDeviceRange> diskRanges)
		{
			BlockDeviceRanges r = new BlockDeviceRanges();
			foreach (BlockDeviceRange range in diskRanges)
				r.Add(range);

			return r;
		}

		public class DiskRangesChangeContext : IDisposable
		{
			readonly BlockDeviceRanges _diskRanges;
			bool _disposed;
			bool _synchronous;

			internal DiskRangesChangeContext(BlockDeviceRanges diskRanges, bool synchronous)
			{
				_diskRanges = diskRanges;
				_synchronous = synchronous;
			}

			/// <summary>
			/// A context that is never disposed still compacts and notifies when it is finalized.
			/// </summary>
			~DiskRangesChangeContext()
			{
				Dispose(false);
			}

			public void Dispose()
			{
				GC.SuppressFinalize(this);
				Dispose(true);
			}

			/// <summary>
			/// The _disposed flag limits compaction and notification to once per context.
			/// </summary>
			protected virtual void Dispose(bool disposing)
			{
				if (!_disposed)
				{
					_disposed = true;

					_diskRanges.Compact(noRaiseChanges: true);
					_diskRanges.SendOnChanged(_synchronous);
				}
			}
		}

		#endregion
	}
}
