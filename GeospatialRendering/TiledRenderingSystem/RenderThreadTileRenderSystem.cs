/*
 * Runs render tasks on low-priority background threads fed from a concurrent queue. A semaphore
 * counts the queued tasks, and a manual-reset gate is closed by ForceCancelAllWork while it drains
 * the queue. Each task that finishes, fails or is rejected goes to RenderTaskCompleted through the
 * UI synchronization context, with RenderSuccess set. A version counter lets a cancel mark renders
 * already in progress as failed, and a polling thread logs how busy the workers are.
 * InitializeRenderingSystem must run before tasks are queued, because it creates the semaphore.
 */
using System.Buffers;
using System.Collections.Concurrent;
using System.Diagnostics;
using Geospatial.Rasters;
using Geospatial.Rendering.Layers;
using Microsoft.Extensions.Logging;
using Utility;
using Utility.Collections;
using Utility.DataStructures;
using Utility.IO;
using Utility.Logging;
using Utility.Threads;

namespace Geospatial.Rendering.TiledRenderingSystem;

public class RenderThreadTileRenderSystem<T> : ITileRenderSystem<T> where T : IRenderTask
{
    /// <summary>
    /// Bumped by ForceCancelAllWork; workers compare it before and after rendering to detect a
    /// cancel that happened meanwhile.
    /// </summary>
    private long _renderThreadSystemVersion = 1;
    private readonly ConcurrentQueue<T> _tasksToRender = new ConcurrentQueue<T>();

    private readonly BlockingCollection<T> _completedTasks = new BlockingCollection<T>();

    /// <summary>
    /// Open by default and closed only while ForceCancelAllWork drains the queue, which holds
    /// workers at either WaitOne.
    /// </summary>
    private ManualResetEvent _reset = new ManualResetEvent(true);
    private const int PollingFrequencySeconds = 60;
    private DateTime _startTime;
    private Thread _pollThread;

    /// <summary>
    /// Keyed by managed thread id. Each stopwatch runs only while its worker handles a task, so
    /// Elapsed is busy time.
    /// </summary>
    private readonly Dictionary<int, Stopwatch> _timers = new Dictionary<int, Stopwatch>();
    private readonly bool _combineRenderThreadLogging = true;

    private static readonly ILogger _logger = LogHelper.GetLogger("RenderThreadTileRenderSystem");

    public ISynchronizationContext UIThreadSynchronizationContext { get; private init; }
    public Func<T, ValueTask> RenderTaskCompleted { get; private init; }
    public Func<T, bool> IsTaskStillValid { get; private init; }

    public RenderThreadTileRenderSystem(string name, ISynchronizationContext executeUIThreadOperation, Func<T, ValueTask> renderTaskCompleted, Func<T, bool> isTaskStillValid)
    {
        _name = name;
        UIThreadSynchronizationContext = executeUIThreadOperation;
        RenderTaskCompleted = renderTaskCompleted;
        IsTaskStillValid = isTaskStillValid;
        _reset.Set();
    }

    private int GetAppropriateRenderThreadCount()
    {
        return Environment.ProcessorCount;
    }

    private List<Thread> _workerThreads;
    private SemaphoreSlim _taskAvailable;
    private bool _isRunning;
    private string _name;

    public void InitializeRenderingSystem(int maxThreads = int.MaxValue)
    {
        // Example: 8 processors and maxThreads 4 give 4 workers; a maxThreads of 0 creates none.
        int workerThreadCount = Math.Min(GetAppropriateRenderThreadCount(), maxThreads);
        _isRunning = true;

        // Starts at 0, so workers block until QueueRenderTasks releases one count per task.
        _taskAvailable = new SemaphoreSlim(0);
        _workerThreads = new List<Thread>(workerThreadCount);

        for (int i = 0; i < workerThreadCount; i++)
        {
            var thread = new Thread(WorkerLoop);
            thread.Name = $"{_name} Render Thread {i + 1}";
            thread.IsBackground = true;
            thread.Priority = ThreadPriority.Lowest;
            // Every stopwatch is registered before any thread starts, so the dictionary is not
            // written while workers and the poll loop read it.
            _timers.Add(thread.ManagedThreadId, new Stopwatch());
            _workerThreads.Add(thread);
        }

        foreach (var thread in _workerThreads)
        {
            thread.Start();
        }

        _logger.LogInformation("{name} render threads initialized with {Count} threads.", _name, workerThreadCount);

        InitializePollingThread();
    }

    private void InitializePollingThread()
    {
        _startTime = DateTime.Now;
        _pollThread = new Thread(PollLoop);
        _pollThread.Name = _name + " Polling Thread";
        _pollThread.Priority = ThreadPriority.Lowest;
        _pollThread.IsBackground = true;
        _pollThread.Start();
    }

    private void WorkerLoop()
    {
        var myStopWatch = _timers[Thread.CurrentThread.ManagedThreadId];

        while (_isRunning)
        {
            // Waiting on the gate both before and after the semaphore means a worker woken during
            // a cancel still holds until the drain ends.
            myStopWatch.Stop(); _reset.WaitOne();
            _taskAvailable.Wait();
            _reset.WaitOne();
            myStopWatch.Start(); var singleVersion = _renderThreadSystemVersion;


            // The dequeue fails when a cancel or another worker emptied the queue, and the worker
            // loops back to wait.
            if (_renderThreadSystemVersion == singleVersion && _tasksToRender.TryDequeue(out var task))
            {
                if (!IsTaskStillValid(task))
                {
                    task.RenderSuccess = false;
                    QueueProcessingOfCompletedTask(task);
                }
                else
                {
                    try
                    {
                        task.RenderSuccess = true;
                        task.Render();
                    }
                    catch (Exception e)
                    {
                        _logger.LogWarning(e, "{name} crash in {MethodName}", _name, nameof(WorkerLoop));
                        task.RenderSuccess = false;
                    }

                    // The version changed during the render, so a cancel happened meanwhile and
                    // the result is reported as failed.
                    if (_renderThreadSystemVersion != singleVersion)
                    {
                        task.RenderSuccess = false;
                    }

                    QueueProcessingOfCompletedTask(task);
                }
            }
        }
    }

