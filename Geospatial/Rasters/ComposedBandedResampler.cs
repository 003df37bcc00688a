/*
 * Each band is built in three steps. The base resampler writes into a pooled scratch buffer, an
 * alternate source writes straight into the caller's buffer, and the compose delegate then merges
 * the scratch values into that buffer in place. The alternate is either a single-band resampler or
 * a multi-band one with the same profile count. Profile count, valid extent and no-data value all
 * come from the base resampler.
 */
using System;
using System.Buffers;
using Utility;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Rasters;

/// <summary>
/// Combines the output of a base multi-band resampler with the output of an alternate resampler, merging the two
/// buffers in place with a compose delegate.
/// </summary>
internal class ComposedBandedResampler<T> : IMultiBandResampler<T> where T : unmanaged, IEquatable<T>
{
    public int ProfileCount => _baseRes.ProfileCount;
    public Extent ValidExtent => _baseRes.ValidExtent;
    public T? NoDataValue => _baseRes.NoDataValue;
    private readonly IMultiBandResampler<T> _baseRes;
    private readonly IMultiBandResampler<T> _altBandedResampler;
    private readonly IResample<T> _altResampler;
    private readonly ConverterDelegates.Convert<T> _composeInPlace;

    /// <summary>
    /// Single-band alternate: when it is read, profileIndex is ignored, so every profile is
    /// composed with the same alternate values. No profile-count check applies here.
    /// </summary>
    public ComposedBandedResampler(IMultiBandResampler<T> baseRes, IResample<T> altResampler, ConverterDelegates.Convert<T> composeInPlace)
    {
        _baseRes = baseRes;
        _altResampler = altResampler;
        _composeInPlace = composeInPlace;
    }

    /// <summary>
    /// Counts are checked before any field is set, so the two sources line up profile by profile.
    /// Only the banded alternate field is assigned and the single-band one stays null, which is
    /// what steers GetInternal to the banded path.
    /// </summary>
    public ComposedBandedResampler(IMultiBandResampler<T> baseRes, IMultiBandResampler<T> altResampler, ConverterDelegates.Convert<T> composeInPlace)
    {
        if (altResampler.ProfileCount != baseRes.ProfileCount)
        {
            throw new ArgumentException("Input resamplers must have the same number of profiles to compose.");
        }
        _baseRes = baseRes;
        _altBandedResampler = altResampler;
        _composeInPlace = composeInPlace;
    }

    public void Resample(ResampleArgs args, int profileIndex, Memory<T> outData, ResampleCache cache = null)
    {
        args.EnsureBuffer(outData, NoDataValue);
        using IMemoryOwner<T> tempBufferOwner = SharedMemoryPool<T>.Rent(args.Raster.CellCount, out Memory<T> tempBuffer);
        // The scratch buffer is rented for the target raster's cell count, and the alternate
        // output lands in outData. The compose delegate therefore gets the base values first and
        // the destination second. The buffer goes back to the pool when the using scope ends.
        _baseRes.Resample(args, profileIndex, tempBuffer);
        GetInternal(args, profileIndex, outData);
        _composeInPlace(tempBuffer, outData);
    }

    public void Resample(ResampleArgs args, int bandStart, int bandCount, Memory<T>[] result) => this.Resample_NaiiveLoop(args, bandStart, bandCount, result);

    public void SamplePoints(Memory<Point> points, int profileIndex, Memory<T> outData)
    {
        using IMemoryOwner<T> tempBufferOwner = SharedMemoryPool<T>.Rent(points.Length, out Memory<T> tempBuffer);
        _baseRes.SamplePoints(points, profileIndex, tempBuffer);
        GetInternal(points, profileIndex, outData);
        _composeInPlace(tempBuffer, outData);
    }

    public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<T>[] outData) => this.SamplePoints_NaiiveLoop(points, startBandIndex, bandCount, outData);

    /// <summary>
    /// Picks the alternate by which constructor ran: the single-band resampler when it is set,
    /// otherwise the banded one at the same profile index.
    /// </summary>
    private void GetInternal(ResampleArgs args, int profileIndex, Memory<T> outData)
    {
        if (_altResampler != null)
        {
            _altResampler.Resample(args, outData);
            return;
        }
        _altBandedResampler.Resample(args, profileIndex, outData);
    }
    private void GetInternal(Memory<Point> points, int profileIndex, Memory<T> outData)
    {
        if (_altResampler != null)
        {
            _altResampler.SamplePoints(points, outData);
            return;
        }
        _altBandedResampler.SamplePoints(points, profileIndex, outData);
    }
}
