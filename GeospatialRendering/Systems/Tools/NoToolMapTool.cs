/*
 * Tool whose hooks all do nothing; it has no key callback, so IsKeyPressed would throw.
 */
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Vectors;
using Utility.Extensions;

namespace Geospatial.Rendering.Systems.Tools;

public class NoToolMapTool : MapTool
{
    public NoToolMapTool(PyramidedTileManager map)
        : base(map, false, null)
    {
    }

}
