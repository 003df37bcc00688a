/*
 * Keeps the chart's data units per pixel constant when the render surface is resized, so a resize
 * shows more or less data instead of stretching it. On each resize it compares the new size with
 * the one stored on the previous call. For each dimension that changed, it widens or narrows every
 * axis in that direction by equal amounts at both ends; the first resize only records the size.
 */
using System;
using System.Windows;
using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Model;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.Axes.LogarithmicAxis;
using SciChart.Charting.Visuals.RenderableSeries;
using SciChart.Data.Model;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers
{
    public class IsotropicChartModifier : ChartModifierBase
    {
        /// <summary>
        /// Width and height from the last resize; null until the first resize, when there is
        /// nothing to compare against.
        /// </summary>
        private Tuple<double, double> _oldSize;
        public override void OnParentSurfaceResized(SciChart.Charting.Utility.SciChartResizedMessage e)
        {
            base.OnParentSurfaceResized(e);

            var renderSurface = ParentSurface.RenderSurface;

            var height = renderSurface.ActualHeight;
            var width = renderSurface.ActualWidth;

            if (_oldSize != null)
            {
                // A previous size of zero is skipped because it is used as a divisor in the range
                // calculation.
                if (_oldSize.Item2 != height && _oldSize.Item2 > 0)
                {
                    // If height changes then adjust y-axis
                    var axesCollection = ParentSurface.YAxes;
                    AdjustAxisRange(axesCollection, _oldSize.Item2, height);
                }

                if (_oldSize.Item1 != width && _oldSize.Item1 > 0)
                {
                    // If width changes then adjust x-axis
                    var axesCollection = ParentSurface.XAxes;
                    AdjustAxisRange(axesCollection, _oldSize.Item1, width);
                }
            }
            _oldSize = new Tuple<double, double>(width, height);
        }

        /// <summary>
        /// Applies the new range at once, with zero animation time, to each axis in the collection;
        /// logarithmic axes are scaled in log space so their decades per pixel stay fixed.
        /// </summary>
        public void AdjustAxisRange(AxisCollection axes, double oldPixelMax, double newPixelMax)
        {
            foreach (IAxis a in axes)
            {
                IRange newVisibleRange;
                IRange oldVisibleRange = a.VisibleRange;

                if (a is ILogarithmicAxis)
                {
                    var logBase = (a as ILogarithmicAxis).LogarithmicBase;
                    newVisibleRange = AdjustLogAxisRange(oldVisibleRange.AsDoubleRange(), logBase, oldPixelMax,
                        newPixelMax);
                }
                else
                {
                    newVisibleRange = AdjustAxisRange(oldVisibleRange.AsDoubleRange(), oldPixelMax, newPixelMax);
                }

                a.AnimateVisibleRangeTo(newVisibleRange, TimeSpan.Zero);
            }
        }

        /// <summary>
        /// Example in base 10: range 1..1000 over 300 px growing to 400 px gives logs 0..3 and
        /// newDelta = 3 / 300 * 100 / 2 = 0.5, so the range becomes 10^-0.5..10^3.5, about
        /// 0.316..3162, still 0.01 decades per pixel.
        /// </summary>
        internal static IRange AdjustLogAxisRange(DoubleRange visibleRange, double logBase, double oldPixelMax,
            double newPixelMax)
        {
            double delta = newPixelMax - oldPixelMax;

            double maxValue = Math.Log(visibleRange.Max, logBase);
            double minValue = Math.Log(visibleRange.Min, logBase);

            double newDelta = (maxValue - minValue) / oldPixelMax * delta / 2;

            double min = Math.Pow(logBase, minValue - newDelta);
            double max = Math.Pow(logBase, maxValue + newDelta);

            return visibleRange.SetMinMax(min, max);
        }

        /// <summary>
        /// Example: range 0..100 over 200 px growing to 250 px gives newDelta = 100 / 200 * 50 =
        /// 25, so the range becomes -12.5..112.5, still 0.5 units per pixel; shrinking gives a
        /// negative delta and narrows the range.
        /// </summary>
        internal IRange AdjustAxisRange(DoubleRange visibleRange, double oldPixelMax, double newPixelMax)
        {
            double delta = newPixelMax - oldPixelMax;

            var minValue = visibleRange.Min;
            var maxValue = visibleRange.Max;

            // here we calculate the data change in the visible range to keep the current step per pixel of the axis
            var newDelta = (maxValue - minValue) / oldPixelMax * delta;

            var final = visibleRange.SetMinMax(minValue - newDelta / 2, maxValue + newDelta / 2);
            return final;
        }
    }
}
