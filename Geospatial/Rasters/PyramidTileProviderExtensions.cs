using System;

namespace Geospatial.Rasters
{
	public static class PyramidTileProviderExtensions
	{
		/// <summary>
		/// Wraps the pyramid tile provider in a raster pyramid.
		/// </summary>
		/// <returns>A raster pyramid over the given provider.</returns>
		/// <param name="ftp">The pyramid tile provider.</param>
		public static RasterPyramid<T> AsRasterizer<T>(this IPyramidTileProvider<T> ftp) where T : struct, IEquatable<T>
		{
			return new RasterPyramid<T>(ftp);
		}
	}
}
