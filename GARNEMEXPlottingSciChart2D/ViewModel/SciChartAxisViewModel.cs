/*
 * Holds the X and Y axis view models of a SciChart chart and pushes chart-wide tick and grid-line
 * settings to each of them. Each Show...Changed override applies its current flag to every axis in
 * both collections through UpdateAxisViewModels. RemoveUnusedAxisVMs prunes axes whose title
 * matches no axis name used by the given line data, so axes are identified by title.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using GARNEMEX.CS.Collections;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.ViewModel;
using SciChart.Charting;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Visuals.PointMarkers;
using Color = System.Windows.Media.Color;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel
{
    public class SciChartAxisViewModel : ChartAxisViewModel
    {
        public CustomObservableCollection<IAxisViewModel> YAxisViewModels { get; } = new CustomObservableCollection<IAxisViewModel>();

        public CustomObservableCollection<IAxisViewModel> XAxisViewModels { get; } = new CustomObservableCollection<IAxisViewModel>();

        /// <summary>
        /// Visits the Y axes first, then the X axes; an axis present in both lists receives the
        /// action twice.
        /// </summary>
        private void UpdateAxisViewModels(Action<IAxisViewModel> action)
        {
            foreach (var yAxis in YAxisViewModels)
            {
                action(yAxis);
            }

            foreach (var xAxis in XAxisViewModels)
            {
                action(xAxis);
            }
        }

        protected override void ShowMajorTicksChanged()
        {
            UpdateAxisViewModels(chart => chart.DrawMajorTicks = ShowMajorTicks);
        }

        protected override void ShowMinorTicksChanged()
        {
            UpdateAxisViewModels(chart =>
                chart.DrawMinorTicks = ShowMinorTicks);
        }

        protected override void ShowMajorGridLinesChanged()
        {
            UpdateAxisViewModels(chart =>
                chart.DrawMajorGridLines = ShowMajorGridLines);
        }

        protected override void ShowMinorGridLinesChanged()
        {
            UpdateAxisViewModels(chart =>
                chart.DrawMinorGridLines = ShowMinorGridLines);
        }

        protected override void AxisLabelFontSizeChanged()
        {
        }

        protected override void AxisTitleFontSizeChanged()
        {
        }

        /// <summary>
        /// Works in two passes: it collects every axis whose title equals an X or Y axis name of
        /// any line, then removes the rest. For example, lines using X "Time" and Y "Temp" keep
        /// those two axes and drop an unused "Pressure" Y axis. An empty sequence removes every
        /// axis.
        /// </summary>
        public void RemoveUnusedAxisVMs(IEnumerable<ILineData> lineData)
        {
            var usedAxisVMs = new List<IAxisViewModel>();
            foreach (var lineDataViewModel in lineData)
            {
                var xAxisName = lineDataViewModel.AxisName(Axis.X);
                var yAxisName = lineDataViewModel.AxisName(Axis.Y);

                // X names are matched only against X axes and Y names only against Y axes.
                // Duplicates in usedAxisVMs do no harm, because only membership is checked.
                foreach (var axvm in XAxisViewModels)
                {
                    if (axvm.AxisTitle == xAxisName)
                    {
                        usedAxisVMs.Add(axvm);
                    }
                }

                foreach (var axvm in YAxisViewModels)
                {
                    if (axvm.AxisTitle == yAxisName)
                    {
                        usedAxisVMs.Add(axvm);
                    }
                }
            }

            // Iterates backwards so RemoveAt does not shift the indices that are still to be
            // checked.
            for (int i = XAxisViewModels.Count - 1; i >= 0; i--)
            {
                if (!usedAxisVMs.Contains(XAxisViewModels[i]))
                {
                    XAxisViewModels.RemoveAt(i);
                }
            }

            for (int i = YAxisViewModels.Count - 1; i >= 0; i--)
            {
                if (!usedAxisVMs.Contains(YAxisViewModels[i]))
                {
                    YAxisViewModels.RemoveAt(i);
                }
            }
        }
    }
}
