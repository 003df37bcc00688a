/*
 * Checks the render-thread tile system. Queued tasks are rendered on worker threads unless the
 * validity check rejects them. Every task reaches the completion callback, whether it was
 * rendered, skipped, failed or cancelled. A full-screen render renders and completes each task
 * once, in parallel or serially.
 */
using System.Collections.Concurrent;
using Geospatial.Rendering.TiledRenderingSystem;

namespace RenderingTests;

public class RenderTaskSchedulingTests
{
    private sealed class Tile(bool valid = true, bool fails = false) : IRenderTask
    {
        public bool Valid { get; } = valid;
        /// <summary>
        /// A field rather than a property, so Interlocked.Increment can take it by ref when renders
        /// run on several threads.
        /// </summary>
        public int Renders;
        /// <summary>
        /// The tests read this after completion to see whether the system counted the render as a
        /// success.
        /// </summary>
        public bool RenderSuccess { get; set; }

        public bool Render()
        {
            Interlocked.Increment(ref Renders);
            if (fails)
                throw new InvalidOperationException("render failed");
            return true;
        }
    }

    private static RenderThreadTileRenderSystem<Tile> System(ConcurrentQueue<Tile> done)
        => new("test", new Utility.SynchronizationContext(), t => { done.Enqueue(t); return ValueTask.CompletedTask; }, t => t.Valid);

    [Fact]
    public void RenderThreadsRenderValidTasksAndCompleteEveryTask()
    {
        var done = new ConcurrentQueue<Tile>();
        var system = System(done);
        Tile good = new(), stale = new(valid: false), broken = new(fails: true);
        system.InitializeRenderingSystem(2);
        system.QueueRenderTasks(new[] { good, stale, broken });

        // Completions come in from worker threads, so the test waits up to 10 seconds for all
        // three before shutting down.
        Assert.True(SpinWait.SpinUntil(() => done.Count == 3, TimeSpan.FromSeconds(10)));
        system.ShutdownRenderingSystem();

        Assert.Equal((1, true), (good.Renders, good.RenderSuccess));
        Assert.Equal((0, false), (stale.Renders, stale.RenderSuccess));
        // The stale tile is never rendered. The broken one is rendered once and throws, yet it
        // still completes, with RenderSuccess false.
        Assert.Equal((1, false), (broken.Renders, broken.RenderSuccess));
    }

    [Fact]
    public void CancellingCompletesQueuedTasksUnrendered()
    {
        var done = new ConcurrentQueue<Tile>();
        var system = System(done);
        system.InitializeRenderingSystem(0); // no render threads, so the tasks stay queued
        Tile a = new() { RenderSuccess = true }, b = new() { RenderSuccess = true };
        system.QueueRenderTasks(new[] { a, b });

        // Both tasks start with RenderSuccess true; cancelling completes them in queue order,
        // unrendered and with it set to false.
        system.ForceCancelAllWork();

        Assert.Equal(new[] { a, b }, done);
        Assert.All(done, t => Assert.Equal((0, false), (t.Renders, t.RenderSuccess)));
    }

    [Fact]
    public async Task FullScreenRenderCompletesEachTaskOnceAfterRendering()
    {
        var done = new ConcurrentQueue<Tile>();
        var tiles = Enumerable.Range(0, 5).Select(_ => new Tile()).ToArray();

        await System(done).RenderTasksAsync(tiles);

        // The set comparison allows any completion order across threads, and the count of 5 rules
        // out a task completing twice.
        Assert.Equal(tiles.ToHashSet(), done.ToHashSet());
        Assert.Equal(5, done.Count);
        Assert.All(tiles, t => Assert.Equal(1, t.Renders));
    }

    [Fact]
    public async Task SerialFullScreenRenderStillCompletesEachTask()
    {
        var done = new ConcurrentQueue<Tile>();
        var tiles = Enumerable.Range(0, 3).Select(_ => new Tile()).ToArray();

        await System(done).RenderTasksAsync(tiles, renderSerially: true);

        // Rendered serially, the tasks complete in input order.
        Assert.Equal(tiles, done);
        Assert.All(tiles, t => Assert.Equal(1, t.Renders));
    }
}
