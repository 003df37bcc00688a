/*
 * Calls a callback once for each raster cell selected by an extent, using the CenterPixelCovered
 * option. The raster definition given at construction supplies both the pixel range and the
 * row/column-to-index mapping.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;
using System;

namespace Geospatial.Rasterizers {
    public class ExtentRasterizer {
        private readonly RasterDefinition _raster;

        public ExtentRasterizer(RasterDefinition raster) {
            _raster = raster ?? throw new ArgumentNullException(nameof(raster));
        }

        public void Rasterize(Extent ext, Action<int> fillCellAction) {
            PixelRange pxRange = _raster.GetPixelRange(ext, PixelRangeOptions.CenterPixelCovered);
            // When the range is null, no callback runs.
            if (pxRange.IsNull()) return;
            // Both bounds are inclusive, so MinRow equal to MaxRow still visits one row. Columns
            // vary fastest.
            for (Int32 i = pxRange.MinRow; i <= pxRange.MaxRow; i++) {
                for (Int32 j = pxRange.MinCol; j <= pxRange.MaxCol; j++) {
                    Int32 cellIndex = _raster.CellIndex(i, j);
                    fillCellAction(cellIndex);
                }
            }
        }

    }
}
