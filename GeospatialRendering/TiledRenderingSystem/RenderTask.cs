/*
 * Renders one map tile from a list of layers and keeps the result for display. A pooled task is
 * Reset with a tile's level, index, render state, raster definition and layers. Its frame groups
 * are built lazily on the first Render, or the first IsValid whose state matches. Render replots
 * only invalid groups and composites their color buffers, labels and raster data into the task's
 * own PlotRequest in group order. It then writes a premultiplied copy into a pooled byte buffer.
 * TryReturnToPool frees the frame groups but keeps the copy buffer and PlotRequest for reuse,
 * while Dispose releases all three.
 */
using Geospatial.Rasters;
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems;
using Microsoft.Extensions.Logging;
using System.Buffers;
using System.Diagnostics;
using Utility.Logging;
using Utility.Memory;
using Utility.Progress;
using Utility.Threading;


namespace Geospatial.Rendering.TiledRenderingSystem;

/// <summary>
/// «Painting» this is the unit of work that is executed on a thread in the TaskPool.
///     - A RenderTask is a tile (a rectangular piece of pixels, and the scaled geospatial extents of those pixels)
/// 
/// TO CALL ACROSS THREADS: 
///     - constructor
///     - TryReturnToPool
///     - Render
///    
///</summary>
public class RenderTask : IRenderTask, IDisposable
{
    /**************************************************************************/
    private static readonly ILogger _logger = LogHelper.GetLogger("RenderTask");
    /**************************************************************************/
    public static Pool<RenderTask> SharedPool = new(() => CreateUninitialized())
    {
        MaxResidentAllowed = 500
    };
    /**************************************************************************/
    private static Pool<byte[]> FinalBitmapCopyPool = new(() =>
    {
        // 256 × 256 pixels × 4 bytes = 262,144 bytes, one 32-bit value per pixel of a tile; this
        // static pool is shared by all tasks.
        return new byte[256 * 256 * 4];
    });
    /**************************************************************************/
    static RenderTask()
    {
        // Tasks evicted from SharedPool are disposed, which releases their frame groups, copy
        // buffer and plot request.
        SharedPool.OnEvicted += (task) => { task.Dispose(); };
    }
    /**************************************************************************/
    // Captured on last render
    public double CellSize { get; private set; }
    public long GlobalRenderState { get; private set; }
    public Pixel TileIndex { get; private set; }
    public PyramidLevel PyramidLevel { get; private set; }
    internal RenderTaskDescriptor RenderTaskDescriptor { get => new(GlobalRenderState, PyramidLevel, TileIndex); }
    public RasterDefinition TileRaster { get; private set; }
    public PlotRequest PlotRequest { get; private set; }
    public Memory<int> ColorBufferARGB { get => PlotRequest.ColorBufferARGB; }
    public byte[] ColorBufferFinalCopy { get; private set; } // there seems to be no downside to having this info on a PlotRequest rather than a task.
    public bool IsTemporary { get => _isTemporary; }
    public bool IsDisposed { get => _isDisposed; }
    public bool IsCached { get; set; }
    public bool IsActive { get; set; }
    /// <summary>
    /// A task can be returned to the pool without forcing only when it is neither cached nor
    /// active.
    /// </summary>
    public bool CanDispose { get => !IsCached && !IsActive; }
    public bool RenderSuccess { get; set; }
    public bool IsPlotting { get => _isPlotting; }
    public PoolHandle<RenderTask>? PoolHandle { get; set; }
    private int _currentOwningTileManagerID = -1;

