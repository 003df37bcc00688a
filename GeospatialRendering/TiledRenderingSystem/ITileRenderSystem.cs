/*
 * Contract for a tile render back end. It sets up and shuts down workers, queues tasks or renders
 * a batch and awaits it, cancels pending work, and reports each finished task through
 * RenderTaskCompleted.
 */
using System.Collections.Immutable;
using System.Diagnostics.CodeAnalysis;
using Geospatial.Rasters;
using Geospatial.Rendering.Layers;
using Microsoft.Extensions.Logging;
using Utility;
using Utility.Collections;
using Utility.DataStructures;
using Utility.Extensions;
using Utility.Logging;

namespace Geospatial.Rendering.TiledRenderingSystem;

public interface ITileRenderSystem<T> where T : IRenderTask
{
    ISynchronizationContext UIThreadSynchronizationContext { get; }
    Func<T, ValueTask> RenderTaskCompleted { get; }
    void InitializeRenderingSystem(int maxThreads = int.MaxValue);
    void ShutdownRenderingSystem();

    void QueueRenderTasks(IList<T> tasks);

    public void QueueRenderTask(T task)
    {
        // Wraps the single task in a one-item list and forwards it to QueueRenderTasks.
        QueueRenderTasks(new CompactList<T>(task));
    }

    ValueTask RenderTasksAsync(IList<T> tasks, bool renderSerially = false);
    void ForceCancelAllWork();
}
