/*
 * Links the axes of one primary chart to the matching axes of a secondary chart and any number of
 * tertiary charts. The public Bind turns each ShareableAxis into concrete Axis values through
 * ShareableAxisUtils. The private overloads then take every axis the primary chart's provider
 * returns and bind it to every axis of the target kind on the other charts, setting the visibility
 * of those linked axes. When the visibility or direction arguments are null, the two properties
 * supply them.
 */
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Charts.ChartAxis;
using System.Windows;

namespace GARNEMEX.Plotting.Core.Controller
{
    internal class ChartAxisBinder<C> where C : AbstractChart
    {
        public ChartDirectionality ChartDirectionality { get; set; } = ChartDirectionality.Vertical;
        public Visibility LinkedAxisVisibility { get; set; }

        public void Bind(ShareableAxis primaryAxis, C primaryChart, ShareableAxis secondaryAxis, C secondaryChart, C[] tertiaryCharts, Visibility? linkedAxisVisibility = null, ChartDirectionality? dir = null)
        {
            // Null arguments fall back to the properties, so one call can override the defaults
            // without changing them.
            linkedAxisVisibility ??= LinkedAxisVisibility;
            dir ??= ChartDirectionality;

            List<Axis> primaryAxes = ShareableAxisUtils.GetAxes(primaryAxis, dir.Value);
            // When both sides use the same shareable axis, each Axis it maps to is bound to axes
            // of that same kind on the other charts.
            if (primaryAxis == secondaryAxis)
            {
                Bind(primaryAxes, primaryChart, secondaryChart, tertiaryCharts, linkedAxisVisibility.Value);
            }
            else
            {
                // Different axes are allowed only when both are single X, Y or Z values; combined
                // or Contextual values throw before anything is bound.
                ValidateDifferentAxes(primaryAxis, secondaryAxis);
                List<Axis> secondaryAxes = ShareableAxisUtils.GetAxes(secondaryAxis, dir.Value);
                // Only the first Axis in each mapped list is used, so the primary chart's axes of
                // one kind bind to the other charts' axes of the secondary kind.
                Bind(primaryAxes[0], primaryChart, secondaryAxes[0], secondaryChart, tertiaryCharts, linkedAxisVisibility.Value);
            }
        }

        private void ValidateDifferentAxes(ShareableAxis primaryAxis, ShareableAxis secondaryAxis)
        {
            // The messages from both checks are collected first, so a single exception can report
            // both bad arguments.
            string validText = "";
            if (primaryAxis != ShareableAxis.X && primaryAxis != ShareableAxis.Y && primaryAxis != ShareableAxis.Z)
            {
                validText = "Primary axis must be: X, Y, or Z\n\tReceived " + primaryAxis.ToString();
            }
            if (secondaryAxis != ShareableAxis.X && secondaryAxis != ShareableAxis.Y && secondaryAxis != ShareableAxis.Z)
            {
                validText += "Secondary axis must be: X, Y, or Z\n\tReceived " + secondaryAxis.ToString();
            }

            if (validText.Length > 0)
            {
                throw new ArgumentOutOfRangeException(validText);
            }
        }

        /// <summary>
        /// Shortcut that uses the same shareable axis for both sides.
        /// </summary>
        public void Bind(ShareableAxis axis, C primaryChart, C secondaryChart, C[] tertiaryCharts, Visibility? linkedAxisVisibility = null, ChartDirectionality? dir = null)
        {
            Bind(axis, primaryChart, axis, secondaryChart, tertiaryCharts, linkedAxisVisibility, dir);
        }

        private void Bind(Axis primaryAxis, C primary, Axis secondaryAxis, C secondary, C[] tertiaryCharts, Visibility linkedAxisVisibility)
        {
            foreach (IChartAxis ax in primary.AxisProvider.GetAxes(primaryAxis))
            {
                BindAxes(secondary, secondaryAxis, ax, linkedAxisVisibility);
                foreach (C d in tertiaryCharts)
                {
                    // Tertiary charts are matched on the secondary axis kind, not the primary one.
                    BindAxes(d, secondaryAxis, ax, linkedAxisVisibility);
                }
            }
        }

        private void Bind(List<Axis> primaryAxes, C primary, C secondary, C[] tertiaryCharts, Visibility linkedAxisVisibility)
        {
            foreach (Axis axis in primaryAxes)
            {
                foreach (IChartAxis primaryChartAxis in primary.AxisProvider.GetAxes(axis))
                {
                    BindAxes(secondary, axis, primaryChartAxis, linkedAxisVisibility);
                    foreach (C d in tertiaryCharts)
                    {
                        BindAxes(d, axis, primaryChartAxis, linkedAxisVisibility);
                    }
                }
            }
        }

        /// <summary>
        /// Each target axis is bound from the primary axis and then gets the linked visibility,
        /// even when one chart has several axes of that kind. The primary chart's own axes keep
        /// their visibility.
        /// </summary>
        private void BindAxes(AbstractChart chart, Axis axis, IChartAxis primaryAxis, Visibility linkedAxisVisibility)
        {
            foreach (IChartAxis a in chart.AxisProvider.GetAxes(axis))
            {
                primaryAxis.BindTo(a);
                a.SetVisibility(linkedAxisVisibility);
            }
        }

    }
}
