using Geospatial.Rasters;
using Utility.Constraints;

namespace Geospatial.Vectors.Rasterizers
{
    /// <summary>
    /// Class to control scalar polygon rendering to discrete rasters
    /// </summary>
    public class RenderOptions
    {
        /// <summary>
        /// Method by which to render the pixels of the raster
        /// </summary>
        public CellRenderMethod CellRenderMode { get; set; }


        /// <summary>
        /// Policy in how to handle cells with less water than the min wet/dry threshold allows
        /// </summary>
        public ShallowBehavior ShallowBehaviorMode { get; set; }


        /// <summary>
        /// Smallest amount of water that should be rendered by this method (meters, float)
        /// </summary>
        public float MinWSPlotTolerance { get; set; }
    }
}