    /**************************************************************************/
    private RenderTask()
    {
        // Every pooled or normally constructed task goes through here, so the lists and an
        // uninitialized PlotRequest exist for it.
        _frameGroups = new List<FrameGroup>();
        _groupScratchSpace = new List<Frame>();
        PlotRequest = PlotRequest.CreateUninitialized();
    }
    /**************************************************************************/
    public static RenderTask CreateUninitialized()
    {
        return new RenderTask();
    }
    /**************************************************************************/
    public RenderTask(int tileManagerID, PyramidLevel pyramidLevel, Pixel tileIdx, int renderState, RasterDefinition tileRasterDef, IList<IRenderLayer> layers) : this()
    {
        Reset(tileManagerID, pyramidLevel, tileIdx, renderState, tileRasterDef, layers);
    }
    /**************************************************************************/
    private void TryCheckCreateFrameGroups()
    {
        // Frame groups are rebuilt at most once per Reset, because Reset clears _isInitialized and
        // the build sets it again.
        if (_isInitialized)
        {
            return;
        }
        CreateFramesAndFrameGroups();
    }
    /**************************************************************************/
    private void TryCheckCreateFinalCopyBuffer()
    {
        // The copy buffer is acquired from FinalBitmapCopyPool on the first Render and kept across
        // TryReturnToPool and Reset; only Dispose releases it.
        if (_colorBufferFinalyCopyOwner != null)
        {
            return;
        }
        _colorBufferFinalyCopyOwner = FinalBitmapCopyPool.Acquire();
        ColorBufferFinalCopy = _colorBufferFinalyCopyOwner.Data;
    }
    /**************************************************************************/
    public void Reset(int tileManagerID, PyramidLevel pyramidLevel, Pixel tileIdx, int renderState, RasterDefinition tileRasterDef, IList<IRenderLayer> layers, PoolHandle<RenderTask>? handle = null)
    {
        // Rebinds a pooled task to a new tile without touching its PlotRequest or copy buffer;
        // groups for the new layers are built on the next Render or matching IsValid.
        _currentOwningTileManagerID = tileManagerID;

        IsActive = false;
        RenderSuccess = false;

        PyramidLevel = pyramidLevel;
        TileIndex = tileIdx;
        CellSize = tileRasterDef.CellSize;
        GlobalRenderState = renderState;
        TileRaster = tileRasterDef;
        // A task still holding a handle has not been returned through TryReturnToPool with a pool,
        // so resetting it throws, even when the handle argument is null.
        if (PoolHandle != null)
        {
            throw new InvalidOperationException();
        }
        PoolHandle = handle;

        _layers = layers;
        _isInitialized = false;
    }
    /**************************************************************************/
    internal RenderTask(Pixel tileIdx, double cellSize, int renderState, RasterDefinition rasterDef)
    {
        // Temporary tasks skip the private constructor, so they have no frame groups, scratch list
        // or PlotRequest. They carry only tile index, cell size, render state and raster
        // definition, and Dispose releases nothing for them.
        TileIndex = tileIdx;
        CellSize = cellSize;
        GlobalRenderState = renderState;
        TileRaster = rasterDef;
        _isTemporary = true;
    }
    /**************************************************************************/
    private static bool ShouldRenderSeparateFrame(IRenderLayer lyr)
    {
        // Banded layers, and RenderLayers that set RequestSeparateRenderFrame, each get a frame
        // group of their own.
        return lyr is IBandedRenderLayer || (lyr is RenderLayer rl && rl.RequestSeparateRenderFrame);
    }
    /**************************************************************************/
    private void CreateFramesAndFrameGroups()
    {
        // Groups cannot be rebuilt while Render is iterating them.
        if (_isPlotting)
        {
            throw new InvalidOperationException();
        }
        _isInitialized = true;

        var cellCount = TileRaster.CellCount;
        _frameGroups.Clear();
        _groupScratchSpace.Clear();
        PlotRequest.Reset(TileRaster);

        // Runs of ordinary layers share one group and each separate-frame layer gets its own, in
        // layer order: layers A, B, C (banded), D give groups {A, B}, {C}, {D}.
        for (var i = 0; i < _layers.Count; i++)
        {
            var lyr = _layers[i];

            // We need to separate layers that try to render their own frames (various edge cases if we have to share with global render frames),
            // since they need to be rendered in a priority order compared to all the mutualy exclusive-render-frame layers
            if (ShouldRenderSeparateFrame(lyr))
            {
                // Close out any mutually exclusive group we are in
                if (_groupScratchSpace.Count != 0)
                {
                    CreateAndAddFrameGroup(_groupScratchSpace, TileRaster, PlotRequest.Reporter);
                    _groupScratchSpace.Clear();
                }

                // Create this special layer in a singleton group
                var f = new Frame(lyr, cellCount);
                CreateAndAddFrameGroup(new Utility.DataStructures.CompactList<Frame>(f), TileRaster, PlotRequest.Reporter);
            }
            else
            {
                // mutually-exclusive layers
                _groupScratchSpace.Add(new Frame(lyr, cellCount));
            }
        }

        // Don't forget the last group
        if (_groupScratchSpace.Count > 0)
        {
            CreateAndAddFrameGroup(_groupScratchSpace, TileRaster, PlotRequest.Reporter);
        }
    }
    /**************************************************************************/
    private void CreateAndAddFrameGroup(IList<Frame> gs, RasterDefinition tileRasterDef, ProgressReporter reporter)
    {
        var fg = FrameGroup.Create(gs, tileRasterDef, reporter);
        _frameGroups.Add(fg);
    }
    /**************************************************************************/
    public void ResetTempState()
    {
        PlotRequest.Reporter.ClearCancellationRequest();
    }
    /**************************************************************************/
    public bool IsValid(long globalState)
    {
        // A different render state means the whole tile is stale, so the per-group checks are
        // skipped.
        if (globalState != GlobalRenderState)
        {
            return false;
        }
        return IsFrameLocalStateValid();
    }
    /**************************************************************************/
    private bool IsFrameLocalStateValid()
    {
        // May build the frame groups as a side effect, which is why IsValid can be called before
        // any Render.
        TryCheckCreateFrameGroups();
        for (var i = 0; i < _frameGroups.Count; i++)
        {
            var fg = _frameGroups[i];
            if (!fg.IsValid())
            {
                return false;
            }
        }
        return true;
    }
    /**************************************************************************/
    public unsafe bool Render()
    {
        // Both steps are lazy, so the first Render after a Reset pays for acquiring the copy
        // buffer and building the groups.
        TryCheckCreateFinalCopyBuffer();
        TryCheckCreateFrameGroups();

        var sw = Stopwatch.StartNew();
        _isPlotting = true;

        var rendered = false;
        if (PlotRequest.IsDisposed)
        {
            throw new InvalidOperationException();
        }
        var cd = new CommonData();
        // Labels from the previous render are dropped; the groups' labels are appended further
        // down.
        PlotRequest.Labels?.Clear();

        // Plot frame groups
        for (var i = 0; i < _frameGroups.Count; i++)
        {
            var fg = _frameGroups[i];

            // Only groups whose own state is invalid are replotted; valid groups reuse their
            // existing color buffers and still take part in compositing.
            if (!fg.IsValid())
            {
                fg.Plot(cd);
            }

            // A cancel leaves the task's buffer partly composited and skips the final copy,
            // returning false.
            if (PlotRequest.Reporter.CancelRequested)
            {
                _isPlotting = false;
                return false;
            }

            // The first group that has splats goes through ClearAndSplat and carries the
            // CommonData, and later groups go through Splat. With G1 (no splats), G2 and G3, G2
            // uses ClearAndSplat and G3 uses Splat.
            if (fg.PlotRequest.SplatCount > 0)
            {
                if (rendered == false)
                {
                    PlotRequest.ClearAndSplat(fg.PlotRequest.ColorBufferARGB);
                    PlotRequest.CommonData = cd;
                    rendered = true;
                }
                else
                {
                    PlotRequest.Splat(fg.PlotRequest.ColorBufferARGB);
                }
            }

            // Label Info
            if (fg.PlotRequest.Labels != null)
            {
                // The list is created only when some group supplies labels, so Labels stays null
                // until that happens.
                PlotRequest.Labels ??= new List<ILabelDefinition>();

                PlotRequest.Labels.AddRange(fg.PlotRequest.Labels);
            }

            // Held while enumerating, so code that takes the same RasterDataLock cannot change the
            // group's raster data in the middle of the copy.
            lock (fg.PlotRequest.RasterDataLock)
            {
                if (fg.PlotRequest.RasterData != null)
                {
                    foreach (var kvp in fg.PlotRequest.RasterData)
                    {
                        // Rent a new array and copy the memory to it
                        var copy = SharedMemoryPool<float>.RentNoFill(kvp.Value.Memory.Length, out var mem);
                        kvp.Value.Memory.CopyTo(mem);
                        PlotRequest.SetRasterData_TransferOwnership(kvp.Key, copy); // We rented a buffer so it should work.
                    }
                }
            }
        }

        // Necessary to avoid the baggage of ascii path artifacts of non-drawn raster data from our previous render.
        if (!rendered)
        {
            var tmp = ColorBufferARGB;
            var span = tmp.Span;
            span.Fill(0);
        }

        // Convert Color buffer to BGRA8888 and make a copy (this copy is interacted with off the main application thread)

        fixed (byte* bytePtr = ColorBufferFinalCopy)
        {
            // The byte buffer is viewed as ints: 262,144 bytes / 4 = 65,536 values, one per pixel
            // of a 256×256 tile.
            var colorSpan = new Span<int>(bytePtr, ColorBufferFinalCopy.Length / 4);
            ImageOperations.CopyAndPremultiply(ColorBufferARGB.Span, colorSpan);
        }

        _isPlotting = false;

        sw.Stop();
        // Returns true also when no group drew anything, in which case the copy is made from the
        // zero-filled buffer.
        return true;
    }
    /**************************************************************************/
    public override int GetHashCode()
    {
        // Hash and Equals use only render state and tile index; pyramid level is not part of task
        // equality.
        return HashCode.Combine(GlobalRenderState, TileIndex);
    }
    /**************************************************************************/
    public override bool Equals(object? obj)
    {
        if (obj == null)
        {
            return false;
        }
        if (obj is RenderTask task)
        {
            return (task.GlobalRenderState == GlobalRenderState) && (task.TileIndex == TileIndex);
        }
        return false;
    }
    /**************************************************************************/
    private void DisposeFramegroups()
    {
        if (_isPlotting) // assert
        {
            throw new InvalidOperationException();
        }
        foreach (var f in _frameGroups)
        {
            f?.Dispose();
        }
        _frameGroups.Clear();
    }
    /**************************************************************************/
    private void DisposeFinalCopyBuffer()
    {
        _colorBufferFinalyCopyOwner?.Dispose();
        _colorBufferFinalyCopyOwner = null!;
        ColorBufferFinalCopy = null!;
    }
    /**************************************************************************/
    private void DisposeInternalResources()
    {
        DisposeFramegroups();
        DisposeFinalCopyBuffer();
    }
    /**************************************************************************/
    protected virtual void Dispose(bool disposing)
    {
        if (!_isDisposed)
        {
            // Temporary tasks own no groups, copy buffer or PlotRequest, so only the flag is set
            // for them.
            if (disposing && !_isTemporary)
            {
                DisposeInternalResources();
                PlotRequest?.Dispose();
            }
            _isDisposed = true;
        }
    }

