/*
 * Supplies one fixed value for every resample and point-sample request, whatever location is asked
 * for. Resample fills the output buffer up to the requested raster's cell count, and SamplePoints
 * builds an array holding one copy of the value per point. None gives an instance holding the
 * type's default value over the null extent.
 */
using Geospatial.Vectors;
using System.Collections.Generic;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Provides a IResample implementation that always outputs an a constant/unchanging value for request.
    /// </summary>
    /// <typeparam name="T">Type of output</typeparam>
    public class ConstantValueResamplerVB<T> : IResample<T> where T : struct
    {
        public T?               NoDataValue     { get; set; }
        public static ConstantValueResamplerVB<T> None()
        {
            return new ConstantValueResamplerVB<T>(default(T), Extent.NullExtent);
        }
        public Extent           ValidExtent     { get; }
        public T                Value           { get; }

        public ConstantValueResamplerVB(T val, Extent ext)
        {
            this.Value = val;
            this.ValidExtent = ext;
        }
        public void Resample(ResampleArgs args, ref T[] outData)
        {
            // The value is written no matter where args lies relative to ValidExtent; only the
            // cell count of args.Raster is used.
            Utility.Buffers.ArraySetAllVB(ref outData, this.Value, args.Raster.CellCount);
        }
        public T SamplePoint(Point query)
        {
            return this.Value;
        }
        public T[] SamplePoints(IList<Point> points)
        {
            T[] data = null;
            Utility.Buffers.ArraySetAllVB(ref data, this.Value, points.Count);
            return data;
        }
    }
}
