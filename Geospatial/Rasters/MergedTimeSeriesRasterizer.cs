/*
 * Merges several time series rasters into one. The raster grid comes from the first input, and
 * each whole-profile read goes to the input that owns that timestep.
 */
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Geospatial.Rasters;
using Rtree = Geospatial.Trees.StrTree;

namespace Geospatial.Rasters
{
	public class MergedTimeSeriesRasterizer<T> : MergedTimeSeriesResampler<T>, ITimeSeriesRaster<T>
		where T:struct
	{
		/// <inheritdoc/>
		public RasterDefinition RasterDefinition { get; }

		public MergedTimeSeriesRasterizer(IList<ITimeSeriesRaster<T>> inputs) : base(inputs.Select(input => input as ITimeSeriesResampler<T>).ToList())
		{
			if (inputs.Count == 0)
			{
				return;
			}

			RasterDefinition = inputs.First().RasterDefinition;
		}

		public void GetProfile(int profileIndex, ref T[] outData)
		{
			// Item1 is the input that owns this merged index, and Item3 is that input's own
			// profile index.
			var result = _timestepMap[profileIndex];
			var raster = result.Item1 as ITimeSeriesRaster<T>;
			raster.GetProfile(result.Item3, ref outData);
		}
    }
}