    /**************************************************************************/
    public void Dispose()
    {
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
    }

    /**************************************************************************/
    public bool TryReturnToPool(bool force = false, Pool<RenderTask>? pool = null)
    {
        // Unless the call is forced, a cached or active task stays out of the pool and false is
        // returned.
        if (!force && !CanDispose)
        {
            return false;
        }
        // Even when forced, a disposed task throws rather than being returned.
        if (IsDisposed)
        {
            throw new ObjectDisposedException(nameof(RenderTask));
        }

        // Only the frame groups are freed; the copy buffer and PlotRequest stay with the task for
        // its next Reset.
        DisposeFramegroups();

        // Without both a pool and a handle nothing is returned, yet the result is still true.
        // Clearing the handle lets the next Reset pass its check.
        if (pool != null && PoolHandle != null)
        {
            pool.Return(PoolHandle);
            PoolHandle = null;
        }
        return true;
    }

    /**************************************************************************/
    private IList<IRenderLayer> _layers;
    private readonly List<FrameGroup> _frameGroups;
    private readonly List<Frame> _groupScratchSpace;
    private PoolHandle<byte[]>? _colorBufferFinalyCopyOwner;
    private readonly bool _isTemporary;
    private bool _isDisposed;
    private bool _isInitialized;
    private bool _isPlotting;
    /**************************************************************************/
}
