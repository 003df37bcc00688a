/*
 * Keeps the selected data points per rendered series and copies them into the chart's line data as
 * index arrays. Assigning SelectedPoints refills the stored dictionary, maps each line view model
 * to the surface series drawing its data series, sets that line's SelectedIndices, then raises
 * PropertyChanged.
 */
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Visuals.RenderableSeries;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts
{
    internal class Chart2DSelectedPointsViewModel : DependencyObject, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Setting the chart applies nothing by itself; the selection is only pushed when
        /// SelectedPoints is assigned while Chart is non-null.
        /// </summary>
        public Chart2D Chart { private get; set; }

        public Dictionary<IRenderableSeries, List<DataPoint>> SelectedPoints
        {
            get { return _selectedDataPoints; }
            set
            {
                // Copying first keeps the data when the getter's own dictionary is assigned back,
                // which Clear would otherwise empty; a null value throws here.
                Dictionary<IRenderableSeries, List<DataPoint>> source = new Dictionary<IRenderableSeries, List<DataPoint>>(value);
                _selectedDataPoints.Clear();
                foreach (IRenderableSeries r in source.Keys)
                {
                    _selectedDataPoints.Add(r, source[r]);
                }
                UpdateSelectedPointsInLineData();
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(SelectedPoints)));
            }
        }

        private void UpdateSelectedPointsInLineData()
        {
            if (Chart != null)
            {
                foreach (AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel> line in Chart.ChartViewModel2DChart.LineDataViewModels)
                {
                    SciLineData lineData = line.LineData as SciLineData;
                    IRenderableSeries render = GetRenderableSeriesFromData(line.DataSeries);
                    if (lineData != null && render != null)
                    {
                        // Lines whose series has no entry keep their previous SelectedIndices.
                        _selectedDataPoints.TryGetValue(render, out List<DataPoint> points);
                        if (points != null)
                        {
                            // Points with Index 3 and 7 give the array [3, 7], in list order.
                            int[] indices = points.ConvertAll(dp => dp.Index).ToArray();
                            lineData.SelectedIndices = indices;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the first surface series holding this exact data series instance, or null; Chart
        /// must be non-null.
        /// </summary>
        private IRenderableSeries GetRenderableSeriesFromData(IDataSeries dataSeries)
        {
            IRenderableSeries render = null;
            foreach (IRenderableSeries r in Chart.Surface.RenderableSeries)
            {
                if (r.DataSeries == dataSeries)
                {
                    render = r;
                    break;
                }
            }
            return render;
        }

        readonly Dictionary<IRenderableSeries, List<DataPoint>> _selectedDataPoints = new Dictionary<IRenderableSeries, List<DataPoint>>();
    }
}
