/*
 * Resampler that computes each value from a caller-supplied point function instead of stored data.
 * Resample evaluates only the output cells whose centers fall inside ValidExtent. SamplePoints
 * evaluates points inside that extent and gives the no-data value elsewhere. Both split their work
 * across Parallel.SmartFor.
 */
using System.Linq;

namespace Geospatial.Rasters
{
    using Utility;
    using Geospatial.Vectors;

    using System;
    using System.Collections.Generic;

    public class FunctionalResampler<T> : IResample<T> where T : struct
    {
        public Extent ValidExtent { get; }
        public T? NoDataValue { get; }
        private readonly Func<Point, T> _evaluate;

        public FunctionalResampler(Extent ext, T? noDataValue, Func<Point, T> evaluate)
        {
            this.ValidExtent = ext;
            this.NoDataValue = noDataValue;
            _evaluate = evaluate;
        }

        public void Resample(ResampleArgs args, ref T[] outData)
        {
            args.EnsureBuffer(ref outData, this.NoDataValue.GetValueOrDefault());
            // Copied into a local because a ref parameter cannot be captured by the lambda below.
            var od = outData;

            var raster = args.Raster;

            // Restricts work to the sub-block of pixels whose centers ValidExtent covers; cells
            // outside it keep whatever EnsureBuffer left there.
            var subRange = raster.GetPixelRange(this.ValidExtent, PixelRangeOptions.CenterPixelCovered);
            Parallel.SmartFor(subRange.CellCount, (start, end) =>
            {
                for (int i = start; i <= end; ++i)
                {
                    // index in subpixelrange
                    int c = i % subRange.ColCount;
                    // Maps flat index i inside the sub-block to the full raster. With Left 2, Top
                    // 3, ColCount 4 and 10 raster columns, i = 5 gives c = 1, r = 4, sc = 3 and
                    // idx1D = 43.
                    int r = i / subRange.ColCount + subRange.Top;
                    int sc = c + subRange.Left;

                    int idx1D = r * raster.Cols + sc;

                    var cc2 = raster.CellCenter(idx1D);
                    od[idx1D] = _evaluate(cc2);
                }
            }, 4000);
        }

        public T[] SamplePoints(IList<Point> points)
        {
            var retn = new T[points.Count];
            var ndv = NoDataValue.GetValueOrDefault();
            Parallel.SmartFor(points.Count, (start, end) =>
            {
                for (int i = start; i <= end; ++i)
                {
                    var pt = points[i];
                    if (this.ValidExtent.Contains(pt))
                    {
                        retn[i] = _evaluate(points[i]);
                    }
                    else
                    {
                        retn[i] = ndv;
                    }
                }
            }, 4000);
            return retn;
        }
    }
}
