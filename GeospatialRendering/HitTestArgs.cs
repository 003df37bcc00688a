using Geospatial.Rasters;
using Geospatial.Vectors;

namespace Geospatial.Rendering
{
    /// <summary>
    /// Event arguments that are sent by map controls when they are are clicked or otherwise wish to perform an action on the map.
    /// </summary>
    public class HitTestArgs
    {
        /// <summary>
        /// Gets/sets a value indicating the geographic location requested.
        /// </summary>
        public Point QueryPoint { get; set; }

        /// <summary>
        /// Gets/sets a value indicating the map windows definition.
        /// </summary>
        public RasterDefinition MapWindow { get; set; }

        /// <summary>
        /// The map window under the name the editing code reads.
        /// </summary>
        public RasterDefinition Window => MapWindow;

        /// <summary>
        /// Create a new instance for the mouse event.
        /// </summary>
        /// <param name="pt">Mouse position</param>
        /// <param name="map">Corresponding rasters definition for pt.</param>
        public HitTestArgs(Point pt, RasterDefinition map)
        {
            // Both are stored as given, with no null check.
            QueryPoint = pt;
            MapWindow = map;
        }
    }
}
