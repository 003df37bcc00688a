/*
 * Builds a legend entry that mirrors one SciLineDataViewModel's render series: its stroke, fill,
 * dash pattern, marker image, name and selection state. Selection lives on the render series
 * itself, so setting IsSelected here writes to the series, and a change made on the series flows
 * back through a PropertyChanged subscription. When the data view model reports a new
 * RenderSeries, the entry is rebuilt and the selection subscription moves from the old series to
 * the new one. Every path ends in Update, which recomputes all visual properties from the current
 * series.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;
using SciChart.Charting;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.ViewModel.LineData;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel.Legend
{
    class LineDataLegendViewModel : LegendViewModel
    {
        private readonly SciLineDataViewModel _dataModel;
        private INotifyPropertyChanged _subscribedRenderSeries;
        public override bool IsSelected {
            get => _dataModel.RenderSeries.IsSelected;
            set
            {
                // Returning early on an unchanged value avoids a redundant rebuild and change
                // notification.
                if (IsSelected == value) return;
                _dataModel.RenderSeries.IsSelected = value;
                Update();

                NotifyPropertyChanged(nameof(IsSelected));
            }
        }

        public LineDataLegendViewModel(SciLineDataViewModel viewModel)
        {
            _dataModel = viewModel;
            Update();

            // Rebuilds the entry when the view model reports a new RenderSeries. The selection
            // handler is moved to the current render series.
            PropertyChangedEventManager.AddHandler(viewModel, (sender, args) =>
            {
                Update();
                AddSelectionChangedHandler();
            }, nameof(SciLineDataViewModel.RenderSeries));

            // Subscribes to the initial series, because the RenderSeries handler above only runs
            // on later replacements.
            AddSelectionChangedHandler();
        }

        private void AddSelectionChangedHandler()
        {
            // Unsubscribes the previously tracked series first, so a replaced series no longer
            // drives this entry; the field is null on the first call.
            if (_subscribedRenderSeries != null)
            {
                PropertyChangedEventManager.RemoveHandler(_subscribedRenderSeries, RenderSeriesSelectionChanged, nameof(IRenderableSeriesViewModel.IsSelected));
            }
            _subscribedRenderSeries = _dataModel.RenderSeries;
            if (_subscribedRenderSeries != null)
            {
                PropertyChangedEventManager.AddHandler(_subscribedRenderSeries, RenderSeriesSelectionChanged, nameof(IRenderableSeriesViewModel.IsSelected));
            }
        }

        private void RenderSeriesSelectionChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            Update();
            NotifyPropertyChanged(nameof(IsSelected));
        }

        private void Update()
        {
            UpdateSelectionBox();
            UpdateLine();
            UpdateVisibility();
        }

        private void UpdateSelectionBox()
        {
            // A 1-pixel selection rectangle is shown only while the series is selected.
            SelectedRectThickness = _dataModel.RenderSeries.IsSelected ? 1 : 0;
        }

        private void UpdateLine()
        {
            // A selected series is drawn in red at thickness 3 regardless of its own settings;
            // otherwise the series' own stroke color and thickness are used.
            var stroke = _dataModel.RenderSeries.IsSelected ? Color.FromRgb(255, 0, 0) : (Color?) _dataModel.RenderSeries.Stroke;
            var strokeThickness = _dataModel.RenderSeries.IsSelected ? 3 : _dataModel.RenderSeries.StrokeThickness;
            // Defaults for series types not matched below: no dash pattern, a swatch 1 high, and a
            // symbol row 10 high.
            var strokeDashArray = (double[]) null;
            var rectHeight = 1d;
            var symbolRowHeight = 10;
            // Line and column series pass on their dash pattern, mountain and column series get a
            // filled swatch 10 high, and scatter series draw no line. Fill is assigned only for
            // mountain and column series.
            if (_dataModel.RenderSeries is LineRenderableSeriesViewModel lineRenderableSeriesViewModel)
            {
                strokeDashArray = lineRenderableSeriesViewModel.StrokeDashArray;
                symbolRowHeight = 5;
            }
            else if (_dataModel.RenderSeries is MountainRenderableSeriesViewModel mountainRenderableSeriesViewModel)
            {
                rectHeight = 10;
                Fill = mountainRenderableSeriesViewModel.Fill;
            }
            else if (_dataModel.RenderSeries is XyScatterRenderableSeriesViewModel xyScatterRenderableSeriesViewModel)
            {
                strokeThickness = 0;
            }
            else if (_dataModel.RenderSeries is ColumnRenderableSeriesViewModel columnRenderableSeriesViewModel)
            {
                strokeDashArray = columnRenderableSeriesViewModel.StrokeDashArray;
                symbolRowHeight = 5;
                rectHeight = 10;
                Fill = columnRenderableSeriesViewModel.Fill;
            }
            // A null stroke falls back to red.
            Stroke = new SolidColorBrush((Color)(stroke ?? Color.FromRgb(255, 0, 0)));
            SymbolRowHeight = symbolRowHeight;

            // The dash pattern is skipped while the series is selected, so the highlight line is
            // solid. StrokeDashArray is not reset in the other cases.
            if (strokeDashArray != null && !_dataModel.RenderSeries.IsSelected)
            {
                StrokeDashArray = new DoubleCollection(strokeDashArray);
            }
            
            StrokeThickness = strokeThickness;
            RectHeight = rectHeight;

            // Only a SymbolMarker produces an 11x11 marker image; any other marker, or no marker,
            // sets ImageSource to null.
            if (_dataModel.RenderSeries is BaseRenderableSeriesViewModel baseRenderableSeriesViewModel)
            {
                var marker = baseRenderableSeriesViewModel.PointMarker as Charts.Sci.PointMarkers.SymbolMarker;
                ImageSource = marker?.RenderToImage(11, 11);
            }

            SeriesName = _dataModel.DataSeries.SeriesName;
        }

        private void UpdateVisibility()
        {
            // The XY stack part of the entry is shown only for XY data series and collapsed for
            // every other type.
            if (_dataModel.DataSeries.DataSeriesType == DataSeriesType.XY)
            {
                XyStackVisibility = Visibility.Visible;
            }
            else
            {
                XyStackVisibility = Visibility.Collapsed;
            }
        }
    }
}
