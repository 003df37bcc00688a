/*
 * Combines a base multi-band resampler with a second source through a caller-supplied compose
 * delegate. The second source is either a single-profile resampler reused for every profile or a
 * multi-band one matched profile by profile. For each request the base values go into a pooled
 * scratch buffer and the second source writes straight into the caller's output. The delegate then
 * gets both, base buffer first. Multi-band requests are served one profile at a time by the
 * naive-loop extensions, and extent, no-data value and profile count come from the base.
 */
using System;
using System.Text;
using Utility.Memory;
using Utility.Units;

namespace Geospatial.Rasters
{
    internal class ComposedMultiBandResampler<T> : IMultiBandResampler<T>
        where T : unmanaged, IEquatable<T>
    {
        private readonly IMultiBandResampler<T> _baseRes;
        /// <summary>
        /// Exactly one of these two alternate fields is set, depending on which constructor ran;
        /// GetInternal checks the single-profile one first.
        /// </summary>
        private readonly IMultiBandResampler<T>? _altBandedResampler;
        private readonly IResample<T>? _altResampler;
        private readonly ConverterDelegates.Convert<T> _composeInPlace;

        public int ProfileCount => _baseRes.ProfileCount;

        public Vectors.Extent ValidExtent => _baseRes.ValidExtent;

        public T? NoDataValue => _baseRes.NoDataValue;

        public ComposedMultiBandResampler(IMultiBandResampler<T> baseRes, IResample<T> altResampler, ConverterDelegates.Convert<T> composeInPlace)
        {
            _baseRes = baseRes;
            _altResampler = altResampler;
            _composeInPlace = composeInPlace;          
        }

        public ComposedMultiBandResampler(IMultiBandResampler<T> baseRes, IMultiBandResampler<T> altResampler, ConverterDelegates.Convert<T> composeInPlace)
        {
            // Profiles are paired by index, so a count mismatch would leave some base profiles
            // with no partner.
            if (altResampler.ProfileCount != baseRes.ProfileCount)
                throw new ArgumentException("Input resamplers must have the same number of profiles to compose.");
            _baseRes = baseRes;
            _altBandedResampler = altResampler;
            _composeInPlace = composeInPlace;
        }

        public void Resample(ResampleArgs args, int profileIndex, Memory<T> outData, ResampleCache? cache = null)
        {
            args.EnsureBuffer(outData, NoDataValue);

            int len = args.Raster.CellCount;
            // This scratch buffer is sized to the target cell count and holds the base values. It
            // goes back to the pool when the method exits.
            using var mem = SharedMemoryPool<T>.Rent(len, out Memory<T> alt);

            _baseRes.Resample(args, profileIndex, alt);
            GetInternal(args, profileIndex, outData);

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
            // Point sampling follows the same steps as Resample, with a scratch buffer of one
            // value per point.
            GetInternal(points, profileIndex, outData);

            _composeInPlace(alt, outData);
        }

        public void SamplePoints(Memory<Vectors.Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
        {
            this.SamplePoints_NaiiveLoop(points, startBandIndex, bandCount, outData);
        }

        private void GetInternal(ResampleArgs args, int profileIndex, Memory<T> outData)
        {
            if (_altResampler != null)
            {
                _altResampler.Resample(args, outData);
                return;
            }
            // Reached only when the multi-band constructor ran, so the field is set here.
            _altBandedResampler!.Resample(args, profileIndex, outData);
        }

        private void GetInternal(Memory<Vectors.Point> points, int profileIndex, Memory<T> outData)
        {
            if (_altResampler != null)
            {
                _altResampler.SamplePoints(points, outData);
                return;
            }
            _altBandedResampler!.SamplePoints(points, profileIndex, outData);
        }
    }
}
