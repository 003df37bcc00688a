/*
 * Presents a fixed rectangular pixel window of another multi-band raster as a raster of its own.
 * Both its raster definition and its valid extent come from the base definition and that window,
 * so pixel (0,0) here is the window's top-left pixel in the base. GetRange shifts requested pixel
 * ranges into base coordinates. Resample and point sampling are passed to the base with the same
 * arguments.
 */
using Geospatial.Vectors;


namespace Geospatial.Rasters;

internal class ClippedBandedRaster<T> : IMultiBandRaster<T>
    where T : unmanaged, IEquatable<T>
{
    private IMultiBandRaster<T> _base;
    private PixelRange _clipPixelRange;

    public int ProfileCount => _base.ProfileCount;

    public Extent ValidExtent => _base.RasterDefinition.RangeExtent(_clipPixelRange);

    public T? NoDataValue => _base.NoDataValue;

    public RasterDefinition RasterDefinition => _base.RasterDefinition.GetSubRaster(_clipPixelRange);

    public ClippedBandedRaster(IMultiBandRaster<T> baseRaster, PixelRange pr)
    {
        _base = baseRaster;
        _clipPixelRange = pr;
    }

    public void GetRange(PixelRange range, int bandIndex, Memory<T> result)
    {
        _base.GetRange(ConvertPixelRange(range), bandIndex, result);
    }

    public void Resample(ResampleArgs args, int bandIndex, Memory<T> outData, ResampleCache cache = null)
    {
        _base.Resample(args, bandIndex, outData, cache);
    }

    public void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<T>[] outData)
    {
        _base.Resample(args, startBandIndex, bandCount, outData);
    }

    public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
    {
        _base.SamplePoints(points, startBandIndex, bandCount, outData);
    }

    public void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> outData)
    {
        _base.SamplePoints(points, bandIndex, outData);
    }

   

    /// <summary>
    /// Adds the window's minimum row and column to both bounds, in the order min row, max row, min
    /// col, max col. Example: with the window starting at row 10, col 5, a request for rows 0–3 and
    /// cols 2–4 becomes base rows 10–13 and cols 7–9.
    /// </summary>
    private PixelRange ConvertPixelRange(PixelRange input)
    {
        return new PixelRange(_clipPixelRange.MinRow + input.MinRow, _clipPixelRange.MinRow + input.MaxRow, _clipPixelRange.MinCol + input.MinCol, _clipPixelRange.MinCol + input.MaxCol);
    }
}
