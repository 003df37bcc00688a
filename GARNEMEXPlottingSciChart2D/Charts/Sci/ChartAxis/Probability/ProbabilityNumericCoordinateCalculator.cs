/*
 * Converts between data values and pixel coordinates on a probability scale. Each value is passed
 * through Computations.InvCdf and then placed linearly between the transformed visible minimum and
 * maximum. GetDataValue maps back through GetCdf. The transformed bounds and the viewport size are
 * fixed for the lifetime of the calculator, so the axis builds a new calculator on each request.
 */
using System;
using SciChart.Charting.Numerics.CoordinateCalculators;
using SciChart.Data.Model;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis.Probability
{
    public class ProbabilityNumericCoordinateCalculator : AbstractCoordinateCalculator
    {
        private readonly double _viewportDimension;
        private readonly double _min;
        private readonly double _max;

        private readonly Computations _computations;

        public ProbabilityNumericCoordinateCalculator(double viewportDimension, double min, double max, bool isXAxis,
            bool isHorizontal, bool flipCoordinates)
        {
            VisibleMin = min;
            VisibleMax = max;

            IsXAxisCalculator = isXAxis;
            IsHorizontalAxisCalculator = isHorizontal;
            HasFlippedCoordinates = flipCoordinates;

            _computations = new Computations(0.5, 1.0);

            _viewportDimension = viewportDimension;
            _min = _computations.InvCdf(min);
            _max = _computations.InvCdf(max);
        }

        public override double GetCoordinate(DateTime dataValue)
        {
            // A DateTime is converted through its Ticks count and then handled like any double.
            return GetCoordinate(dataValue.Ticks);
        }

        /// <summary>
        /// Unflipped, a value whose transform equals _min maps to CoordinatesOffset, and one equal
        /// to _max maps to _viewportDimension plus the offset. Flipping swaps the two ends. If the
        /// visible min and max are equal, the divisor is zero and the result is infinite or NaN.
        /// </summary>
        public override double GetCoordinate(double dataValue)
        {
            double f;
            var val = _computations.InvCdf(dataValue);
            if (HasFlippedCoordinates)
            {
                f = (_max - val) / (_max - _min);
            }
            else
            {
                f = (val - _min) / (_max - _min);
            }

            return f * _viewportDimension + CoordinatesOffset;
        }

        public override void GetCoordinates(double[] dataValues, double[] coordinates, double offset = 0)
        {
            var inCount = dataValues.Length;
            GetCoordinates(dataValues, coordinates, inCount, offset);
        }

        /// <summary>
        /// Only the first count values are converted. The extra offset is added to each coordinate
        /// after CoordinatesOffset.
        /// </summary>
        public override void GetCoordinates(double[] dataValues, double[] coordinates, int count, double offset = 0)
        {
            for (int i = 0; i < count; i++)
            {
                var dataValue = dataValues[i];

                double coordinateValue = GetCoordinate(dataValue) + offset;

                coordinates[i] = coordinateValue;
            }
        }

        public override double GetDataValue(double coordinate)
        {
            // The scale here is pixels per transformed unit over one pixel less than the viewport,
            // and the coordinate is shifted by one pixel before dividing.
            var dataValueRange = _viewportDimension - 1;
            var dataValueWindow = _max - _min;
            var scale = dataValueRange / dataValueWindow;

            // multiply the logged relative coordinate without offset by data value range over window range
            var logValue = (coordinate - CoordinatesOffset - 1) / scale;
            double unloggedValue;
            if (!HasFlippedCoordinates)
            {
                unloggedValue = _min + logValue;
            }
            else
            {
                unloggedValue = _max - logValue;
            }

            // calculate value by the relative coordinate

            return _computations.GetCdf(unloggedValue);
        }
    }
}
