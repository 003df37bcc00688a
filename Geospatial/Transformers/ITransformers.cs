using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Transformers
{
    public interface ISpatialTransformer
    {
        /// <summary>
        /// ReverseTransform should only be called when this is true.
        /// </summary>
        bool IsReversible { get; }
        /// <summary>
        /// Returns a new list with one point per input, in the same order.
        /// </summary>
        List<Point> Transform(IList<Point> points)
        {
            var result = new Point[points.Count];
            Transform(points.ToArray(), result);
            return result.ToList();
        }
        List<Point> ReverseTransform(IList<Point> points)
        {
            var result = new Point[points.Count];
            ReverseTransform(points.ToArray(), result);
            return result.ToList();
        }

        /// <summary>
        /// Writes one transformed point per input into transformed. A transformer implements either
        /// these or the list forms above; each pair is written in terms of the other.
        /// </summary>
        void Transform(Memory<Point> points, Memory<Point> transformed)
        {
            Transform(points.ToArray().ToList()).ToArray().CopyTo(transformed);
        }
        void ReverseTransform(Memory<Point> points, Memory<Point> transformed)
        {
            ReverseTransform(points.ToArray().ToList()).ToArray().CopyTo(transformed);
        }
    }

    public interface IValueTransformer<T> where T : struct
    {
        /// <summary>
        /// Changes data in place; cells equal to noDataValue are meant to pass through unchanged.
        /// </summary>
        void Transform(T[] data, T? noDataValue) => Transform(data.AsMemory(), noDataValue);

        /// <summary>
        /// The same in-place change on a block of memory. A transformer implements either form.
        /// </summary>
        void Transform(Memory<T> data, T? noDataValue)
        {
            var buffer = data.ToArray();
            Transform(buffer, noDataValue);
            buffer.CopyTo(data);
        }
    }
}
