/*
 * Describes a canvas that places raster tiles for a world window. Its static helper turns a tile's
 * column and row into whole-pixel offsets on the tile image.
 */
using System;
using System.Collections.Generic;
using Geospatial.Rasters;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;

namespace Geospatial.Rendering.TiledRenderingSystem
{
    public interface ITileCanvas
    {
        ICanvas Canvas { get; }

        double CellSize { get; }

        RasterDefinition CanvasWorldRaster { get; }

        void SetWindow(Point upperLeft, double screenRasterCellSize);

        void SetTilePositioningAndScale(RenderTile tile);

        void RefreshAllTilePositioningAndScales(IList<ActiveTile> activeTiles);

        /// <summary>
        /// Positions a tile with the tile-present values for all calculations.
        /// </summary>
        static void SetTilePositioning(
            RasterDefinition worldRaster,
            RenderTile tile,
            double rasterTranslationX = 0,
            double rasterTranslationY = 0,
            double rasterScale = 1,
            double tileScale = 1)
        {
            // Converts the world raster's left edge into cell units and adds the pan scaled back
            // by rasterScale.
            double rasterDx = worldRaster.Left / worldRaster.CellSize + (rasterTranslationX / rasterScale);
            double rasterDy = (worldRaster.Top / worldRaster.CellSize) - (rasterTranslationY / rasterScale);

            // Each tile column moves the offset by 256 times tileScale. Example: Left = 1000 and
            // CellSize = 10 give rasterDx = 100, so column 2 at tile scale 1 lands at 512 - 100 =
            // 412.
            double tileDx = (256d * tile.TileColumn * tileScale) - rasterDx;
            // On the Y axis the raster term is added, not subtracted, because Top is taken
            // positive upward in world units.
            double tileDy = (256d * tile.TileRow * tileScale) + rasterDy;

            // Rounding snaps tiles to whole pixels.
            tileDx = Math.Round(tileDx);
            tileDy = Math.Round(tileDy);
            tile.Image.SetCanvasOffsets(tileDx, tileDy);
        }
    }
}
