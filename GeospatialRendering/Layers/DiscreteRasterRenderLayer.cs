/*
 * Renders an integer raster as a color layer. Each render resamples the source over the plot's
 * query area with nearest-neighbour lookup into a pooled scratch buffer. A ColorMap then turns
 * each value into a color in a second pooled buffer, and that buffer is splatted onto the plot.
 */
using System;
using Utility.Memory;
using Utility.Patterns;
using Geospatial.Rasters;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Layers
{
	public class DiscreteRasterRenderLayer : RenderLayer
	{
		public override Extent ValidExtent => _raster.ValidExtent;

		public int NoDataValue { get; }

		private readonly IResample<int> _raster;
		private readonly ColorMap<int> _map = new ColorMap<int>();
		public DiscreteRasterRenderLayer(IResample<int> raster)
		{
			if (raster == null) { throw new ArgumentNullException(nameof(raster)); }

			_raster = raster;
			Name = "DiscreteRasterRenderLayer";
		}

		protected override bool RenderInternal(PlotRequest plot)
		{
			if (plot == null)
			{
				return false;
			}

			// Returns false before touching the scratch pool when the query misses the raster's
			// valid extent, so the caller can tell nothing was drawn.
			if (!plot.RasterQuery.Overlaps(_raster.ValidExtent))
			{
				return false;
			}

			//get scratch space
			using (BufferHandle<int> bufferHandle = plot.IntegerScratchSpace.Acquire()) 
			{
				int[] buffer = bufferHandle.Buffer;

				// Nearest lookup returns stored values only, so every resampled value is an
				// existing category that the color map can look up.
				var args = new ResampleArgs(plot.RasterQuery, InterpolationMode.Nearest);
				_raster.Resample(args, ref buffer);

				// The second buffer is acquired while the first is still held, so source values
				// and painted colors stay in separate arrays.
				using (BufferHandle<int> scratchBufferHandle = plot.IntegerScratchSpace.Acquire()) 
				{
					//map the values of the source raster to a buffer.
					_map.ParallelPaint(NoDataValue, buffer, scratchBufferHandle.Buffer);

					//splat onto the target  raster.
					plot.Splat(scratchBufferHandle.Buffer);
				}
				return true;
			}
		}

	}
}