    private void PollLoop()
    {
        Dictionary<int, TimeSpan> prevElapsed = new Dictionary<int, TimeSpan>();

        foreach (var (threadId, watch) in _timers)
        {
            prevElapsed.Add(threadId, TimeSpan.Zero);
        }

        var sleepTime = TimeSpan.FromSeconds(PollingFrequencySeconds);
        while (_isRunning)
        {
            Thread.Sleep(sleepTime);
            var endTime = DateTime.Now;
            var totalElapsed = endTime - _startTime;

            if (_combineRenderThreadLogging)
            {
                TimeSpan combinedTotalBusyTime = TimeSpan.Zero;
                TimeSpan combinedPeriodBusyTime = TimeSpan.Zero;

                foreach (var (threadId, watch) in _timers)
                {
                    var totalBusyTime = watch.Elapsed;
                    combinedTotalBusyTime += totalBusyTime;
                    var prevTicks = prevElapsed[threadId];
                    var recentBusyTime = totalBusyTime - prevTicks;
                    combinedPeriodBusyTime += recentBusyTime;
                    prevElapsed[threadId] = totalBusyTime;
                }

                // Example: 4 workers busy 120 s together in the last 60 s give 100*120/60 = 200,
                // and 200/4 = 50% recent. The total figure divides by the wall time since start
                // instead. The recent figure uses the nominal 60-second sleep, not the measured
                // interval.
                double pct1 = 100.0 * combinedTotalBusyTime / totalElapsed;
                double pct2 = 100.0 * combinedPeriodBusyTime / sleepTime;

                // divide both by # of threads
                pct1 /= _workerThreads.Count;
                pct2 /= _workerThreads.Count;

                _logger.LogTrace("{name} threads {PercentBusyRecent}% busy in the last {RecentInterval} seconds. {PercentBusyTotal}% busy over the entire process.", _name, pct2, PollingFrequencySeconds, pct1);
            }
            else
            {
                foreach (var (threadId, watch) in _timers)
                {
                    var j = _workerThreads[threadId];
                    var threadName = j.Name;
                    var totalBusyTime = watch.Elapsed;
                    double pct1 = 100.0 * totalBusyTime / totalElapsed;
                    var prevTicks = prevElapsed[threadId];
                    var recentBusyTime = totalBusyTime - prevTicks;
                    double pct2 = 100.0 * recentBusyTime / sleepTime;

                    _logger.LogTrace("{ThreadName} {PercentBusyRecent}% busy in the last {RecentInterval} seconds. {PercentBusyTotal}% busy over the entire process.", threadName, pct2, PollingFrequencySeconds, pct1);
                    prevElapsed[threadId] = totalBusyTime;
                }
            }
        }
    }

    public async ValueTask RenderTasksAsync(IList<T> tasks, bool renderSerially = false)
    {
        var sw = Stopwatch.StartNew();
        // Bypasses the worker queue. The batch renders on the thread pool, and RenderTaskCompleted
        // runs in list order once all tasks finish, with no IsTaskStillValid check, version check
        // or UI synchronization context.
        await TaskTileRenderSystem<T>.RenderTiles(tasks, true, RenderTaskCompleted, renderSerially);
        sw.Stop();
        _logger.LogTrace("Full Screen Render: {TileCount} tiles in {TimeMs} ms.", tasks.Count, sw.Elapsed.TotalMilliseconds);
    }

    public void QueueRenderTasks(IList<T> tasks)
    {
        for (int i = 0; i < tasks.Count; i++)
        {
            _tasksToRender.Enqueue(tasks[i]);
            // Enqueueing before releasing lets the woken worker find the task.
            _taskAvailable.Release(); // SemaphorSlim has to be released for each consumer so we will release once for each new task
        }
    }

    private void QueueProcessingOfCompletedTask(T task)
    {
        // Exceptions from the completion callback are logged and stay inside the posted delegate.
        UIThreadSynchronizationContext.Sync(async () =>
        {
            try
            {
                await RenderTaskCompleted(task);
            }
            catch (Exception e)
            {
                _logger.LogError(e, "Failed to complete render task, this is likely a fatal exception to the application and will not go well.");
            }

            return;
        });
    }

    public void ShutdownRenderingSystem()
    {
        // The flag is cleared first, so a worker woken by the releases below stops at the loop
        // test; the poll thread stops after its current sleep.
        _isRunning = false;
        foreach (var _ in _workerThreads)
        {
            _taskAvailable.Release(); // Release workers for every potential worker thread, so that no thread will just wait for a task availability indefinitely
        }

        _completedTasks.CompleteAdding();
    }

    public void ForceCancelAllWork()
    {
        // Closing the gate first holds workers that have not yet dequeued, and the version bump
        // makes renders already running report failure.
        _reset.Reset();
        Interlocked.Increment(ref _renderThreadSystemVersion);
        // Draining the semaphore to zero keeps its count matched to the queue about to be emptied.
        while (_taskAvailable.Wait(0))
        {
        }

        while (_tasksToRender.TryDequeue(out T t))
        {
            t.RenderSuccess = false;
            // Each pending task is reported as failed here on the caller's thread, blocking until
            // its callback completes, rather than through the UI context.
            RenderTaskCompleted(t).GetAwaiter().GetResult();
        }

        _reset.Set();
    }
}
