using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
	/// <summary>
	/// A time series raster which was derived from a banded raster.  That is, the	specific time for a
	/// particular profile number is predefined.
	/// </summary>
	/// <typeparam name="T"></typeparam>
	internal class VirtualTimeSeriesRaster<T> : VirtualTimeSeriesResampler<T>, ITimeSeriesRaster<T> where T : struct
	{
		private readonly IBandedRaster<T> _banded;

		/// <summary>
		/// Grid and data both come from the same banded raster.
		/// </summary>
		public RasterDefinition RasterDefinition => _banded.RasterDefinition;

		public VirtualTimeSeriesRaster(IBandedRaster<T> banded, IList<DateTime> timesteps) : base(banded, timesteps)
		{
			_banded = banded;
		}
		public void GetProfile(int profileIndex, ref T[] outData)
		{
			var args = new ResampleArgs(this.RasterDefinition);
			// The lookup goes through Times and back to a band index by binary search, so Times
			// must be ascending for every profile to be reachable.
			this.Resample(args, this.Times[profileIndex], ref outData);
		}
	}
}
