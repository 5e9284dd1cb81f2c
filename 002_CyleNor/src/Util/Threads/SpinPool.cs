using Serilog;
using CyleNor.Extensions;
using System.Collections.Concurrent;
using System.Diagnostics;

namespace CyleNor.Util.Threads
{
    public class SpinPool<TWorkItem> : IDisposable
    {
        private static readonly ILogger _logging = Log.ForContext<SpinPool<TWorkItem>>();

        public int QueuedCount => _queue.Count;
        private CancellationTokenSource _cancellationTokenSource;
        private Thread[] _threads;
        private int _threadCount = 1;
        public int ThreadCount => _threadCount;
        private SpinPoolOptions _options;
        private Action<TWorkItem, CancellationToken> _action;
        private object _threadsLock = new();
        private ConcurrentQueue<TWorkItem> _queue = new();
        private Stopwatch _lastThreadScale = Stopwatch.StartNew();

        public SpinPool(Action<TWorkItem, CancellationToken> action, int maximumNumberOfThreads,
            SpinPoolOptions? options = null)
        {
            options ??= new();
            _cancellationTokenSource = new();
            _options = options;
            _action = action;

            // The array is sized to the maximum and every slot is started, so the pool begins at
            // full size and scales down from there.
            _threads = new Thread[maximumNumberOfThreads];
            _threadCount = maximumNumberOfThreads;

            for (var i = 0; i < _threadCount; i++)
            {
                var tr = new Thread(Work);
                _threads[i] = tr;

                tr.IsBackground = true;
                tr.Priority = options.ThreadPriority;
                tr.Start();
            }
        }

        public void QueueWorkItem(TWorkItem workItem)
        {
            _queue.Enqueue(workItem);
        }

        private void IncreaseThreadCount()
        {
            lock (_threadsLock)
            {
                // Don't scale more often than once per second
                if (_threadCount >= _threads.Length || _lastThreadScale.ElapsedMilliseconds < 1000)
                    return;

                var tr = new Thread(Work);
                // Live threads fill slots 0 to count-1, so the next free slot is at the current
                // count.
                _threads[_threadCount] = tr;

                tr.IsBackground = true;
                tr.Priority = _options.ThreadPriority;
                tr.Start();

                _threadCount++;
                _lastThreadScale = Stopwatch.StartNew();
            }
        }

        /// <summary>
        /// Returns true if the thread could be stopped.
        /// </summary>
        private bool DecreaseThreadCount(Thread thread)
        {
            lock (_threadsLock)
            {
                // Keep at least one thread running.
                // Don't scale more often than once per 10 seconds.
                if (_threadCount == 1 || _lastThreadScale.ElapsedMilliseconds < 10 * 1000)
                    return false;

                if (!_threads.Contains(thread))
                {
                    _logging.Warning("Attempted to decrease a non-existent thread.");
                    return false;
                }

                // Removing the thread shifts later ones forward and pads the array to its length,
                // keeping live threads at the front.
                _threads = _threads
                    .Except([ thread ])
                    .EnsureLength(_threads.Length)
                    .ToArray();

                _threadCount--;
                _lastThreadScale = Stopwatch.StartNew();
                return true;
            }
        }

        private void Work()
        {
            while (!_cancellationTokenSource.IsCancellationRequested)
            {
                var sw = Stopwatch.StartNew();
                // Items run in queue order across all threads; the queue is drained before the
                // loop checks for cancellation again.
                while (_queue.TryDequeue(out var workItem))
                {
                    try
                    {
                        _action.Invoke(workItem, _cancellationTokenSource.Token);
                    }
                    catch (OperationCanceledException) when (_cancellationTokenSource.IsCancellationRequested)
                    {
                        // Presume that this exception is being thrown as a part of the disposing process.
                        return;
                    }
                    catch (Exception ex)
                    {
                        _logging.Warning(ex, "Error processing work item.");

                        // The error callback is guarded so a faulty handler cannot stop the
                        // worker.
                        if (_options.ActionErrorOccurred != null)
                        {
                            try
                            {
                                _options.ActionErrorOccurred(ex);
                            }
                            catch (Exception ex2)
                            {
                                _logging.Warning(ex2, "Error processing work item error handler.");
                            }
                        }
                    }

                    // If we have work items for a while, scale up till max thread count
                    // Don't scale more often than once per second
                    if (sw.ElapsedMilliseconds >= 1000)
                        IncreaseThreadCount();
                }

                // If we aren't getting many requests, scale down till we have at least 1 thread.
                // Don't scale down more often than once per 10 seconds.
                if (_threadCount > 1 && sw.ElapsedMilliseconds < 10)
                {
                    if (DecreaseThreadCount(Thread.CurrentThread))
                        break;
                }

                // Trying to dequeue now threw an exception, or we processed all work items this cycle.
                // We can spin lazily for a while, then check again.
                Thread.Sleep(_options.SpinDelayMS);
            }
        }

        public void Dispose()
        {
            if (_cancellationTokenSource.IsCancellationRequested)
                return;

            _cancellationTokenSource.Cancel();
            if (_options.WaitForThreadsOnDispose != null)
            {
                foreach(var tr in _threads)
                {
                    // Live threads sit at the front, so the first empty slot ends the list.
                    if (tr == null)
                        break;

                    // Duration makes a negative wait positive, so Join never gets a negative
                    // timeout.
                    if (!tr.Join(_options.WaitForThreadsOnDispose.Value.Duration()))
                        _logging.Warning("Timed out waiting for threads to finish work on dispose.");
                }
            }
        }

        public class SpinPoolOptions
        {
            public SpinPoolOptions(
                ThreadPriority ThreadPriority = ThreadPriority.Normal,
                TimeSpan? WaitForThreadsOnDispose = default,
                int SpinDelayMS = 100,
                Action<Exception>? ActionErrorOccurred = null)
            {
                this.ThreadPriority = ThreadPriority;
                this.WaitForThreadsOnDispose = WaitForThreadsOnDispose;
                this.SpinDelayMS = SpinDelayMS;
                this.ActionErrorOccurred = ActionErrorOccurred;
            }

            public ThreadPriority ThreadPriority { get; set; }

            /// <summary>
            /// If null, will not wait for threads when disposing.
            /// </summary>
            public TimeSpan? WaitForThreadsOnDispose { get; set; }
            public int SpinDelayMS { get; set; }
            public Action<Exception>? ActionErrorOccurred { get; set; }
        }
    }
}
