using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using Utility;
using Utility.Memory;

namespace Geospatial.Rasters
{
	/// <summary>
	/// The LazyRaster is a cacheable raster grid that can be enumerated from disk or 
	/// elsewhere. It can self-unload (set array to null) to allow GC to free memory.
	/// </summary>
	public class LazyRaster :
		IRaster<float>,
		IResample<float>, 
		ISurface<float>,
		IRasterDefinition,
		ICachedElement
	{
		public float? NoDataValue => -9999;

		public RasterDefinition RasterDefinition { get; private set; }

		public Extent ValidExtent => RasterDefinition.Extent;

		public long LastAccessTime { get; private set; }

		/// <summary>
		/// Counts four bytes per cell only while data is loaded; an evicted raster reports zero.
		/// </summary>
		public int SizeInBytes
		{
			get
			{
				// Touch is used here so asking for the size does not force the data to load.
				if (_lazy.Touch() != null)
					return RasterDefinition.CellCount * 4;
				return 0;
			}
		}

		private readonly LazyThreadsafe<float[]> _lazy;

		public LazyRaster(RasterDefinition def, Func<float[]> getData)
		{
			this.RasterDefinition = def;
			_lazy = new LazyThreadsafe<float[]>(getData);
		}

		/// <summary>
		/// Calls Acquire on the lazy threadsafe object, and returns the
		/// data. This is used internally when accessing the data of the
		/// raster. 
		/// </summary>
		/// <returns>The get data.</returns>
		public float[] EnsureGetData()
		{
			var ret = _lazy.Acquire();
			// The access time is updated on every read so a cache can evict the least recently
			// used rasters first.
			LastAccessTime = DateTime.Now.Ticks;
			return ret;
		}

		public void Resample(ResampleArgs args, ref float[] outData)
		{
			RasterOperations.Resample(RasterDefinition, EnsureGetData(), args, ref outData);
		}

		public float SamplePoint(Geospatial.Vectors.Point point)
		{
			//find the point in the raster grid...
			int idx = RasterDefinition.CellIndexBounded(point);
			// Points outside the grid return the no-data value without loading the data.
			if (idx == -1)
			{
				return NoDataValue.Value;
			}
			return EnsureGetData()[idx];
		}

		public float[] SamplePoints(IList<Vectors.Point> points)
		{
			float[] data = null;
			float[] ret = new float[points.Count];
			float NoDataValue = this.NoDataValue.Value;
			for (int i = 0; i < points.Count; i++)
			{
				var p = points[i];
				int idx = RasterDefinition.CellIndexBounded(p);
				if (idx == -1)
				{
					ret[i] = NoDataValue;
				}
				else
				{
					// Data is loaded on the first in-bounds point only, so a batch that falls
					// wholly outside never triggers a load.
					if (data == null)
						data = EnsureGetData();
					ret[i] = data[idx];
				}
			}
			return ret;
		}

		public void Evict()
		{
			_lazy.Evict();
			// Eviction also resets the access time, keeping the recorded time current after the
			// data is released.
			LastAccessTime = DateTime.Now.Ticks;
		}

		public PairedData.IProfile<float> CutLine(Polyline pl, InterpolationMode mode)
		{
			throw new NotSupportedException();
		}

		public PairedData.IProfile<float>[] CutLines(IList<Polyline> lines, InterpolationMode mode)
		{
			throw new NotSupportedException();
		}
	}
}
