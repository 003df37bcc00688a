/*
 * Adapts a multi-profile resampler to the single-profile resampler interface by fixing one profile
 * index and forwarding every call with it; extent and no-data value come from the wrapped
 * resampler.
 */
namespace Geospatial.Rasters
{
    using Geospatial.Vectors;

    using System.Collections.Generic;

    internal class PinnedProfileResampler<T> : IResample<T> where T : struct
    {
        public Extent ValidExtent => _ts.ValidExtent;
        public T? NoDataValue => _ts.NoDataValue;
        private readonly IBandedResampler<T> _ts;
        private readonly int _pfIdx;

        public PinnedProfileResampler(IBandedResampler<T> timeSeries, int pf)
        {
            _ts = timeSeries;
            _pfIdx = pf;
        }

        public void Resample(ResampleArgs args, ref T[] outData)
        {
            _ts.Resample(args, _pfIdx, ref outData);
        }

        public T SamplePoint(Point query)
        {
            // A single point is sent as a one-element array and the lone result taken.
            return _ts.SamplePoints(new[] { query }, _pfIdx)[0];
        }

        public T[] SamplePoints(IList<Point> points)
        {
            return _ts.SamplePoints(points, _pfIdx);
        }
    }
}
