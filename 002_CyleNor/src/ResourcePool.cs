/*
 * Pools reusable resources of type T. UseResource takes the first pooled item that is younger than
 * ExpireAfter and passes the optional activity check, or creates a new one. It runs the caller's
 * action on that item and then appends it to the back of the list. Because items leave from the
 * front and return to the back, the list is mostly ordered by last use, and both the take loop and
 * the two-minute expiry timer depend on that order. An optional semaphore caps how many callers
 * run at once. A reader-writer lock lets many UseResource calls run together, but
 * DisposeAllResourcesAndRun shuts all of them out.
 */
using System.Diagnostics;
using System.Timers;

namespace CyleNor
{
    /// <summary>
    /// A simple weak-thread safe resource pool.
    /// 
    /// Threads are expected to be of finite numbers well below the number of CPU 
    /// cores, and not to be repeatedly created and destroyed.
    /// </summary>
    public class ResourcePool<T>
        : IDisposable
    {
        object _Lock = new();
        LinkedList<ResourceItem> _Resources = new();
        public TimeSpan ExpireAfter { get; set; }
        Func<T> _CreateResourceFunc;
        Func<T, bool>? _IsResourceActiveFunc;
        int? _MaximumResourceCount;
        System.Timers.Timer? _ExpireTimer;
        SemaphoreSlim? _ResourceSemaphore;
        object _ResourceSemaphoreLock = new();
        ReaderWriterLockSlim _ResourceInuseLock = new();
        bool _disposed;

        /// <summary>
        /// If true, an error that occurs when using a resource will not cause the 
        /// resource to be disposed.
        /// 
        /// Warning: Use with care! Only enable in situations where the resource
        /// is guaranteed to be able to recover from an error.
        /// </summary>
        public bool ReuseAfterException { get; set; } = false;

        /// <summary>
        /// If null, an infinite number of resources can be created.
        /// 
        /// Caution! Decreasing this if usage may be active will block
        /// calls to use a resource until a slot is available.
        /// </summary>
        public int? MaximumResourceCount 
        { 
            get
            {
                lock(_ResourceSemaphoreLock)
                    return _MaximumResourceCount;
            }
            set
            {
                // Zero or negative limits are rejected before the lock is taken, so an invalid
                // value leaves the current limit untouched.
                if (value != null && value <= 0)
                    throw new ArgumentOutOfRangeException(nameof(MaximumResourceCount));

                lock (_ResourceSemaphoreLock)
                {
                    if (value == null)
                        _ResourceSemaphore = null;
                    else
                    {
                        // A changed limit gets a new semaphore at full count, while callers that
                        // already took the old one still release to it. Setting the same value
                        // again keeps the existing semaphore.
                        if (_MaximumResourceCount == null || _MaximumResourceCount.Value != value)
                            _ResourceSemaphore = new(value.Value);
                    }

                    _MaximumResourceCount = value;
                }
            }
        }

        public ResourcePool(TimeSpan ExpireAfter, Func<T> CreateResourceFunc, Func<T, bool>? IsResourceActiveFunc = null)
        {
            this.ExpireAfter = ExpireAfter;
            this._CreateResourceFunc = CreateResourceFunc;
            this._IsResourceActiveFunc = IsResourceActiveFunc;

            // With AutoReset false the timer fires once, and its handler re-arms it, so expiry
            // passes never overlap.
            _ExpireTimer = new();
            _ExpireTimer.AutoReset = false;
            _ExpireTimer.Interval = 120000;
            _ExpireTimer.Elapsed += _ExpireTimer_Elapsed;
            _ExpireTimer.Start();
        }

        private T CreateResource()
        {
            return _CreateResourceFunc();
        }

        private bool IsResourceActive(T Resource)
        {
            if (_IsResourceActiveFunc == null) return true;
            return _IsResourceActiveFunc(Resource);
        }

        public void UseResource(Action<T> A)
        {
            SemaphoreSlim? semaphore = null;
            // The reference is read once under its lock, so Wait and the matching Release use the
            // same instance even if MaximumResourceCount changes in between.
            lock(_ResourceSemaphoreLock)
                semaphore = _ResourceSemaphore;

            if (semaphore != null)
                semaphore.Wait();

            // Many users can hold the read lock at once, but it waits while
            // DisposeAllResourcesAndRun holds the write lock. Under the default no-recursion
            // policy, calling UseResource from inside the action on the same thread throws
            // LockRecursionException.
            _ResourceInuseLock.EnterReadLock();
            try
            {
                ResourceItem? RI = null;

                lock (_Lock)
                {
                    while (_Resources.Count > 0)
                    {
                        LinkedListNode<ResourceItem> LLN = _Resources.First!;

                        _Resources.RemoveFirst();

                        // Expired items, inactive items and items whose activity check throws all
                        // fall through to disposal. The check runs while _Lock is held, so a slow
                        // check holds up other takers.
                        if (LLN.Value.GetAge() < ExpireAfter)
                            try
                            {
                                if (IsResourceActive(LLN.Value.Resource!))
                                {
                                    RI = LLN.Value;
                                    break;
                                }
                            }
                            catch
                            {
                            }

                        DisposeResource(LLN.Value.Resource!);
                    }
                }

                // The factory runs outside _Lock. If it throws, the outer finally still releases
                // the read lock and the semaphore.
                if (RI == null)
                {
                    RI = new()
                    {
                        Resource = CreateResource()
                    };
                }

                try
                {
                    A(RI.Resource!);
                    // LastUsedTs is refreshed only on success. A new item that throws while
                    // ReuseAfterException is on keeps a timestamp of 0, so its age counts from 0
                    // and it is treated as expired when it is next examined.
                    RI.LastUsedTs = Stopwatch.GetTimestamp();
                }
                catch
                {
                    if (!ReuseAfterException)
                    {
                        DisposeResource(RI.Resource!);
                        RI = null;
                    }

                    throw;
                }
                finally
                {
                    // Returned items go to the back, which keeps the least recently returned ones
                    // at the front.
                    if (RI != null)
                    {
                        lock (_Lock)
                            _Resources.AddLast(RI);
                    }
                }
            }
            finally
            {
                _ResourceInuseLock.ExitReadLock();
                if (semaphore != null)
                    semaphore.Release();
            }
        }

        public ReturnT? UseResource<ReturnT>(Func<T, ReturnT?> F)
        {
            // Val is captured by the closure. If F throws, the exception leaves before the return
            // and the resource is handled as in the Action overload.
            ReturnT? Val = default(ReturnT);

            UseResource((T res) =>
            {
                Val = F(res);
            });

            return Val;
        }

        private class ResourceItem
        {
            public long LastUsedTs = 0;
            public T? Resource = default;
            public TimeSpan GetAge()
            {
                // Converts Stopwatch ticks to seconds. For example, a Frequency of 10,000,000 and
                // a difference of 30,000,000 ticks give an age of 3 seconds.
                return TimeSpan.FromSeconds((Stopwatch.GetTimestamp() - LastUsedTs) / (double)Stopwatch.Frequency);
            }
        }

        private void _ExpireTimer_Elapsed(object? sender, ElapsedEventArgs e)
        {
            try
            {
                lock (_Lock)
                {
                    while (_Resources.Count > 0)
                    {
                        LinkedListNode<ResourceItem> LLN = _Resources.First!;

                        // The pass stops at the first fresh item and relies on items behind it
                        // being fresher. Any older item further back waits for UseResource's take
                        // loop.
                        if (LLN.Value.GetAge() >= ExpireAfter)
                        {
                            _Resources.RemoveFirst();
                            DisposeResource(LLN.Value.Resource!);
                        }
                        else
                        {
                            break;
                        }
                    }
                }
            }
            finally
            {
                // The timer is re-armed in finally even if a pass throws. After Dispose the field
                // is null, so the timer stays stopped.
                if (_ExpireTimer != null)
                    _ExpireTimer.Start();
            }
        }

        public void DisposeAllResourcesAndRun(Action A)
        {
            // The write lock waits for every running UseResource to finish and keeps new ones out
            // until A returns. A therefore runs with an empty pool and no resource in use.
            _ResourceInuseLock.EnterWriteLock();
            try
            {
                lock (_Lock)
                {
                    foreach (ResourceItem RI in _Resources)
                    {
                        DisposeResource(RI.Resource!);
                    }

                    _Resources.Clear();
                }

                A();
            }
            finally
            {
                _ResourceInuseLock.ExitWriteLock();
            }
        }

        private void DisposeResource(T Resource)
        {
            // Resources that are not IDisposable are simply dropped. Exceptions from Dispose are
            // swallowed so one failing resource cannot break the take loop or an expiry pass.
            if (Resource is IDisposable)
            {
                try
                {
                    ((IDisposable)Resource).Dispose();
                }
                catch
                {
                }
            }
        }


        public void Dispose()
        {
            if (_disposed)
                return;

            _disposed = true;
            DisposeManaged();
        }

        private void DisposeManaged()
        {
            // The handler is unhooked before the timer is disposed so no further expiry pass
            // starts. The items still pooled are then disposed.
            _ExpireTimer!.Elapsed -= _ExpireTimer_Elapsed;
            _ExpireTimer!.Dispose();
            _ExpireTimer = null;

            lock (_Lock)
            {
                while (_Resources.Count > 0)
                {
                    LinkedListNode<ResourceItem> LLN = _Resources.First!;

                    _Resources.RemoveFirst();
                    DisposeResource(LLN.Value.Resource!);
                }
            }
        }
    }
}
