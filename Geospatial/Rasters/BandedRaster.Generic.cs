using Geospatial.Vectors;
using System.Buffers;
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Linq;
using System.Collections.Generic;
using Utility.DataStructures;
using Utility;

namespace Geospatial.Rasters;

/// <summary>
/// An in-memory all purpose multi-band raster.
/// </summary>
public class BandedRaster<T> : IMultiBandRaster<T> where T : unmanaged, IEquatable<T>
{
   /// <summary>Backing value buffer of raster data </summary>
   protected readonly List<Any<T[]>> _data;
   /// <summary>
   /// Byte size of one element, used to turn element counts into byte counts for Buffer.BlockCopy
   /// in GetBand.
   /// </summary>
   private readonly int _sizeOfT;

   /// <summary>
   /// Number of profiles.
   /// </summary>
   public int ProfileCount => _data.Count;

   /// <summary>Extent of valid data. </summary>
   public Extent ValidExtent => RasterDefinition.Extent;

   /// <summary>
   /// Raster definition of this raster.
   /// </summary>
   public RasterDefinition RasterDefinition { get; }
   public T? NoDataValue { get; set; }
   public List<Any<T[]>> Bands => _data;


   /// <summary>
   /// If you need to pass in a bunch of <paramref name="data"/> up-front, you can use this constructor.
   /// </summary>
   public BandedRaster(RasterDefinition raster, IList<Any<T[]>> data, T? noDataValue = null)
   {
      // Both overloads reject a null definition or null band list before any state is set.
      if (raster.IsNull() || data == null) { throw new ArgumentNullException(); }
      this.RasterDefinition = raster;
      // The incoming list is copied, so later changes to the caller's list do not add or remove
      // bands here.
      _data = data.ToList();
      _sizeOfT = Unsafe.SizeOf<T>();
      NoDataValue = noDataValue;
      for (int i = 0; i < _data.Count; i++)
      {
         // Only bands already evaluated are length-checked; lazily supplied bands are not forced
         // here, so a wrong length in one of them is not caught at construction.
         T[]? dataBand = _data[i].ValueIfAlreadyEvaluated;
         // Every evaluated band must hold exactly one value per cell of the raster definition.
         if (dataBand != null && dataBand.Length != raster.CellCount) { throw new ArgumentException("Data provided doesn't match raster length."); }
      }
   }

   /// <summary>
   /// If you need to pass in a bunch of <paramref name="data"/> up-front, you can use this constructor.
   /// </summary>
   public BandedRaster(RasterDefinition raster, T[][] data, T? noDataValue = null)
   {
      if (raster.IsNull() || data == null) { throw new ArgumentNullException(); }
      this.RasterDefinition = raster;
      _data = [];
      for (int i = 0; i < data.Length; i++)
      {
         // Each array is wrapped as an already-evaluated value, so the length check below covers
         // every band.
         _data.Add(data[i]);
      }
      _sizeOfT = Unsafe.SizeOf<T>();
      NoDataValue = noDataValue;
      for (int i = 0; i < _data.Count; i++)
      {
         T[]? dataBand = _data[i].ValueIfAlreadyEvaluated;
         if (dataBand != null && dataBand.Length != raster.CellCount) { throw new ArgumentException("Data provided doesn't match raster length."); }
      }
   }

   /// <summary>
   /// Resample a profile from this raster into the given <see cref="ResampleArgs"/>.
   /// </summary>
   public void Resample(ResampleArgs args, int bandIndex, Memory<T> result, ResampleCache cache = null)
   {
      if (bandIndex < 0 || bandIndex >= ProfileCount) { throw new ArgumentOutOfRangeException(nameof(bandIndex)); }
      T[] data = _data[bandIndex].Value;
      // With no NoDataValue set, default(T) is passed as the no-data value, which for numeric
      // types is zero.
      RasterOperations.Resample(RasterDefinition, data, args, result, noDataValue: NoDataValue ?? default);
   }

   public void Resample(ResampleArgs args, int bandStart, int bandCount, Memory<T>[] result) => this.Resample_NaiiveLoop(args, bandStart, bandCount, result);

   /// <summary>
   /// Get a range of raster values.
   /// </summary>
   /// <exception cref="ArgumentOutOfRangeException"></exception>
   public void GetRange(PixelRange range, int bandIndex, Memory<T> result)
   {
      if (bandIndex < 0 || bandIndex >= ProfileCount) { throw new ArgumentOutOfRangeException(nameof(bandIndex)); }

      RasterOperations.CopyRange(
          RasterDefinition,
          _data[bandIndex].Value,
          range,
          result);
   }

   public void SamplePoints(Memory<Point> points, int bandStart, int bandCount, Memory<T>[] result) => this.SamplePoints_NaiiveLoop(points, bandStart, bandCount, result);

   public void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> result)
   {
      if (bandIndex < 0 || bandIndex >= ProfileCount) { throw new ArgumentOutOfRangeException(nameof(bandIndex)); }
      T[] data = _data[bandIndex].Value;
      // Same fallback as in Resample: a missing NoDataValue becomes default(T).
      RasterData<T>.SamplePoints(RasterDefinition, data, NoDataValue ?? default, points, result);
   }

   /// <summary>
   /// Copies a whole band into outData, growing it if needed. profileIndex is not range-checked
   /// here, so an invalid index fails on list access.
   /// </summary>
   public void GetBand(int profileIndex, ref T[] outData)
   {
      T[] buffer = Bands[profileIndex].Value;
      Buffers.EnsureArraySize(ref outData, buffer.Length);
      // BlockCopy counts bytes, not elements: a 100-element float band copies 400 bytes.
      Buffer.BlockCopy(buffer, 0, outData, 0, buffer.Length * _sizeOfT);
   }
}
