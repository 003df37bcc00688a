/*
 * Shared base for the SciChart line data view models. It rebuilds its series from the underlying
 * line data at construction and again after each relevant property change, then attaches the
 * current DataSeries to the render series. SciChart runtime setup runs once, in the static
 * constructor, before any instance is created.
 */
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using NLog;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel.LineData
{
    abstract class LineDataViewModel : AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel>
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        static LineDataViewModel()
        {
            SciChartRuntime.InitSciChart2D();
        }

        /// <summary>
        /// Selection-related property names are skipped, so toggling selection neither forwards a
        /// notification nor triggers a full rebuild.
        /// </summary>
        protected override List<string> IgnoredEvents { get; } = new() { "SelectedIndices", "IsSelected", "IsLineSelected" };

        protected LineDataViewModel(ILineData data) : base(data)
        {
            Rebuild();
            // Passing string.Empty to PropertyChangedEventManager subscribes to changes of every
            // property name.
            PropertyChangedEventManager.AddHandler(LineData, LinePropertyChanged, string.Empty);
        }

        private void LinePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            Logger.Debug("Property Changed: " + e.PropertyName);
            if (IgnoredEvents.Contains(e.PropertyName))
            {
                return;
            }

            NotifyPropertyChanged(e.PropertyName);
            Rebuild();
        }

        protected override void Rebuild()
        {
            base.Rebuild();
            // The render series is re-attached after each rebuild so it shows the current
            // DataSeries.
            RenderSeries.DataSeries = DataSeries;
        }
    }
}
