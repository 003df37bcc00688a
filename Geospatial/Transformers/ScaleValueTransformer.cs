/*
 * Multiplies every value of an array by a constant through Buffers.MultiplyConstant. When a
 * no-data value is supplied, it uses the overload that also takes that value. The factor is stored
 * in float and double so each interface overload multiplies in its own precision.
 */
using Utility;

namespace Geospatial.Transformers
{
    public class ScaleValueTransformer : IValueTransformer<float>, IValueTransformer<double>
    {
        private readonly float _f;
        private readonly double _d;

        public ScaleValueTransformer(float scaleFactor)
        {
            _f = scaleFactor;
            _d = scaleFactor;
        }

        public ScaleValueTransformer(double scaleFactor)
        {
            // Narrowed to float for the float overload, losing precision beyond float range.
            _f = (float) scaleFactor;
            _d = scaleFactor;
        }

        public void Transform(float[] data, float? noDataValue)
        {
            if (noDataValue.HasValue)
            {
                Buffers.MultiplyConstant(data, _f, noDataValue.Value);
            }
            else
            {
                Buffers.MultiplyConstant(data, _f);
            }
        }

        public void Transform(double[] data, double? noDataValue)
        {
            if (noDataValue.HasValue)
            {
                Buffers.MultiplyConstant(data, _d, noDataValue.Value);
            }
            else
            {
                Buffers.MultiplyConstant(data, _d);
            }
        }
    }
}
