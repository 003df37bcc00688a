using Geospatial.Vectors;
using System.Collections.Generic;
using Utility.ContextActions;

namespace Geospatial.Rendering.Layers
{
	/// <summary>
	/// ValidExtent bounds the data. The hit and hover methods take the cursor query and return
	/// lists of items.
	/// </summary>
	public interface IRenderLayer
    {
        string Name { get; set; }

        Extent ValidExtent { get; }

        bool Render(PlotRequest plot);

        /// <summary>
        /// Renders with a cache object that the caller keeps between renders of the same frame.
        /// </summary>
        bool Render(PlotRequest plot, ref object cache);

        /// <summary>
        /// Changes whenever what the layer would draw changes; a frame drawn at an equal state is
        /// still valid.
        /// </summary>
        long GetRenderState();

        List<IContextBase> GetLayerContextActions();
        List<IContextBase> GetMapContextActions(HitTestArgs hitTest);
        List<IMapHover> MapHover(HitTestArgs hitTest, PlotRequest plot);

        /// <summary>
        /// The hovers for a tooltip, which draws nothing: the hover actions get a one-cell request
        /// at the query point to highlight into. The cache is not used.
        /// </summary>
        List<MapHover> MapHover(HitTestArgs hitTest, ref object cache)
        {
            using var plot = new PlotRequest(new Rasters.RasterDefinition(hitTest.QueryPoint, hitTest.Window.CellSize, 1, 1));
            return MapHover(hitTest, plot).OfType<MapHover>().ToList();
        }
    }

    public interface IRenderLayerCollection : IRenderLayer, IEnumerable<IRenderLayer>
    {
        List<IRenderLayer> Layers { get; }
    }
}
