using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Produces banded values on demand by calling a function with a band index and a location. No
    /// cell data is stored.
    /// </summary>
    public class FunctionalBandedResampler<T> : IBandedResampler<T> where T:struct
    {
        /// <summary>
        /// Gets the number of subsets, e.g. float[bandCount][cellCount]
        /// </summary>
        public int ProfileCount { get; }

        /// <summary>
        /// Gets the extent (spatial bounds) of where valid values can occur
        /// </summary>
        public Extent ValidExtent { get; }
        #region Constructors

 
        public FunctionalBandedResampler(int pfCount, Extent ext, T? noDataValue, Func<int, Point, T> evaluate)
        {
            this.ProfileCount = pfCount;
            this.ValidExtent = ext;
            this.NoDataValue = noDataValue;
            _evaluate =  evaluate;
        }

        #endregion

        #region ISurface Implementation

        /// <summary>
        /// Gets the no-data value which identifies cells that are to be considered as invalid or empty.
        /// </summary>
        public T? NoDataValue { get; }

        #endregion

        #region IBandedResampler implementation


        /// <summary>
        /// Resamples the specified profile (zero based index) based on the provided <see cref="RasterDefinition"/>.
        /// </summary>
        /// <param name="profileIndex">Zero based index of the profile to resample</param>
        public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
        {
            // Only cells inside the pixel range below are written. Every other cell keeps what the
            // buffer holds after this call.
            args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());

            var od = outData;
            var raster = args.Raster;
            // Only cells whose centre falls inside ValidExtent are evaluated.
            var subRange = raster.GetPixelRange(ValidExtent, PixelRangeOptions.CenterPixelCovered);
            Utility.Parallel.SmartFor(subRange.CellCount, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    // Turns a position within the sub-range into an index into the full raster.
                    // Example: Left=2, Top=1, ColCount=3 and Cols=10; i=4 gives c=3, r=2, pos=23.
                    int c = i % subRange.ColCount;
                    int r = (i / subRange.ColCount) + subRange.Top;
                    c = c + subRange.Left;
                    int pos = r * raster.Cols + c;
                    // Runs on several threads at once, so the evaluate function must allow
                    // concurrent calls.
                    od[pos] = _evaluate(profileIndex, raster.CellCenter(pos));
                }
            });
        }

    
        /// <summary>
        /// Returns a 2D array of each profile's values at the given points.
        /// </summary>
        public T[,] SamplePoints(IList<Point> points)
        {
            // Indexed as [profile, point]. Profiles are filled one after another, and the points
            // within each profile are filled in parallel.
            var retn = new T[ProfileCount, points.Count];
            var ndv = NoDataValue.GetValueOrDefault();
            for (int profileIndex = 0; profileIndex < ProfileCount; profileIndex++)
            {
                Utility.Parallel.SmartFor(points.Count, (start, end) =>
                {
                    for (int i = start; i <= end; i++)
                    {
                        var p = points[i];
                        // Tests the point itself against ValidExtent. Points outside get the
                        // no-data value, or default(T) when none is set.
                        if (ValidExtent.Contains(p))
                        {
                            retn[profileIndex, i] = _evaluate(profileIndex, points[i]);
                        }
                        else
                        {
                            retn[profileIndex, i] = ndv;
                        }
                    }
                });
            }

            return retn;
        }

        public T[] SamplePoints(IList<Point> points, int profileIndex)
        {
            var retn = new T[points.Count];
            var ndv = NoDataValue.GetValueOrDefault();

            Utility.Parallel.SmartFor(points.Count, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    var p = points[i];
                    if (ValidExtent.Contains(p))
                    {
                        retn[i] = _evaluate(profileIndex, points[i]);
                    }
                    else
                    {
                        retn[i] = ndv;
                    }
                }
            });

            return retn;
        }

        /// <summary>
        /// Resampling the entire set of profiles/bands at once is not supported.
        /// </summary>
        public void Resample(ResampleArgs args, ref T[,] outData)
        {
            // Callers have to request one profile at a time through the indexed overload.
            throw new NotSupportedException();
        }

 

        /// <summary>
        /// Gets a value indicating whether can resample in parallel. Functionaly resamplers generally are all numeric expressions that can be evaluated independently and in parallel
        /// so they can always resample in parallel.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance can resample in parallel; otherwise, <c>false</c>.
        /// </value>
        public bool CanResampleInParallel {
            get { return true; }
        }

        /// <summary>
        /// Receives a zero-based profile index and a point in the grid's coordinates.
        /// </summary>
        Func<int, Point, T> _evaluate;

        #endregion
    }
}
