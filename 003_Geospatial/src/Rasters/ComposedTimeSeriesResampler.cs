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
        private readonly ConverterDelegates.Convert<T> _composeInPlace;

        /// <summary>
        /// Handlers are attached to the base resampler, the only source of timesteps this class
        /// reports.
        /// </summary>
        public event TimestepAddedEvent TimestepAdded
        {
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

 
        public void Resample(ResampleArgs args, int profileIndex, Memory<T> outData, ResampleCache? cache = null)
        {
            args.EnsureBuffer(outData, NoDataValue);

            int len = args.Raster.CellCount;
            using var mem = SharedMemoryPool<T>.Rent(len, out Memory<T> alt);

            // The caller's cache is split into one sub-cache per source, so the two resamplers
            // never share cached state. The pair is created on first use, stored in SpatialCache
            // and registered for disposal with the parent cache.
            ResampleCache? cache0 = null, cache1 = null;
            if (cache != null)
            {
                if (cache.SpatialCache is not Tuple<ResampleCache, ResampleCache> t)
                {
                    t = new Tuple<ResampleCache, ResampleCache>(new ResampleCache(), new ResampleCache());
                    cache.SpatialCache = t;
                    cache.TrackDisposable(t.Item1);
                    cache.TrackDisposable(t.Item2);
                }
                cache0 = t.Item1;
                cache1 = t.Item2;
            }

            _baseRes.Resample(args, profileIndex, alt, cache0);

            DateTime time = _baseRes.Times[profileIndex];
            // A negative index means the second source has no step at this exact time.
            int altIndex = _altBandedResampler.IndexOfTime(time);
            if (altIndex >= 0)
                _altBandedResampler.Resample(args, altIndex, outData, cache1);
            _composeInPlace(alt, outData);
        }

        public void Resample(ResampleArgs args, int bandStart, int bandCount, Memory<T>[] result)
        {
            this.Resample_NaiiveLoop(args, bandStart, bandCount, result);
        }

        public void SamplePoints(Memory<Vectors.Point> points, int profileIndex, Memory<T> outData)
        {
            int len = points.Length;
            using var mem = SharedMemoryPool<T>.Rent(len, out Memory<T> alt);

            _baseRes.SamplePoints(points, profileIndex, alt);

            DateTime time = _baseRes.Times[profileIndex];
            int altIndex = _altBandedResampler.IndexOfTime(time);
            if (altIndex >= 0)
                _altBandedResampler.SamplePoints(points, altIndex, outData);
            else
                outData.Span.Fill(NoDataValue.GetValueOrDefault());

            _composeInPlace(alt, outData);
        }

        public void SamplePoints(Memory<Vectors.Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
        {
            this.SamplePoints_NaiiveLoop(points, startBandIndex, bandCount, outData);
        }

        public void Resample(ResampleArgs args, DateTime time, Memory<T> outData, ResampleCache? cache = null)
        {
            throw new NotImplementedException();
        }

        public TimeSeries SamplePointTimeSeries(Vectors.Point pt)
        {
            throw new NotImplementedException();
        }
    }
}
