/*
 * Builds a stack of bands from two single-band float surfaces. Band 0 is the first surface, the
 * last band is the second, and each band in between is a linear blend weighted by its position in
 * the stack. The valid extent is where both surfaces are valid, and the no-data value comes from
 * the first surface. Multi-band requests go through Resample_NaiiveLoop and
 * SamplePoints_NaiiveLoop.
 */
using CommunityToolkit.HighPerformance.Buffers;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Rasters;
public class InterpolatedBandedResampler : IMultiBandResampler<float>
{
    private readonly IResample<float> _fromResampler;
    private readonly IResample<float> _toResampler;

    public int ProfileCount { get; }

    public Extent ValidExtent => _fromResampler.ValidExtent.Intersection(_toResampler.ValidExtent);

    public float? NoDataValue => _fromResampler.NoDataValue;

    public InterpolatedBandedResampler(IResample<float> fromResampler, IResample<float> toResampler, int pfCount)
    {
        _fromResampler = fromResampler;
        _toResampler = toResampler;
        ProfileCount = pfCount;
    }

    public void Resample(ResampleArgs args, int bandIndex, Memory<float> outData, ResampleCache cache = null)
    {
        if (bandIndex == 0)
        {
            _fromResampler.Resample(args, outData);
            return;
        }
        else if (bandIndex == ProfileCount - 1)
        {
            _toResampler.Resample(args, outData);
            return;
        }

        // The first surface is written straight into outData, which then holds val1 for the blend.
        // The second surface goes into a pooled buffer pre-filled with the no-data value.
        _fromResampler.Resample(args, outData);
        // Without a no-data value, 0 is used as the sentinel, so a 0 from either surface also
        // gives 0 in the blended bands.
        var noDataValue = NoDataValue ?? default;

        using var o2 = SharedMemoryPool<float>.Rent(outData.Length, noDataValue, out var outData2);
        {
            _toResampler.Resample(args, outData2);

            // Example: with 5 bands, band 2 gets weight 2/4 = 0.5, so a from value of 10 and a to
            // value of 14 blend to 10 + 4 × 0.5 = 12.
            var interpolation = (float)bandIndex / (float)(ProfileCount - 1);

            var span1 = outData.Span;
            var span2 = outData2.Span;

            for (var i = 0; i < span1.Length; i++)
            {
                var val1 = span1[i];
                var val2 = span2[i];

                // A NaN sentinel never compares equal, but NaN on either side still comes out as
                // NaN through the arithmetic.
                if (val1 == noDataValue || val2 == noDataValue)
                {
                    span1[i] = noDataValue;
                }
                else
                {
                    var diff = val2 - val1;
                    span1[i] = val1 + (diff * interpolation);
                }
            }
        };
        
    }

    public void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<float>[] outData)
        => this.Resample_NaiiveLoop(args, startBandIndex, bandCount, outData);

    /// <summary>
    /// The same blend as Resample, at points: band 0 is the from surface, the last band the to
    /// surface, bands between a linear blend; no-data on either side gives no-data.
    /// </summary>
    public void SamplePoints(Memory<Point> points, int bandIndex, Memory<float> outData)
    {
        if (bandIndex == 0)
        {
            _fromResampler.SamplePoints(points, outData);
            return;
        }
        if (bandIndex == ProfileCount - 1)
        {
            _toResampler.SamplePoints(points, outData);
            return;
        }
        _fromResampler.SamplePoints(points, outData);
        var noDataValue = NoDataValue ?? default;
        // Allocates a fresh array on each call, unlike the pooled buffer used in Resample.
        var other = new float[outData.Length];
        _toResampler.SamplePoints(points, other);
        var interpolation = (float)bandIndex / (float)(ProfileCount - 1);
        var span1 = outData.Span;
        for (var i = 0; i < span1.Length; i++)
        {
            var val1 = span1[i];
            var val2 = other[i];
            span1[i] = (val1 == noDataValue || val2 == noDataValue) ? noDataValue : val1 + (val2 - val1) * interpolation;
        }
    }

    public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<float>[] outData)
        => this.SamplePoints_NaiiveLoop(points, startBandIndex, bandCount, outData);
}
