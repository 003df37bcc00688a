/*
 * Adapts a caller-supplied action into a value transformer; Transform passes the array and the
 * optional no-data value straight to it, and the action edits the array in place.
 */
using System;

namespace Geospatial.Transformers
{
    public class ActionValueTransformer<T> : IValueTransformer<T> where T : struct
    {
        private readonly Action<T[], T?> _transformer;

        public ActionValueTransformer(Action<T[], T?> transformer)
        {
            _transformer = transformer;
        }

        public void Transform(T[] data, T? noDataValue)
        {
            _transformer(data, noDataValue);
        }
    }
}
