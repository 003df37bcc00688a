/*
 * Extends a blocked raster definition with a grid whose cells are tiles, and derives per-tile and
 * shifted raster definitions from that grid.
 */
using Utility.ByteOps;
using Utility.Concurrency;

namespace Geospatial.Rasters
{
    public interface ITiledRasterDefinition : IBlockedRasterDefinition
    {
        int TileSize { get; } // Since SuperTileCache works in Tiles, we need to know what TileSize this RasterDefinition is based on.

        RasterDefinition TiledRasterDefinition { get; }

        public RasterDefinition GetTileRasterDefinition(long blockIndex) => TiledRasterDefinition.GetCellRasterDefinition(blockIndex, TileSize);
        public RasterDefinition GetTileRasterDefinition(Pixel tileIdx) => GetTileRasterDefinition(tileIdx.To1D(TiledRasterDefinition.Cols));
        public RasterDefinition GetRenderBlockTileDefinition()
        {
            var td = TiledRasterDefinition;
            // The shift is half of CellSize divided by TileSize: with CellSize 2560 and TileSize
            // 256, the definition is translated by 5 and -5.
            var inc = td.CellSize / TileSize * 0.5;
            var adjustedTileDef = td.Translate(inc, -inc);
            return adjustedTileDef;
        }
    }
}
