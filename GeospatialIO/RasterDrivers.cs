/*
 * Defines driver identifier strings and a shared driver descriptor whose Instantiate delegate
 * builds a float resampler from a string.
 */
using System;
using Geospatial.Rasters;

namespace Geospatial.IO
{
	public static class RasterDrivers
	{
		public const string GdalTiff = "GDAL/GTIFF";
		public const string GdalWMS = "GDAL/WMS";
		public const string NativeTiff = "Native/GTIFF";


		/// <summary>
		/// Created with every field left unset.
		/// </summary>
		public static RasterDriver GDALDriver = new RasterDriver()
		{

		};
	}



	public class RasterDriver
	{
		public string UniqueID;
		public string FriendlyName;
		public string Description;

		public Func<string, IResample<float>> Instantiate;

	}
}
