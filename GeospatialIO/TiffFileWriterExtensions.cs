/*
 * Extension helpers that set a TIFF tag set's upper-left corner and cell size, either from a
 * raster definition or from an explicit point.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;
using H5Assist;
using TiffBinaryReader;

namespace Geospatial.IO
{
	public static class TiffFileWriterExtensions
	{
		public static void SetLocation(this TagMetadata file, RasterDefinition rdef)
		{
			file.SetLocation(rdef.Left, rdef.Top, rdef.CellSize);
		}

		public static void SetLocation(this TagMetadata file, Point upperLeft, double cellSize)
		{
			file.SetLocation((double)upperLeft.X, (double)upperLeft.Y, cellSize);
		}
	}
}
