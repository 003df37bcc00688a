/*
 * Places tiles on a canvas at a single fixed scale, using only its world raster. Each tile is
 * positioned with zero translation and unit raster and tile scales, so tiles are moved but never
 * resized.
 */
using System.Collections.Generic;
using Geospatial.Rasters;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Geospatial.Rendering.TiledRenderingSystem
{
    public class UniformTileCanvas : ITileCanvas
    {
        #region public fields

        public ICanvas Canvas
        {
            get;
            private init;
        }

        #endregion

        #region Raster fields

        /// <summary>
        /// The setter is public, and SetWindow leaves this raster unchanged, so callers set it
        /// directly.
        /// </summary>
        public RasterDefinition CanvasWorldRaster { get; set; }

        /// <summary>
        /// This reads the raster as is, with no NaN fallback for a null raster as
        /// PyramidedTileCanvas uses.
        /// </summary>
        public double CellSize => CanvasWorldRaster.CellSize;

        #endregion

        #region Construction logic

        private static readonly ILogger _logger = LogHelper.GetLogger(nameof(UniformTileCanvas));

        public UniformTileCanvas(ICanvas cnv)
        {
            Canvas = cnv;
        }

        #endregion

        #region Tile Positioning

        public void SetWindow(Point upperLeft, double screenRasterCellSize) { }

        /// <summary>
        /// The default arguments are zero translation and scales of 1, so only the raster's left
        /// and top edges and the tile's column and row decide the offset.
        /// </summary>
        public void SetTilePositioningAndScale(RenderTile tile) =>
            ITileCanvas.SetTilePositioning(
                                           CanvasWorldRaster,
                                           tile);

        /// <summary>
        /// Unlike PyramidedTileCanvas, this loop does not invalidate the canvas afterwards.
        /// </summary>
        public void RefreshAllTilePositioningAndScales(IList<ActiveTile> activeTiles)
        {
            for (int i = 0; i < activeTiles.Count; i++)
            {
                SetTilePositioningAndScale(activeTiles[i].RenderTile);
            }
        }

        #endregion
    }
}
