/*
 * Presents a multi-profile resampler as a banded raster tied to a fixed RasterDefinition. Extent,
 * no-data value, profile count and parallel support all come from the wrapped resampler, and most
 * calls forward to it unchanged.
 */
namespace Geospatial.Rasters
{
    using Geospatial.Vectors;

    using System;
    using System.Collections.Generic;

    internal class VirtualBandedRaster<T> : IBandedRaster<T> where T : struct
    {
        public Extent ValidExtent => _res.ValidExtent;
        public T? NoDataValue => _res.NoDataValue;
        public RasterDefinition RasterDefinition { get; }
        public int ProfileCount => _res.ProfileCount;
        public bool CanResampleInParallel => _res.CanResampleInParallel;

        private readonly IBandedResampler<T> _res;

        public VirtualBandedRaster(IBandedResampler<T> res, RasterDefinition rdef)
        {
            _res = res;
            this.RasterDefinition = rdef;
        }

        public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
        {
            _res.Resample(args, profileIndex, ref outData);
        }

        public T[,] SamplePoints(IList<Point> points)
        {
            return _res.SamplePoints(points);
        }

        public T[] SamplePoints(IList<Point> points, int profileIndex)
        {
            return _res.SamplePoints(points, profileIndex);
        }

        /// <summary>
        /// Reads a whole profile by resampling it onto this raster's own definition with nearest
        /// mode, so the output matches that grid cell for cell.
        /// </summary>
        public void GetProfile(int profileIndex, ref T[] outData)
        {
            _res.Resample(new ResampleArgs(this.RasterDefinition, InterpolationMode.Nearest), profileIndex, ref outData);
        }

        public void Resample(ResampleArgs args, ref T[,] outData)
        {
            throw new NotImplementedException();
        }
    }
}
