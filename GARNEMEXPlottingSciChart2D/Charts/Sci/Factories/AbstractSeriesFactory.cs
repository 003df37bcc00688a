/*
 * Gives factories that turn plot line data into SciChart data series and renderable series view
 * models a shared base, leaving creation and update of concrete series to subclasses. Subclasses
 * can call UpdateBaseRenderableSeries to copy common styling, the symbol marker, axis binding and
 * palette from SciLineData onto any BaseRenderableSeriesViewModel.
 */
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.Services;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Factories
{
    /// <summary>
    /// A Factory that creates and updates the SciChart Datamodel and ViewModels from GarnemexPlots
    /// </summary>
    public abstract class AbstractSeriesFactory : IChartRendererFactory<IDataSeries, IRenderableSeriesViewModel>
    {
        public abstract IDataSeries CreateDataSeries(ILineData data);

        public abstract IRenderableSeriesViewModel CreateRenderableSeries(ILineData data);

        public abstract bool CanUpdateRenderableSeries(IRenderableSeriesViewModel series, ILineData data);

        public abstract void UpdateRenderableSeries(IRenderableSeriesViewModel series, ILineData data);

        /// <summary>
        /// Copies styling onto an existing view model, so it serves both new and updated series;
        /// properties not set here keep their earlier values.
        /// </summary>
        protected static void UpdateBaseRenderableSeries(DataModel.SciLineData data,
            BaseRenderableSeriesViewModel renderSeries)
        {
            renderSeries.AntiAliasing = data.AntiAliasing;
            renderSeries.Stroke = data.StrokeColor;
            // The cast truncates, so a thickness of 2.7 becomes 2.
            renderSeries.StrokeThickness = (int)data.StrokeThickness;
            // When the converter yields no marker, the series keeps whatever PointMarker it
            // already had.
            var marker = SymbolTypeConverter.Convert(data.SymbolType, data);
            if (marker != null)
            {
                UpdatePointMarkerForData(data, marker);
                // Applied after the symbol colours so that the red stroke of a selected line is
                // not overwritten by SymbolStrokeColor.
                if (data.IsLineSelected)
                {
                    marker.Stroke = System.Windows.Media.Colors.Red;
                }
                renderSeries.PointMarker = marker;
            }
            renderSeries.AntiAliasing = true;
            // The series is drawn against the axes whose Id equals these names with units.
            renderSeries.XAxisId = data.GetAxisNameWithUnits(Axis.X);
            renderSeries.YAxisId = data.GetAxisNameWithUnits(Axis.Y);

            // A new wrapper around the data's provider is built on each call; a null provider
            // leaves any earlier palette in place.
            if (data.PaletteProvider != null)
            {
                renderSeries.PaletteProvider = new Palette.PaletteProvider(data.PaletteProvider, data);
            }
        }

        private static void UpdatePointMarkerForData(DataModel.SciLineData data,
            SciChart.Charting.Visuals.PointMarkers.IPointMarker marker)
        {
            marker.Stroke = data.SymbolStrokeColor;
            marker.Fill = data.SymbolFillColor;
            marker.StrokeThickness = data.SymbolStrokeThickness;
            marker.Width = data.SymbolSize;
            marker.Height = data.SymbolSize;
        }
    }
}
