/*
 * Renders a set of frames into one shared PlotRequest and keeps per-frame cache objects between
 * renders. A group comes from Create, or from SharedPool as an empty shell, and Reset then
 * supplies frames, query and reporter; Plot needs that first. Plot re-renders only when some
 * layer's state changed, and reports whether the request holds any splats.
 */
using Geospatial.Rasters;
using Geospatial.Rendering.Layers;
using Microsoft.Extensions.Logging;
using Utility.Logging;
using Utility.Memory;
using Utility.Progress;

namespace Geospatial.Rendering;

internal class FrameGroup : IDisposable
{
    private static readonly ILogger _logger = LogHelper.GetLogger(nameof(FrameGroup));

    public static Pool<FrameGroup> SharedPool = new Pool<FrameGroup>(() => CreateUninitialized());
    public static readonly bool CacheIndividualFrames = false;

    public Frame[] Frames;
    public object[] CacheItems;
    public PlotRequest PlotRequest;
    private bool _isDisposed;

    public static FrameGroup CreateUninitialized()
    {
        FrameGroup frameGroup = new FrameGroup();
        frameGroup.PlotRequest = PlotRequest.CreateUninitialized();
        return frameGroup;
    }

    public static FrameGroup Create(IList<Frame> frames, RasterDefinition rasterQuery, ProgressReporter reporter)
    {
        FrameGroup frameGroup = new FrameGroup();

        frameGroup.PlotRequest = PlotRequest.CreateUninitialized();

        frameGroup.Reset(frames, rasterQuery, reporter);

        return frameGroup;
    }

    ~FrameGroup()
    {
        try
        {
            if (!_isDisposed)
                throw new Exception("Memory leak: not disposing a frame group.");
        }
        catch
        {
        }
    }

    public void Reset(IList<Frame> frames, RasterDefinition rasterQuery, ProgressReporter reporter)
    {
        _isDisposed = false;
        Frames = frames.ToArray();

        // The cache array is reused when the frame count matches, and cleared either way so no
        // item from an earlier frame set reaches a new layer.
        if (CacheItems == null || frames.Count != CacheItems.Length)
        {
            CacheItems = new object[frames.Count];
        }

        Array.Fill(CacheItems, null);

        this.PlotRequest.Reset(rasterQuery);
        this.PlotRequest.Reporter = reporter;
    }

    public bool Plot(CommonData cd)
    {
        // One stale frame re-renders every frame, because the request is cleared and all layers
        // draw into it again in array order.
        if (!IsValid())
        {
            this.PlotRequest.Clear();
            this.PlotRequest.CommonData = cd;

            for (int i = 0; i < Frames.Length; i++)
            {
                var frame = Frames[i];
                object item = CacheItems[i];
                try
                {
                    // The layer gets its previous cache item by reference and may replace it; the
                    // new item is kept only after a render that ends without cancellation or
                    // exception.
                    frame.Layer.Render(this.PlotRequest, ref item);

                    if (this.PlotRequest.Reporter.CancelRequested)
                    {
                        frame.LastRenderState = -1;
                        break;
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, $"Error painting frame.");
                    // A layer that throws keeps its old LastRenderState and cache item, and the
                    // remaining frames still render.
                    continue;
                }

                frame.LastRenderState = frame.Layer.GetRenderState();
                CacheItems[i] = item;
            }

            if(this.PlotRequest.Reporter.CancelRequested) 
            {
                this.PlotRequest.Clear();
                return false;
            }

        }
        // When every frame is valid nothing renders, and the answer comes from what the request
        // already holds.
        return this.PlotRequest.SplatCount > 0;
    }

    public bool IsValid()
    {
        for (int i = 0; i < Frames.Length; i++)
        {
            if (!Frames[i].IsValid())
                return false;
        }
        return true;
    }

    public void Dispose()
    {
        _isDisposed = true;

        for (int i = 0; i < Frames.Length; i++)
        {
            Frames[i]?.Dispose();

            (CacheItems[i] as IDisposable)?.Dispose();
        }

        this.PlotRequest?.Dispose();
    }

}
