/*
 * Presents a render layer as a three-band byte source. A plot request is sized to the requested
 * raster, and the layer renders into it. Each packed ARGB pixel is then split into separate red,
 * green and blue arrays. Only the all-three-bands call works; every other resample or
 * point-sampling call throws NotSupportedException.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Layers;

/// <summary>
/// Exposes a render layer as a three band (red, green, blue) byte resampler.
/// </summary>
public class ImageConverter : IMultiBandResampler<byte>, ISurface<byte>
{
    IRenderLayer _lyr;

    public int ProfileCount => 3;
    public Extent ValidExtent => _lyr.ValidExtent;

    /// <summary>
    /// No nodata value; every pixel yields a colour.
    /// </summary>
    public byte? NoDataValue => null;

    public ImageConverter(IRenderLayer layer) { _lyr = layer; }

    public void Resample(ResampleArgs args, int bandIndex, Memory<byte> outData,
            ResampleCache? cache = null)
        => throw new NotSupportedException();

    public unsafe void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<byte>[] outData)
    {
        // Bands must be requested together starting at band 0.
        if (startBandIndex != 0 || bandCount != 3)
            throw new NotSupportedException();

        // The request is disposed once its colour buffer has been copied out.
        using var pr = new PlotRequest(args.Raster);
        _lyr.Render(pr);

        var red = outData[0].Span;
        var green = outData[1].Span;
        var blue = outData[2].Span;
        var argb = pr.ColorBufferARGB.Span;
        int count = argb.Length;

        fixed (int* pArgb = argb)
        {
            // Reads each int as four bytes; on little-endian memory 0xFF102030 lies as
            // 30,20,10,FF, so red=0x10, green=0x20, blue=0x30 and alpha is dropped.
            byte* bytes = (byte*)pArgb;
            for (int ii = 0; ii < count; ii++)
            {
                red[ii] = bytes[ii * 4 + 2];
                green[ii] = bytes[ii * 4 + 1];
                blue[ii] = bytes[ii * 4];
            }
        }
    }

    public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<byte>[] outData)
        => throw new NotSupportedException();
    public void SamplePoints(Memory<Point> points, int bandIndex, Memory<byte> outData)
        => throw new NotSupportedException();
}
