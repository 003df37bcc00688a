/*
 * Adds a fixed angle to every value in an array of angles and wraps each result into [0, max),
 * where max is 360 for degrees and 2π otherwise. Clockwise adds the amount and counter-clockwise
 * subtracts it. Cells equal to the no-data value are skipped. The float and double overloads share
 * the same logic, and each splits the array into index ranges through SmartFor.
 */
using System;
using Utility;

namespace Geospatial.Transformers
{
    public class RotateValueTransformer : IValueTransformer<float>, IValueTransformer<double>
    {
        /// <summary>
        /// The amount is kept in both precisions so each interface overload adds a value of its own
        /// type.
        /// </summary>
        private readonly float _valueF;
        private readonly double _valueD;
        private readonly RotationUnits _units;
        private readonly Orientation _orientation;

        public RotateValueTransformer(float rotationAmount, RotationUnits units, Orientation orientation)
        {
            _valueF = rotationAmount;
            _valueD = rotationAmount;
            _units = units;
            _orientation = orientation;
        }

        public RotateValueTransformer(double rotationAmount, RotationUnits units, Orientation orientation)
        {
            // Narrowed to float for the float overload, losing precision beyond float range.
            _valueF = (float) rotationAmount;
            _valueD = rotationAmount;
            _units = units;
            _orientation = orientation;
        }

        #region IValueTransformer Members

        public void Transform(float[] data, float? noDataValue)
        {
            float ndv;
            // Without a no-data value, NaN is used. Since NaN != NaN is always true, no cell is
            // skipped, but NaN plus the amount stays NaN, so NaN cells come out unchanged.
            if (noDataValue.HasValue)
            {
                ndv = noDataValue.Value;
            }
            else
            {
                ndv = float.NaN;
            }

            var add = this._valueF;
            if (this._orientation == Orientation.CounterClockwise)
            {
                add = -this._valueF;
            }

            float max;
            if (_units == RotationUnits.Degrees)
            {
                max = 360f;
            }
            else
            {
                max = (float) (2*System.Math.PI);
            }

            // The callback receives inclusive start and end indices, which is why the loop runs
            // while i <= end.
            Utility.Parallel.SmartFor(data.Length, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    var val = data[i];
                    if (val != ndv)
                    {
                        val += (add);
                        // Only one correction is applied, so results are in range only when value
                        // plus amount lies in [-max, 2max). In degrees, 350 + 20 = 370 wraps to
                        // 10, and 10 - 20 = -10 wraps to 350.
                        if (val < 0)
                        {
                            val += max;
                        }
                        else if (val >= max)
                        {
                            val -= max;
                        }
                        data[i] = val;
                    }
                }
            }, 4000);
        }

        /// <summary>
        /// Double counterpart of the float overload, with the same no-data handling, sign rule and
        /// single wrap.
        /// </summary>
        public void Transform(double[] data, double? noDataValue)
        {
            double ndv;
            if (noDataValue.HasValue)
            {
                ndv = noDataValue.Value;
            }
            else
            {
                ndv = double.NaN;
            }

            var add = this._valueD;
            if (this._orientation == Orientation.CounterClockwise)
            {
                add = -this._valueD;
            }

            double max;
            if (_units == RotationUnits.Degrees)
            {
                max = 360d;
            }
            else
            {
                max = (2*System.Math.PI);
            }

            Utility.Parallel.SmartFor(data.Length, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    var val = data[i];
                    if (val != ndv)
                    {
                        val += (add);
                        if (val < 0)
                        {
                            val += max;
                        }
                        else if (val >= max)
                        {
                            val -= max;
                        }
                        data[i] = val;
                    }
                }
            }, 4000);
        }

        #endregion
    }
}
