/*
 * Maps data values to pixel coordinates as a SciChart ICoordinateCalculator<double>. Subclasses
 * supply the mapping itself through GetCoordinate, GetCoordinates and GetDataValue, and panning
 * here is derived from GetDataValue. The axis flags, the size and the visible range have internal
 * setters, so only code in this assembly sets them. CanSupportNativeCoordinateCalculation has no
 * setter or initializer, so it stays false, and ToNativeCalculator does not support native
 * conversion.
 */
using SciChart.Charting.Numerics.CoordinateCalculators;
using SciChart.Charting2D.Interop;
using SciChart.Data.Model;
using System;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis
{
    /// <summary>
    /// Abstract class that represents how to map data values (e.g. scientific) onto
    /// screen pixel values.
    /// </summary>
    public abstract class AbstractCoordinateCalculator : ICoordinateCalculator<double>
    {
        /// <inheritdoc />
        public bool IsDiscontinuousAxisCalculator { get; internal set; }
        /// <inheritdoc />
        public bool IsCategoryAxisCalculator { get; internal set; }
        /// <inheritdoc />
        public bool IsLogarithmicAxisCalculator { get; internal set; }
        /// <inheritdoc />
        public bool IsTernaryAxisCalculator { get; internal set; }
        /// <inheritdoc />
        public bool IsPolarAxisCalculator { get; internal set; }
        /// <inheritdoc />
        public bool IsHorizontalAxisCalculator { get; internal set; }
        /// <inheritdoc />
        public bool IsXAxisCalculator { get; internal set; }
        /// <inheritdoc />
        public bool HasFlippedCoordinates { get; internal set; }
        /// <inheritdoc />
        public double CoordinatesOffset { get; internal set; }
        /// <inheritdoc />
        public bool CanSupportNativeCoordinateCalculation { get; }
        /// <inheritdoc />
        public double ViewportOffset { get; internal set; }
        /// <inheritdoc />
        public double Size { get; internal set; }
        /// <inheritdoc />
        public double VisibleMin { get; internal set; }
        /// <inheritdoc />
        public double VisibleMax { get; internal set; }

        /// <summary>
        /// Determines the double coordinate for a given time value.
        /// </summary>
        /// <remarks>Presumes epoch time.</remarks>
        /// <param name="dataValue">Given date value.</param>
        /// <returns>Computed coordinate.</returns>
        public abstract double GetCoordinate(DateTime dataValue);

        /// <inheritdoc />
        public abstract double GetCoordinate(double dataValue);

        /// <inheritdoc />
        public abstract void GetCoordinates(double[] dataValues, double[] coordinates, double offset = 0.0);

        /// <inheritdoc />
        public abstract void GetCoordinates(double[] dataValues, double[] coordinates, int count, double offset = 0.0);

        /// <inheritdoc />
        public abstract double GetDataValue(double pixelCoordinate);

        /// <inheritdoc />
        public CoordinateCalculator ToNativeCalculator(eAxisType axisType, Type dataType)
        {
            // No native calculator is produced for any axis type or data type. Callers receive
            // NotSupportedException, which matches CanSupportNativeCoordinateCalculation being
            // false.
            throw new NotSupportedException();
        }

        /// <inheritdoc />
        public virtual DoubleRange TranslateBy(double pixels, DoubleRange inputRange)
        {
            // The data shift is the difference between the data values at pixel 0 and at the given
            // pixel count, so it is measured from pixel 0 rather than from the range being moved.
            double pixel0 = GetDataValue(0);
            double pixelOffset = GetDataValue(pixels) - pixel0;
            // X-axis shifts are negated. Example: if pixel 0 maps to 10 and pixel 50 maps to 15,
            // the offset is 5, so an X range [0, 100] becomes [-5, 95] while a Y range becomes [5,
            // 105].
            if (IsXAxisCalculator)
            {
                pixelOffset = -pixelOffset;
            }

            double min = inputRange.Min + pixelOffset;
            double max = inputRange.Max + pixelOffset;
            return new DoubleRange(min, max);
        }

        /// <inheritdoc />
        public virtual DoubleRange TranslateBy(double minFraction, double maxFraction, IRange inputRange)
        {
            // GrowBy is applied to a clone rather than to inputRange itself, widening each end by
            // its fraction, and the result is returned as a DoubleRange.
            return ((IRange) inputRange.Clone()).GrowBy(minFraction, maxFraction).AsDoubleRange();
        }
    }
}
