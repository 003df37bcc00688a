using Geospatial.Rasters;
using System;
using Geospatial.Vectors;
using Utility.ContextActions;

namespace Geospatial.Rendering
{
    /// <summary>
    /// Class extends <see cref="ContextBase"/> to fire a map action when called.
    /// </summary>
    public class MapContextAction : ContextBase
    {
        /// <summary>
        /// Gets a map action when this is called.
        /// </summary>
        public Action<Point, RasterDefinition> MapAction { get; }

        /// <summary>
        /// Create a new context action.
        /// </summary>
        /// <param name="name">Name of this context action.</param>
        /// <param name="mapAction">Action to map when data request is made.</param>
        public MapContextAction(string name, Action<Point, RasterDefinition> mapAction) : this(name, true, mapAction)
        { }

        /// <summary>
        /// Create a new context action.
        /// </summary>
        /// <param name="name">Name of this context action.</param>
        /// <param name="enabled">Indicates whether this action is enabled by default.</param>
        /// <param name="mapAction">Action to map when data request is made.</param>
        public MapContextAction(string name, bool enabled, Action<Point, RasterDefinition> mapAction) : base(name, enabled)
        {
            // Stored as given, including null. The action takes the map point and its raster
            // definition, and this class never invokes it.
            MapAction = mapAction;
        }
    }
}
