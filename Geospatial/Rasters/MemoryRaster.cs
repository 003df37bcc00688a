using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Raster loaded in memory.
    /// </summary>
    public class MemoryRaster<T> : IRaster<T>, IResample<T>
        where T : struct, IEquatable<T>
    {
        /// <summary>Arbitrary buffer to hold the flattened data values</summary>
        private readonly T[] _data;

        /// <summary>
        /// Nodata value.
        /// </summary>
        public T? NoDataValue { get; set; }

        /// <summary>
        /// The correspondence between the spatial extent
        /// and the raster.
        /// </summary>
        public RasterDefinition RasterDefinition { get; }

        /// <summary>
        /// The extent that is valid for sampling values.
        /// </summary>
        public Extent ValidExtent => RasterDefinition.Extent;

        #region Constructor
        /// <summary>
        /// Creates a memory raster with the given definition and data.
        /// </summary>
        /// <param name="def">Raster definitnion.</param>
        /// <param name="data">The data, indexed first by row, then column</param>
        public MemoryRaster(RasterDefinition def, T[] data)
        {
            // A null definition is rejected here, before the size check reads it.
            if (def == null) throw new ArgumentNullException(nameof(def));

            // Check that the data/def are the same size
            if (!def.IsCorrectSize(data))
            {
                throw new ArgumentException("Data/RasterDefinition mismatch.");
            }

            this.RasterDefinition = def;

            // ToArray makes a copy, so later writes to the caller's array do not reach the raster.
            _data = data.ToArray();
        }

        public MemoryRaster(RasterDefinition def, T[,] data)
        {
            if (def == null) throw new ArgumentNullException(nameof(def));

            // Check that the data/def are the same size
            if (!def.IsCorrectSize(data))
            {
                throw new ArgumentException("Data/RasterDefinition mismatch.");
            }

            this.RasterDefinition = def;

            // Fast C-style copy
            _data = new T[data.GetLength(0) * data.GetLength(1)];
            // Buffer.BlockCopy counts bytes and accepts only arrays of primitive types, so this
            // overload throws for other struct types. A T[,] is stored row by row, so the flat
            // buffer keeps row-then-column order. For example, a 3x4 float grid copies 12 * 4 = 48
            // bytes.
            Buffer.BlockCopy(data, 0, _data, 0, data.Length * System.Runtime.CompilerServices.Unsafe.SizeOf<T>());
        }

        /// <summary>
        /// The bool argument only makes this signature differ from the public T[] constructor. The
        /// buffer is kept by reference, so later writes by the caller show through the raster.
        /// </summary>
        private MemoryRaster(RasterDefinition def, T[] buf, bool fakeArg)
        {
            if (def == null) throw new ArgumentNullException(nameof(def));

            // Check that the data/def are the same size
            if (!def.IsCorrectSize(buf))
            {
                throw new ArgumentException("Data/RasterDefinition mismatch.");
            }

            this.RasterDefinition = def;

            // Use the buffer directly, without copying
            _data = buf;
        }
        #endregion

        #region Static Methods
        /// <summary>
        /// Builds a raster over K, not T. The buffer becomes shared with the raster instead of
        /// being copied.
        /// </summary>
        public static MemoryRaster<K> FromBuffer<K>(RasterDefinition def, K[] buf)
            where K : struct, IEquatable<K>
        {
            return new MemoryRaster<K>(def, buf, true);
        }
        #endregion Static Methods

        public void Resample(ResampleArgs args, ref T[] outData)
        {
            // With no nodata value set, default(T) is passed as nodata, which is zero for numeric
            // types.
            RasterOperations.Resample(RasterDefinition, _data, args, ref outData, NoDataValue.GetValueOrDefault());
        }

        /// <summary>
        /// Sample a point from the raster. Can return NoDataValue.
        /// </summary>
        /// <param name="query">The point to sample.</param>
        /// <returns>The value of the pixel in the query position
        /// or NoDataValue.</returns>
        public T SamplePoint(Point query)
        {
            int idx;
            // An index of -1 means the point falls outside the grid. That case returns the nodata
            // value, or default(T) when none is set.
            if ((idx = this.RasterDefinition.CellIndexBounded(query)) == -1)
            {
                return NoDataValue.GetValueOrDefault();
            }
            else
            {
                return _data[idx];
            }
        }

        /// <summary>
        /// Sample a set of points return the corresponding value for
        /// the given point.  Sampling a point outside the raster space
        /// will return NoData pixel.  Optimized, so get the NoDataValue once and then
        /// iterate over the points.
        /// </summary>
        /// <param name="points">Any list of points.</param>
        /// <returns>Pixel values for those points.</returns>
        public T[] SamplePoints(IList<Point> points)
        {
            T[] combinedValues = new T[points.Count];
            // Read once before the loop, so every out-of-range point gets the same value.
            T ndv = NoDataValue.GetValueOrDefault();

            for (int i = 0; i < points.Count; ++i)
            {
                Point query = points[i];

                int idx = RasterDefinition.CellIndexBounded(query);
                if (idx == -1)
                {
                    // Fill no data value
                    combinedValues[i] = ndv;
                }
                else
                {
                    // Store
                    combinedValues[i] = _data[idx];
                }
            }

            return combinedValues;
        }

        /// <summary>
        /// Same sampling as the instance method, for a definition and buffer not wrapped in a
        /// raster. data must be indexed row then column to match the definition.
        /// </summary>
        public static T[] SamplePoints(
            RasterDefinition RasterDefinition, T[] data, T NDV, IList<Point> points)
        {
            T[] combinedValues = new T[points.Count];

            for (int i = 0; i < points.Count; ++i)
            {
                Point query = points[i];

                int idx = RasterDefinition.CellIndexBounded(query);
                if (idx == -1)
                {
                    // Fill no data value
                    combinedValues[i] = NDV;
                }
                else
                {
                    // Store
                    combinedValues[i] = data[idx];
                }
            }

            return combinedValues;
        }
    }
}
