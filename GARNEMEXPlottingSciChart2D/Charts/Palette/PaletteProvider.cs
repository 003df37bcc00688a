using System;
using System.Windows.Media;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using NLog;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Visuals.PaletteProviders;
using SciChart.Charting.Visuals.RenderableSeries;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Palette
{
    /// <summary>
    /// Adapts the chart's palette callbacks to IPaletteProvider2D. It passes along the series data
    /// model and whether the point's metadata is selected instead of the SciChart series and
    /// metadata.
    /// </summary>
    internal class PaletteProvider :
        IFillPaletteProvider,
        IStrokePaletteProvider,
        IHeatmapPaletteProvider,
        IPointMarkerPaletteProvider
    {
        private readonly IPaletteProvider2D _paletteProvider;
        private readonly SciLineData _dataModel;

        private static readonly NLog.Logger Logger = LogManager.GetCurrentClassLogger();

        public PaletteProvider(IPaletteProvider2D paletteProvider, SciLineData viewModel)
        {
            _paletteProvider = paletteProvider;
            _dataModel = viewModel;
        }

        /// <summary>
        /// Called when the RenderableSeries is about to begin drawing. Gives an opportunity to reset your cache of IPointMetadata etc.
        /// </summary>
        /// <param name="rSeries">The RenderableSeries about to be drawn</param>
        public void OnBeginSeriesDraw(IRenderableSeries rSeries)
        {
            Logger.Log(LogLevel.Trace,"Purposefully left empty.");
        }

        /// <summary>
        /// Called by the RenderableSeries for each datapoint being drawn that has metadata. Override for custom Point Markers
        /// </summary>
        /// <param name="rSeries">The series being drawn</param>
        /// <param name="index">The index into the underlying data to test</param>
        /// <param name="metadata">The metadata associated with the point at this index</param>
        /// <returns>An instance of type PointPaletteInfo containing the fill and stroke color to apply</returns>
        public PointPaletteInfo? OverridePointMarker(IRenderableSeries rSeries, int index, IPointMetadata metadata)
        {
            PointPaletteInfo? pointPaletteInfo = null;
            // Points without metadata count as not selected.
            var isMetaDataSelected = metadata?.IsSelected ?? false;
            var result = _paletteProvider.OverridePointMarker(_dataModel, index, isMetaDataSelected);
            if (result.HasValue)
            {
                // Converts the library-neutral PointMarkerPaletteInfo into SciChart's
                // PointPaletteInfo. A null result keeps the default marker colours.
                pointPaletteInfo = new PointPaletteInfo() { Fill = result.Value.Fill, Stroke = result.Value.Stroke };
            }

            return pointPaletteInfo;
        }

        /// <summary>
        /// Gets the fill Color to apply to a heatmap cell
        /// </summary>
        /// <param name="rSeries">The RenderableSeries about to be drawn</param>
        /// <param name="xIndex">The x-index of the cell to be drawn</param>
        /// <param name="yIndex">The y-index of the cell to be drawn</param>
        /// <param name="zValue">The zValue of the cell to be drawn</param>
        /// <param name="cellColor">The Default cell color</param>
        /// <param name="metadata">The metadata associated with the point at this index</param>
        /// <returns>An instance of type Color to apply to the cell</returns>
        public Color? OverrideCellColor(IRenderableSeries rSeries, int xIndex, int yIndex, IComparable zValue, Color cellColor,
            IPointMetadata metadata)
        {
            var isMetaDataSelected = metadata?.IsSelected ?? false;
            // A null return keeps the default cell colour.
            return _paletteProvider.OverrideHeatMapCellColor(_dataModel, xIndex, yIndex, zValue, cellColor, isMetaDataSelected);
        }

        /// <summary>
        /// Called by the RenderableSeries for each datapoint being drawn that has metadata. Override to vary the Stroke per-point
        /// </summary>
        /// <param name="rSeries">The series being drawn</param>
        /// <param name="index">The index into the underlying data to test</param>
        /// <param name="metadata">The metadata associated with the point at this index</param>
        /// <returns>An instance of type Color containing the stroke(outline) color to apply</returns>
        public Color? OverrideStrokeColor(IRenderableSeries rSeries, int index, IPointMetadata metadata)
        {
            var isMetaDataSelected = metadata?.IsSelected ?? false;
            // A null return keeps the series' own stroke.
            return _paletteProvider.OverrideStrokeColor(_dataModel, index, isMetaDataSelected);
        }

        /// <summary>
        /// Called by the RenderableSeries for each datapoint being drawn that has metadata. Override to vary the Fill per-point
        /// </summary>
        /// <param name="rSeries">The series being drawn</param>
        /// <param name="index">The index into the underlying data to test</param>
        /// <param name="metadata">The metadata associated with the point at this index</param>
        /// <returns>An instance of type Brush containing the fill color to apply</returns>
        public Brush OverrideFillBrush(IRenderableSeries rSeries, int index, IPointMetadata metadata)
        {
            var isMetaDataSelected = metadata?.IsSelected ?? false;
            // A null brush keeps the series' own fill.
            return _paletteProvider.OverrideFillBrush(_dataModel, index, isMetaDataSelected);
        }
    }
}
