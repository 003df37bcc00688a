/*
 * Rescales value arrays in place from one length unit to another with a single factor fixed at
 * construction, for both float and double data.
 */
using Utility.Units;

namespace Geospatial.Transformers
{
    public class UnitValueTransformer : IValueTransformer<float>, IValueTransformer<double>
    {
        readonly double _scaleFactor;

        public UnitValueTransformer(Length from, Length to)
        {
            // The factor is what one unit of the source converts to in the target unit.
            _scaleFactor = from.ConvertTo(to, 1);
        }

        /// <summary>
        /// The factor is cast to float here, so float data is scaled with single precision.
        /// </summary>
        public void Transform(float[] data, float? noDataValue)
        {
            if (noDataValue.HasValue)
            {
                // The no-data value is passed along so the helper can tell those cells apart from
                // real values.
                Utility.Buffers.MultiplyConstant(data, (float)_scaleFactor, noDataValue.Value);
            }
            else
            {
                Utility.Buffers.MultiplyConstant(data, (float)_scaleFactor);
            }
        }

        public void Transform(double[] data, double? noDataValue)
        {
            if (noDataValue.HasValue)
            {
                Utility.Buffers.MultiplyConstant(data, _scaleFactor, noDataValue.Value);
            }
            else
            {
                Utility.Buffers.MultiplyConstant(data, _scaleFactor);
            }
        }
    }
}
