/*
 * Lets a TiffWriter take its georeferencing from a RasterDefinition's left edge, top edge and cell
 * size.
 */
using Geospatial.Rasters;
using TiffAssist;
using Utility.Files;

namespace Geospatial.IO
{
	public static class TiffExtensions
	{
		public static void SetGeoLocation<T>(this TiffWriter<T> writer, RasterDefinition rasterDef) where T : struct
		{
			writer.SetGeoLocation(rasterDef.Left, rasterDef.Top, rasterDef.CellSize);
		}
	}
}
