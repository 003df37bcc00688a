/*
 * Renders batches of tiles on the thread pool with Task.Run and calls a completion callback for
 * each tile. Set-up, shut-down and cancel do nothing, and RenderTiles is static, so other systems
 * call it directly.
 */
using Geospatial.Rendering.Layers;
using Microsoft.Extensions.Logging;
using Utility;
using Utility.Collections;
using Utility.DataStructures;
using Utility.Logging;

namespace Geospatial.Rendering.TiledRenderingSystem;

public class TaskTileRenderSystem<T> where T : IRenderTask
{
    public ISynchronizationContext UIThreadSynchronizationContext { get; private init; }
    public Func<T, ValueTask> RenderTaskCompleted { get; private init; }
    public TaskTileRenderSystem(ISynchronizationContext uiThreadSyncContext, Func<T, ValueTask> renderTaskCompleted)
    {
        UIThreadSynchronizationContext = uiThreadSyncContext;
        RenderTaskCompleted = renderTaskCompleted;
    }

    public void InitializeRenderingSystem()
    {
    }

    public void ShutdownRenderingSystem()
    {
    }

    public async ValueTask QueueTilesToRender(IList<T> tasks, bool renderSimultaneously, bool renderSerially = false)
    {
        await RenderTiles(tasks, renderSimultaneously, RenderTaskCompleted, renderSerially);
    }

    public async ValueTask QueueTileToRender(T task)
    {
        // A single task uses completion order, so its callback runs as soon as it finishes.
        await RenderTiles(new CompactList<T>(task), false, RenderTaskCompleted);
    }


    /// <summary>
    /// Each tile renders in its own Task.Run. With renderSerially, each render is awaited before
    /// the next starts and is then added to runningTasks, so taskCompleted is still called for it.
    /// </summary>
    public static async ValueTask RenderTiles(IList<T> tasks, bool renderSimultaneously, Func<T, ValueTask> taskCompleted, bool renderSerially = false)
    {
        // An empty list returns at once with no callbacks.
        List<Task<T>> runningTasks = new List<Task<T>>();

        for (int i = 0; i < tasks.Count; i++)
        {
            var task = tasks[i];
            var t = Task.Run(() => { task.Render(); return task; });

            if (renderSerially)
            {
                // A render that throws here ends RenderTiles before later tiles start.
                await t;
                runningTasks.Add(t);
            }
            else
            {
                runningTasks.Add(t);
            }
        }

        if (renderSimultaneously)
        {
            // WhenAll returns results in input order, so callbacks run in list order; if any
            // render threw, WhenAll rethrows and no callback runs.
            foreach (var item in await Task.WhenAll(runningTasks))
            {
                await taskCompleted(item);
            }
        }
        else
        {
            while (runningTasks.Any())
            {
                // Callbacks run in completion order; a faulted task makes Result throw and stops
                // the remaining callbacks.
                var t = await Task.WhenAny(runningTasks);
                runningTasks.Remove(t);
                T res = t.Result;
                await taskCompleted(res);
            }
        }
    }

    public void ForceCancelAllWork()
    {

    }
}
