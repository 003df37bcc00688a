/*
 * Resampler that returns one fixed value for every cell and point, ignoring both the query
 * location and its ValidExtent; None() builds one holding default(T) over the null extent.
 */
namespace Geospatial.Rasters
{
    using Utility;
    using Geospatial.Vectors;

    using System.Collections.Generic;

    public class ConstantValueResampler<T> : IResample<T> where T : struct
    {
        public static ConstantValueResampler<T> None()
        {
            return new ConstantValueResampler<T>(default(T), Extent.NullExtent);
        }
        public T? NoDataValue { get; set; }
        public Extent ValidExtent { get; }
        public T Value { get; }

        public ConstantValueResampler(T val, Extent ext)
        {
            this.Value = val;
            this.ValidExtent = ext;
        }

        public void Resample(ResampleArgs args, ref T[] outData)
        {
            // Fills exactly args.Raster.CellCount entries with Value through the shared buffer
            // helper, which receives outData by ref.
            Utility.Buffers.ArraySetAllVB(ref outData, Value, args.Raster.CellCount);
        }

        public T SamplePoint(Point query)
        {
            return this.Value;
        }

        public T[] SamplePoints(IList<Point> points)
        {
            // Starts as null and is handed by ref to the same helper, sized to points.Count.
            T[] retn = null;
            Utility.Buffers.ArraySetAllVB(ref retn, this.Value, points.Count);
            return retn;
        }
    }
}
