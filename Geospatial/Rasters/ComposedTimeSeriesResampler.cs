/*
 * Combines two time-series resamplers into one series whose timesteps, extent, no-data value and
 * event subscribers all come from the base resampler. For each base step, the second source is
 * looked up by exact timestamp. Its values, or a no-data fill when it has no such step, are
 * combined with the base values by the supplied delegate, and the result ends up in the second
 * buffer. The whole-series, point, memory and time-based entry points all feed into the per-index
 * Resample or SamplePoints overloads.
 */
using Geospatial.PairedData;
using System;
using System.Collections.Generic;
using System.Text;
using Utility.Memory;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Time-series version of the composed resampler. The second source is matched by timestamp,
    /// not by band index, so the two series may have different steps.
    /// </summary>
    internal class ComposedTimeSeriesResampler<T> : ITimeSeriesResampler<T>
        where T : unmanaged, IEquatable<T>
    {
        private readonly ITimeSeriesResampler<T> _baseRes;
        private readonly ITimeSeriesResampler<T>? _altBandedResampler;
        /// <summary>
        /// Called with the base values first and the second source's values second, and callers
        /// read the composed result from the second array.
        /// </summary>
        private readonly ConverterDelegates.Convert<T> _composeInPlace;

        /// <summary>
        /// Handlers are attached to the base resampler, the only source of timesteps this class
        /// reports.
        /// </summary>
        public event TimestepAddedEvent TimestepAdded
        {
            // A subscriber hears only of steps added to the base series, while steps added to the
            // second source raise nothing here.
            add { if (_baseRes != null) _baseRes.TimestepAdded += value; }
            remove { if (_baseRes != null) _baseRes.TimestepAdded -= value; }
        }

        public int ProfileCount => _baseRes.ProfileCount;

        public Vectors.Extent ValidExtent => _baseRes.ValidExtent;

        public T? NoDataValue => _baseRes.NoDataValue;

        public bool CanInterpolateTimesteps => false;

        public IReadOnlyList<DateTime> Times => _baseRes.Times;

        public ComposedTimeSeriesResampler(ITimeSeriesResampler<T> baseRes, ITimeSeriesResampler<T>? altResampler, ConverterDelegates.Convert<T> composeInPlace)
        {
            _baseRes = baseRes;
            _altBandedResampler = altResampler;
            _composeInPlace = composeInPlace;
        }

 
        /// <summary>
        /// With no second source, the base resampler alone decides.
        /// </summary>
        public bool CanResampleInParallel => _baseRes.CanResampleInParallel && (_altBandedResampler?.CanResampleInParallel ?? true);

        /// <summary>
        /// Base band into a scratch buffer, the second source's step at the same time into outData
        /// (no-data when it has none), then composeInPlace(base, outData).
        /// </summary>
        public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
        {
            int len = args.Raster.CellCount;
            if (outData == null || outData.Length != len)
                outData = new T[len];
            // A fresh scratch buffer is allocated on every call, including each band of the
            // whole-series overload.
            T[] alt = new T[len];
            _baseRes.Resample(args, profileIndex, ref alt);

            DateTime time = _baseRes.Times[profileIndex];
            // A negative index means the second source has no step at this exact time.
            int altIndex = _altBandedResampler.IndexOfTime(time);
            if (altIndex >= 0)
                _altBandedResampler!.Resample(args, altIndex, ref outData);
            else
                Array.Fill(outData, NoDataValue.GetValueOrDefault());
            _composeInPlace(alt, outData);
        }

        public void Resample(ResampleArgs args, int profileIndex, Memory<T> outData, ResampleCache? cache = null)
        {
            // Starts null so the array overload allocates a buffer of exactly CellCount. The cache
            // argument is not used, and CopyTo throws if outData is shorter than CellCount.
            T[] result = null;
            Resample(args, profileIndex, ref result);
            result.AsMemory().CopyTo(outData);
        }

        public void Resample(ResampleArgs args, ref T[,] outData)
        {
            int n = args.Raster.CellCount;
            // An existing array is reused only if it is exactly ProfileCount by CellCount;
            // otherwise it is replaced.
            if (outData == null || outData.GetLength(0) != ProfileCount || outData.GetLength(1) != n)
                outData = new T[ProfileCount, n];
            // Allocated on the first band and reused for the rest, since every band has the same
            // length.
            T[] band = null;
            for (int b = 0; b < ProfileCount; b++)
            {
                Resample(args, b, ref band);
                for (int i = 0; i < n; i++)
                    outData[b, i] = band[i];
            }
        }

        public T[] SamplePoints(IList<Vectors.Point> points, int profileIndex)
        {
            T[] alt = _baseRes.SamplePoints(points, profileIndex);

            DateTime time = _baseRes.Times[profileIndex];
            int altIndex = _altBandedResampler.IndexOfTime(time);
            T[] outData;
            if (altIndex >= 0)
                outData = _altBandedResampler!.SamplePoints(points, altIndex);
            else
            {
                // Sized to the point count so it lines up index for index with the base samples.
                outData = new T[points.Count];
                Array.Fill(outData, NoDataValue.GetValueOrDefault());
            }

            _composeInPlace(alt, outData);
            return outData;
        }

        public T[,] SamplePoints(IList<Vectors.Point> points)
        {
            var ret = new T[ProfileCount, points.Count];
            for (int b = 0; b < ProfileCount; b++)
            {
                var vals = SamplePoints(points, b);
                for (int i = 0; i < vals.Length; i++)
                    ret[b, i] = vals[i];
            }
            return ret;
        }

        public void SamplePoints(Memory<Vectors.Point> points, int profileIndex, Memory<T> outData)
        {
            // The points are copied into an array first, and CopyTo throws if outData holds fewer
            // values than there are points.
            SamplePoints(points.ToArray(), profileIndex).AsMemory().CopyTo(outData);
        }

        /// <summary>
        /// Only the base series' own times can be asked for (CanInterpolateTimesteps is false).
        /// </summary>
        public void Resample(ResampleArgs args, DateTime time, ref T[] outData)
        {
            // Looked up in the base times only, so a time that exists only in the second source
            // still fails. Example: a time falling between two base steps throws.
            int idx = _baseRes.IndexOfTime(time);
            if (idx < 0)
                throw new ArgumentOutOfRangeException(nameof(time), time, "The composed series has no timestep at this time.");
            Resample(args, idx, ref outData);
        }

        public TimeSeries SamplePointTimeSeries(Vectors.Point pt)
        {
            var values = SamplePoints(new[] { pt });
            var series = new double[ProfileCount];
            for (int b = 0; b < ProfileCount; b++)
                series[b] = System.Convert.ToDouble(values[b, 0]);
            return new TimeSeries(Times, series);
        }
    }
}
