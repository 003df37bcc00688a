/*
 * Wraps a float time series resampler so that its output is seen through an optional spatial
 * transformer and an optional value transformer. For each grid request, the caller's grid is
 * carried back into the source's space with the inverted transformer, the source is read there,
 * and the values are warped onto the caller's grid. After that, the value transformer runs in
 * place on the result. Point sampling follows the same order, moving the points back before
 * sampling. Either transformer may be null, in which case its step is skipped and calls pass
 * straight through.
 */
using Geospatial.PairedData;
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Returns a resampler where the underlying data are transformed by the given SpatialTransformer
    /// and IValueTransformer
    /// </summary>
    internal class TransformedTimeSeriesResampler : ITimeSeriesResampler<float>
    {
        private readonly ITimeSeriesResampler<float> _resampler;

        protected readonly ISpatialTransformer _spatialTransformer;
        /// <summary>
        /// Inverse of _spatialTransformer, or null when none is given. It takes output-space grids
        /// and points back into the source's space.
        /// </summary>
        protected readonly ISpatialTransformer _reversed;
        protected readonly IValueTransformer<float> _valueTransformer;
        /// <summary>
        /// Double-valued form of _valueTransformer, used only when cloning a sampled TimeSeries in
        /// SamplePointTimeSeries.
        /// </summary>
        protected readonly IValueTransformer<double> _valueTransformerD;

        public Extent ValidExtent
        {
            get
            {
                if (_spatialTransformer != null)
                {
                    return _resampler.ValidExtent.Transform(_spatialTransformer);
                }
                return _resampler.ValidExtent;
            }
        }

        public float? NoDataValue => _resampler.NoDataValue;

        public IReadOnlyList<DateTime> Times => _resampler.Times;

        public bool CanInterpolateTimesteps => _resampler.CanInterpolateTimesteps;

        public int ProfileCount => _resampler.ProfileCount;

        public bool CanResampleInParallel => _resampler.CanResampleInParallel;

        public TransformedTimeSeriesResampler(ITimeSeriesResampler<float> resampler, ISpatialTransformer spatialTransformer, IValueTransformer<float> valueTransformer)
        {
            _resampler = resampler;
            _spatialTransformer = spatialTransformer;
            _reversed = (spatialTransformer != null) ? spatialTransformer.GetInvertedTransformer() : null;
            _valueTransformer = valueTransformer;

            if (_valueTransformer != null)
            {
                // we secretly allow the user to supply any value transformer which works on floats
                // and stuff it inside of a double valued value transformer
                _valueTransformerD = new ActionValueTransformer<double>((buf, ndv) =>
                {
                    // Each call copies the doubles into a new float buffer, transforms that
                    // buffer, then copies back. Values therefore pass through float precision.
                    var fbuf = new float[buf.Length];
                    for (int i = 0; i < buf.Length; i++)
                    {
                        fbuf[i] = (float)buf[i];
                    }

                    // The no-data value is narrowed to float as well, so it is compared on the
                    // same footing as the converted cells.
                    _valueTransformer.Transform(fbuf, (float?)ndv);

                    for (int i = 0; i < buf.Length; i++)
                    {
                        buf[i] = fbuf[i];
                    }
                });
            }
        }

        public void Resample(ResampleArgs args, DateTime time, ref float[] outData)
        {
            if (_reversed != null)
            {
                // The warped request describes the caller's grid as mapped back into source space.
                // warpedData starts as null so that the source's Resample supplies a buffer for
                // that grid.
                var warpedArgs = GetWarpedArgs(args);
                float[] warpedData = null;
                _resampler.Resample(warpedArgs, time, ref warpedData);
                // WarpData moves the source-space values onto args.Raster using _reversed, writing
                // into outData.
                RasterOperations.WarpData(warpedArgs.Raster, warpedData, args.Raster, ref outData, _reversed);
            }
            else
            {
                _resampler.Resample(args, time, ref outData);
            }

            // The value transform runs after warping, in place on the output grid, and is given
            // the source's no-data value.
            if (_valueTransformer != null)
            {
                _valueTransformer.Transform(outData, this.NoDataValue);
            }
        }

        /// <summary>
        /// Same steps as the time overload. The profile index is passed unchanged because this
        /// wrapper shares the source's Times.
        /// </summary>
        public void Resample(ResampleArgs args, int profileIndex, ref float[] outData)
        {
            if (_reversed != null)
            {
                var warpedArgs = GetWarpedArgs(args);
                float[] warpedData = null;
                _resampler.Resample(warpedArgs, profileIndex, ref warpedData);
                RasterOperations.WarpData(warpedArgs.Raster, warpedData, args.Raster, ref outData, _reversed);
            }
            else
            {
                _resampler.Resample(args, profileIndex, ref outData);
            }
            if (_valueTransformer != null)
            {
                _valueTransformer.Transform(outData, this.NoDataValue);
            }
        }

        /// <summary>
        /// Returns args unchanged when there is no inverse; otherwise it returns the request
        /// transformed into source space.
        /// </summary>
        private ResampleArgs GetWarpedArgs(ResampleArgs args)
        {
            if (_reversed == null)
            {
                return args;
            }

            return args.Transform(_reversed);
        }

        public TimeSeries SamplePointTimeSeries(Point pt)
        {
            if (_reversed != null)
            {
                // The single point is moved into source space before sampling, just as the grid is
                // in Resample.
                pt = _reversed.Transform(new Point[] { pt })[0];
            }

            var result = _resampler.SamplePointTimeSeries(pt);
            if (_valueTransformer != null)
            {
                // With a value transformer, the caller gets the clone made through the double
                // wrapper instead of the series sampled from the source.
                result = result.Clone(_valueTransformerD);
            }
            return result;
        }

        /// <summary>
        /// Performs the (optional) spatial transform and value transform and returns an array.
        /// </summary>
        public float[,] SamplePoints(IList<Point> points)
        {
            float[,] result;
            if (_reversed != null)
            {
                // The source is sampled as a banded resampler, with the points already moved back
                // into source space.
                result = (_resampler as IBandedResampler<float>).SamplePoints(_reversed.Transform(points));
            }
            else
            {
                result = (_resampler as IBandedResampler<float>).SamplePoints(points);
            }

            if (_valueTransformer != null)
            {
                _valueTransformer.Transform(result, this.NoDataValue);
            }

            return result;
        }

        public float[] SamplePoints(IList<Point> points, int profileIndex)
        {
            float[] result;
            if (_reversed != null)
            {
                // Same as the all-profile overload, but it returns values for the one given
                // profile only.
                result = (_resampler as IBandedResampler<float>).SamplePoints(_reversed.Transform(points), profileIndex);
            }
            else
            {
                result = (_resampler as IBandedResampler<float>).SamplePoints(points, profileIndex);
            }

            if (_valueTransformer != null)
            {
                _valueTransformer.Transform(result, this.NoDataValue);
            }
            return result;
        }
        public void Resample(ResampleArgs args, ref float[,] outData)
        {
            throw new NotImplementedException();
        }
    }
}
