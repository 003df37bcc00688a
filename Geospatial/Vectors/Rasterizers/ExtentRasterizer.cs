/*
 * Turns an extent into raster cells: it asks the raster definition for the extent's pixel range
 * and passes each cell index in it, row by row, to a callback.
 */
using System;
using System.Buffers;
using Geospatial.GIS.CellMaps;
using Geospatial.Rasters;
using Utility;
using Utility.DataStructures;
using Utility.Progress;

namespace Geospatial.Vectors.Rasterizers;

public class ExtentRasterizer {
	private readonly RasterDefinition _raster;

	public ExtentRasterizer(RasterDefinition raster) {
		if(raster.IsNull())
			throw new ArgumentNullException(nameof(raster));
		_raster = raster;
	}

	public void Rasterize(Extent ext, Action<int> fillCellAction) {
		PixelRange range = _raster.GetPixelRange(ext, PixelRangeOptions.CenterPixelCovered);

		// With a null range the callback is never called.
		if (range.IsNull()) {
			return;
		}

		for (int r = range.MinRow; r <= range.MaxRow; r++) {
			for (int c = range.MinCol; c <= range.MaxCol; c++) {
				fillCellAction.Invoke(_raster.CellIndex(r, c));
			}
		}
	}
}
