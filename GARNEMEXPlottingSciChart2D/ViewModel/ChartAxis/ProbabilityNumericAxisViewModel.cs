/*
 * Configures a SciChart numeric axis view model for probability scales, with fixed major ticks, a
 * matching tick and label provider, and tick text colored from the current theme. The constructor
 * picks the tick values, turns off automatic ticks so the custom provider is used, and registers a
 * listener that re-reads the tick brush whenever a theme is applied.
 */
using System;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis.Probability;
using SciChart.Charting;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Numerics.TickProviders;
using SciChart.Charting.Visuals.Axes.LabelProviders;
using SciChart.Data.Model;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel.ChartAxis
{
    public class ProbabilityNumericAxisViewModel : NumericAxisViewModel
    {
        /// <summary>
        /// Used when the constructor receives null; ordered from high to low probability.
        /// </summary>
        private static readonly double[] DefaultMajorTicks = {
            0.9999, 0.999, 0.99, 0.9, 0.5, 0.1, 0.01, 0.001, 0.0001
        };

        private readonly Action<object, ThemeAppliedEventArgs> _themeManagerListener;

        public override Type ViewType => typeof(ProbabilityNumericNumericAxisForMvvm);

        public double[] MajorTicks { get; }

        public ProbabilityNumericAxisViewModel(double[] majorTicks)
        {
            MajorTicks = majorTicks ?? DefaultMajorTicks;
            AutoTicks = false;
            TickProvider = new ProbabilityNumericTickProvider(MajorTicks);
            LabelProvider = new ProbabilityNumericLabelProvider();
            TickTextBrush = ThemeManager.ThemeProvider.TickTextBrush;
            // Held in a field so the delegate passed to AddWeakListener stays reachable for as
            // long as this view model exists.
            _themeManagerListener = Handler;
            GARNEMEX.Plotting.SciChart2D.Charts.Sci.ThemeManagerEventHandler.AddWeakListener(_themeManagerListener);
        }

        private void Handler(object sender, ThemeAppliedEventArgs args)
        {
            TickTextBrush = ThemeManager.ThemeProvider.TickTextBrush;
        }
    }
}
