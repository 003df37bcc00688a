/*
 * Builds the list of per-layer values under the mouse and shows it in a tooltip control on the
 * map's annotation canvas. Entries come from two places. First, MapHover is called on every leaf
 * render layer, after groups are flattened recursively. Second, pixel values are read from the
 * cached rendered tile that contains the point. Entries for the map's selected layer are moved to
 * the front. The constructor adds the control to the canvas, Update positions it centered under
 * the cursor, and Dispose removes it.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Rendering.Layers.Attributes;
using Geospatial.Vectors;
using Geospatial.Rasters;
using Microsoft.Extensions.Logging;
using Utility.Interfaces;
using Utility.Logging;


namespace Geospatial.Rendering.Systems.Annotations;

/// <summary>Will draw ToolTip control on top of a single map tile that holds a mouse position</summary>
public class ToolTipAnnotation : IMapAnnotation
{
    private static readonly ILogger _logger = LogHelper.GetLogger("ToolTipAnnotation");
    private bool _isDisposed = false;
    public bool IsDisposed => _isDisposed;
    /// <summary>
    /// One list is reused by every Update: it is cleared at the start and then handed to the
    /// control through SetToolTips.
    /// </summary>
    private List<LayerToolTip> _toolTipTempCache = new List<LayerToolTip>();
    private PyramidedTileManager _map;
    private Func<bool> _isEnabled;
    private IMapToolTip _toolTip;

    public ToolTipAnnotation(PyramidedTileManager map, IMapToolTip toolTipControl, Func<bool> isEnabled=null)
    {
        _map = map;
        _toolTip = toolTipControl;
        _isEnabled = isEnabled;

        map.AnnotationCanvas.AddChild(toolTipControl);
    }

    public void Update(HitTestArgs hta)
    {
        ((IMapAnnotation)this).ValidateNotDisposed();

        // A disabled annotation or null hit-test arguments hide the tooltip.
        if (!(_isEnabled?.Invoke() ?? true) || hta == null)
        {
            _toolTip.SetVisibility(false);
            return;
        }

        object cache = null; // ignored cache for tooltips

        // First, for hittesting vector data
        RasterDefinition window = hta.Window;
        // A null window returns without changing visibility, so whatever the tooltip showed before
        // stays on screen.
        if (window.IsNull())
            return;

        _toolTipTempCache.Clear();
        Point queryCoord = hta.QueryPoint;
        var selLayer = _map.SelectedRenderLayer;
        foreach (var site in FlattenRenderLayerCollections(_map.RenderContext))
        {
            List<MapHover> mapHovers = null;
            try
            {
                // A null leaf yields null, and a layer that throws is turned into a single error
                // entry in the catch below, so one failing layer does not stop the others.
                mapHovers = site?.MapHover(hta, ref cache) ?? null;
            }
            catch (Exception ex)
            {
                mapHovers = [new(Point.Origin, "Error sampling " + ((IDisplayName)site).DisplayName)];
                _logger.LogOnce(LogLevel.Warning, $"Error in tooltip sampling {ex.Message}");
            }
            if (mapHovers != null && mapHovers.Count > 0)
                foreach (var mh in mapHovers)
                {
                    if (mh != null)
                    {
                        var toolTip = new LayerToolTip() { RenderLayer = site, ToolTipValue = mh.Label };
                        // Insert(0) only runs when the list already has entries; for an empty list
                        // Add puts the entry first anyway.
                        if (site.Equals(selLayer) && _toolTipTempCache.Count > 0)
                            _toolTipTempCache.Insert(0, toolTip);
                        else
                            _toolTipTempCache.Add(toolTip);
                    }
              }
        }

        // Now overlay actual raster data. 
        // The tricky part here is that the raster data could be displaying a coarse representation and our mouse cursor could be 
        // over an area within the tile that doesn't have raster data even though one of the render layers do!
        PlotRequest rp = _map.TryGetRenderedData(queryCoord); // get the cached raster data
        if (rp != null)
        {
            window = rp.RasterQuery;
            // The point is checked against the tile's window before CellIndex is called, so the
            // index is only computed for points inside the raster.
            if (window.Contains(queryCoord))
            {
                // The plot's raster data lock is held while the buffers are read.
                lock (rp.RasterDataLock)
                {
                    var rd = rp.RasterData;
                    if (rd != null && rd.Count > 0)
                    {
                        window = rp.RasterQuery;
                        var rasterIndex = window.CellIndex(queryCoord);
                        foreach (var kvp in rd)
                        {
                            try
                            {
                                // Every layer's buffer in the tile shares the tile window, so one
                                // cell index addresses all of them.
                                float currVal = kvp.Value.Memory.Span[rasterIndex];
                                if (currVal == -9999f) // "None" here
                                    continue;
                                var rl = kvp.Key;
                                var toolTip = new LayerToolTip() { RenderLayer = rl, ToolTipValue = currVal };
                                if (rl.Equals(selLayer) && _toolTipTempCache.Count > 0)
                                    _toolTipTempCache.Insert(0, toolTip);
                                else
                                    _toolTipTempCache.Add(toolTip);
                                
                            }
                            catch (Exception ex)
                            {
                                // A failed read is logged and skipped, and the remaining layers
                                // are still sampled.
                                _logger.LogError(ex, "Potential memory bug with grabbing data from _activeTile");
                            }
                        }
                    }
                }
            }
        }

        if (_toolTipTempCache.Count > 0)
        {
            _toolTip.SetToolTips(_toolTipTempCache);
            _toolTip.SetVisibility(true);
            double width = _toolTip.ActualWidth;
            // A width of 0 or NaN from the control falls back to 100 pixels for centering.
            if (width == 0.0 || double.IsNaN(width))
                width = 100.0;
            var qsx = _map.ConvertWorldCoordinateToScreenPixel(hta.QueryPoint);
            // The tooltip is centered on the cursor and sits 24 pixels below it. For a cursor at
            // screen x 500 and a width of 100, the left edge is at 450.
            _toolTip.SetCanvasOffsets(qsx.X - (width * 0.5), qsx.Y + 24);
            _map.AnnotationCanvas.SetZIndex(_toolTip, 100000);
        }
        else
        {
            _toolTip.SetVisibility(false);
        }
    }
    
    public void Dispose()
    {
        ((IMapAnnotation)this).ValidateNotDisposed();
        // The null-conditional skips the removal when the map has no annotation canvas; the
        // annotation is marked disposed either way.
        _map.AnnotationCanvas?.RemoveChild(_toolTip);
        _isDisposed = true;
    }
    // Recursively flatten grouping layers and their children
    private IEnumerable<IRenderLayer> FlattenRenderLayerCollections(IRenderLayer rl)
    {
         // A layer that is not a collection is yielded itself, null included. Collections yield
         // their leaves depth-first in child order, so group[A, group[B, C]] gives A, B, C.
         if (rl is not IRenderLayerCollection c)
        {
            yield return rl;
            yield break;
        }
        foreach (var lyr in c.Layers)
        {
            foreach (var child in FlattenRenderLayerCollections(lyr)) 
            {
                yield return child;
            }
        }
    }
}
/// <summary>
/// One tooltip row pairs the source layer with its value: a MapHover label from hit testing, or a
/// boxed float pixel value from the rendered tile.
/// </summary>
public struct LayerToolTip
{
    public IRenderLayer RenderLayer { get; set; }
    public object ToolTipValue { get; set; } // ToolTipValue either pixel data or HitTest data
}
