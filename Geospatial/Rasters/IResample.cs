using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Represents the resample traits for a spatial entity. Supports resampling to either a single poly
    /// (via Resample(ResampleSettingsBase, out T) or a list of polygons (via Resample(ResampleSettingsBase, out T[]).
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface IResample<T> : ISurface<T> where T : struct
    {
        /// <summary>
        /// outData is by ref, so an implementation may allocate or resize it.
        /// </summary>
        void Resample(ResampleArgs args, ref T[] outData)
        {
            int n = args.Raster.CellCount;
            if (outData == null || outData.Length < n) outData = new T[n];
            Resample(args, outData.AsMemory(0, n));
        }
        /// <summary>
        /// Fills outData, one value per cell of args.Raster. A resampler implements either this or
        /// the array form; each is written in terms of the other.
        /// </summary>
        void Resample(ResampleArgs args, Memory<T> outData)
        {
            T[] buffer = new T[outData.Length];
            Resample(args, ref buffer);
            buffer.AsSpan(0, outData.Length).CopyTo(outData.Span);
        }
        /// <summary>
        /// The result has one value per point, in input order.
        /// </summary>
        T[] SamplePoints(IList<Point> points)
        {
            var result = new T[points.Count];
            SamplePoints(points.ToArray(), result);
            return result;
        }
        /// <summary>
        /// Writes one value per point into outData. A resampler implements either this or the list
        /// form.
        /// </summary>
        void SamplePoints(Memory<Point> points, Memory<T> outData, SamplingParams sampleParams = default)
        {
            SamplePoints(points.ToArray().ToList()).CopyTo(outData);
        }
    }
}
