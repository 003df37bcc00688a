/*
 * A SciChart numeric axis for probability values that takes its settings from a
 * ProbabilityNumericAxisViewModel in its DataContext. It positions values through
 * ProbabilityNumericCoordinateCalculator rather than a linear mapping. When the data context
 * changes, the axis unsubscribes from the old view model and copies the new view model's settings.
 * It then sets the visible range limit to the span of the major ticks and subscribes to later
 * property changes, each of which re-copies every setting. The data range the axis reports is also
 * the span of those major ticks.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using GARNEMEX.Plotting.SciChart2D.ViewModel.ChartAxis;
using SciChart.Charting.Numerics.CoordinateCalculators;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.Axes.LabelProviders;
using SciChart.Core.Framework;
using SciChart.Data.Model;
using NumericAxis = SciChart.Charting.Visuals.Axes.NumericAxis;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis.Probability
{
    public class ProbabilityNumericAxis : NumericAxis
    {
        public ProbabilityNumericAxis()
        {
            // This default limit sits just inside 0 and 1 and is replaced once a view model
            // supplies its major ticks.
            VisibleRangeLimit = new DoubleRange(0.0001, 0.9999);
            DataContextChanged += OnDataContextChanged;
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (DataContext is ProbabilityNumericAxisViewModel viewModel)
            {
                if (e.OldValue is ProbabilityNumericAxisViewModel oldViewModel)
                {
                    oldViewModel.PropertyChanged -= OnViewModelChanged;
                }

                // Settings are applied before subscribing, so the axis is configured at once even
                // if the view model never raises PropertyChanged.
                OnViewModelChanged(viewModel);

                // MajorTicks must not be empty, because Linq's Min and Max throw on an empty
                // sequence. SetMinMax updates the existing limit range in place.
                VisibleRangeLimit.SetMinMax(viewModel.MajorTicks.Min(), viewModel.MajorTicks.Max());
                viewModel.PropertyChanged += OnViewModelChanged;
            }
        }

        /// <summary>
        /// Any property change re-applies the whole set of settings, whatever property name it
        /// carries.
        /// </summary>
        private void OnViewModelChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (sender is ProbabilityNumericAxisViewModel viewModel)
            {
                OnViewModelChanged(viewModel);
            }
        }

        private void OnViewModelChanged(ProbabilityNumericAxisViewModel viewModel)
        {
            Id = viewModel.Id;
            AxisTitle = viewModel.AxisTitle;
            FlipCoordinates = viewModel.FlipCoordinates;
            Visibility = viewModel.Visibility;

            // Only an explicit true turns the bands on. The two grid-line flags below are on
            // unless they are explicitly false.
            DrawMajorBands = viewModel.DrawMajorBands == true;
            DrawLabels = viewModel.DrawLabels;
            
            TickProvider = viewModel.TickProvider;
            LabelProvider = viewModel.LabelProvider;
            AxisTitleOffset = viewModel.AxisTitleOffset;
            DrawMajorTicks = viewModel.DrawMajorTicks;
            DrawMinorTicks = viewModel.DrawMinorTicks;
            AxisAlignment = viewModel.AxisAlignment;
            TickTextBrush = viewModel.TickTextBrush ?? ThemeProvider.TickTextBrush;
            GrowBy = viewModel.GrowBy;
            TextFormatting = viewModel.TextFormatting;
            CursorTextFormatting = viewModel.CursorTextFormatting;
            DrawMajorGridLines = viewModel.DrawMajorGridLines != false;
            DrawMinorGridLines = viewModel.DrawMinorGridLines != false;

            // Culling is off so every fixed major tick keeps its label. A new Style rotating
            // labels 45 degrees is built on each update.
            IsLabelCullingEnabled = false;

            TickLabelStyle = new Style(typeof(DefaultTickLabel));
            TickLabelStyle.Setters.Add(new Setter(LayoutTransformProperty, new RotateTransform(45)));
        }

        public override ICoordinateCalculator<double> GetCurrentCoordinateCalculator()
        {
            var renderSurface = RenderSurface;

            // A null VisibleRange gives NaN bounds.
            IRange range = VisibleRange ?? new DoubleRange(double.NaN, double.NaN);
            var doubleRange = range.AsDoubleRange();

            var dimension = IsHorizontalAxis ? ActualWidth : ActualHeight;
            // If the axis has no size yet along its own direction, the render surface's size is
            // used instead.
            if (Math.Abs(dimension) < double.Epsilon && renderSurface != null)
            {
                dimension = IsHorizontalAxis ? renderSurface.ActualWidth : renderSurface.ActualHeight;
            }

            return new ProbabilityNumericCoordinateCalculator(dimension, doubleRange.Min, doubleRange.Max, IsXAxis,
                IsHorizontalAxis, FlipCoordinates);
        }

        protected override IRange CalculateDataRange()
        {
            IRange range = null;
            if (DataContext is ProbabilityNumericAxisViewModel viewModel)
            {
                // Without a matching view model the method returns null.
                range = new DoubleRange(viewModel.MajorTicks.Min(), viewModel.MajorTicks.Max());
            }

            return range;
        }
    }
}
