using System.Collections.Generic;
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
        List<Point> Transform(IList<Point> points);
        List<Point> ReverseTransform(IList<Point> points);
    }

    public interface IValueTransformer<T> where T : struct
    {
        /// <summary>
        /// Changes data in place; cells equal to noDataValue are meant to pass through unchanged.
        /// </summary>
        void Transform(T[] data, T? noDataValue);
    }
}
