/*
 * Holds a raster's bands in memory, one cell array per band on a single raster definition, and
 * answers band reads, resampling and point sampling from them. Each band is stored as Any<T[]>,
 * and its array is read through Value only when that band is used. Single-band calls check the
 * band index, then hand the band's array to RasterOperations or RasterData. Multi-band calls go
 * through the NaiiveLoop helpers. The no-data value is settable, and when it is null, default(T)
 * is passed on.
 */
using CommunityToolkit.HighPerformance.Buffers;
using Geospatial.Vectors;
using System.Runtime.InteropServices;
using Utility;
using Utility.DataStructures;
using Utility.Strings;

namespace Geospatial.Rasters;

public class MultiBandRaster<T> : IMultiBandRaster<T>
    where T : unmanaged, IEquatable<T>
{
    protected  readonly List<Any<T[]>> _data;
    /// <summary>
    /// Byte size of one element, used by GetBand to turn an element count into the byte count that
    /// Buffer.BlockCopy needs.
    /// </summary>
    private readonly int _sizeOfT;


    public int ProfileCount => _data.Count;
    public Extent ValidExtent => RasterDefinition.Extent;
    public RasterDefinition RasterDefinition { get; }
    public T? NoDataValue { get; set; }


    public List<Any<T[]>> Bands => _data;

    public MultiBandRaster(RasterDefinition raster, IList<Any<T[]>> data, T? noDataValue = null)
    {
        if (raster.IsNull() || data == null)
        {
            throw new ArgumentNullException();
        }

        RasterDefinition = raster;
        // The list is copied, so later changes to the caller's list do not add or remove bands
        // here.
        _data = [.. data];
        _sizeOfT = Marshal.SizeOf<T>();
        NoDataValue = noDataValue;

        for (var i = 0; i < _data.Count; i++)
        {
            // Only bands whose arrays are already evaluated are checked against the cell count
            // here.
            var piped = _data[i].ValueIfAlreadyEvaluated;
            if (piped is not null && piped.Length != raster.CellCount)
            {
                throw new ArgumentException("Data provided doesn't match raster length.");
            }
        }
    }

    public MultiBandRaster(RasterDefinition raster, T[][] data, T? noDataValue = null)
    {
        if (raster.IsNull() || data == null)
        {
            throw new ArgumentNullException();
        }

        RasterDefinition = raster;
        _data = [];
        for (var i = 0; i < data.Length; i++)
        {
            // Each array becomes an Any<T[]> by implicit conversion.
            _data.Add(data[i]);
        }

        _sizeOfT = Marshal.SizeOf<T>();
        NoDataValue = noDataValue;

        for (var i = 0; i < _data.Count; i++)
        {
            var piped = _data[i].ValueIfAlreadyEvaluated;
            if (piped is not null && piped.Length != raster.CellCount)
            {
                throw new ArgumentException("Data provided doesn't match raster length.");
            }
        }
    }



    public void Resample(ResampleArgs args, int bandIndex, Memory<T> result, ResampleCache cache = null)
    {
        if (bandIndex < 0 || bandIndex >= ProfileCount)
        {
            throw new ArgumentOutOfRangeException(nameof(bandIndex));
        }

        var srcData = _data[bandIndex].Value;
        RasterOperations.Resample(RasterDefinition, srcData, args, result, NoDataValue ?? default);
    }

    public void Resample(ResampleArgs args, int bandStart, int bandCount, Memory<T>[] result)
    {
        this.Resample_NaiiveLoop(args, bandStart, bandCount, result);
    }

    public void GetRange(PixelRange range, int bandIndex, Memory<T> result)
    {
        if (bandIndex < 0 || bandIndex >= ProfileCount)
        {
            throw new ArgumentOutOfRangeException(nameof(bandIndex));
        }

        var srcData = _data[bandIndex].Value;
        RasterOperations.CopyRange(RasterDefinition, srcData, range, result);
    }

    public void SamplePoints(Memory<Point> points, int bandStart, int bandCount, Memory<T>[] result)
    {
        this.SamplePoints_NaiiveLoop(points, bandStart, bandCount, result);
    }

    public void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> result)
    {
        if (bandIndex < 0 || bandIndex >= ProfileCount)
        {
            throw new ArgumentOutOfRangeException(nameof(bandIndex));
        }

        var srcData = _data[bandIndex].Value;
        RasterData<T>.SamplePoints(RasterDefinition, srcData, NoDataValue ?? default, points, result);
    }

    public void GetBand(int profileIndex, ref T[] outData)
    {
        // The index is not checked here, but the list indexer throws for an index outside the
        // bands.
        var data = _data[profileIndex].Value;
        Utility.Buffers.EnsureArraySize(ref outData, data.Length);
        // Buffer.BlockCopy counts in bytes and accepts only arrays of primitive element types.
        // Example: a float band of 1,000 cells copies 4,000 bytes.
        Buffer.BlockCopy(data, 0, outData, 0, data.Length * _sizeOfT);
    }
}
