/*
 * Turns line data into SciChart objects. CreateDataSeries builds an XyDataSeries for double or
 * DateTime X values with double Y values. CreateRenderableSeries builds a line, mountain, scatter
 * or column view model chosen by PlotType. CanUpdateRenderableSeries reports whether an existing
 * view model's class matches the data's PlotType, and UpdateRenderableSeries then reapplies the
 * type-specific properties followed by the shared ones from UpdateBaseRenderableSeries.
 * Unsupported data or plot types are logged and give null or false rather than an exception.
 */
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Factories
{
    /// <inheritdoc />
    public class SciLineData2DSeriesFactory : AbstractSeriesFactory
    {
        /// <summary>
        /// Logger for the <see cref="SciLineData2DSeriesFactory"/> class.
        /// </summary>
        private static readonly NLog.Logger Logger = NLog.LogManager.GetCurrentClassLogger();

        #region Data 

        /// <inheritdoc />
        public override IDataSeries CreateDataSeries(ILineData data)
        {
            IDataSeries seriesData = null;
            // Only SciLineData2D<double, double> and SciLineData2D<DateTime, double> are
            // recognised; any other X or Y type is logged and null is returned.
            if (data is SciLineData2D<double, double>)
            {
                seriesData = Build2DSeries((SciLineData2D<double, double>)data);
            }
            else if (data is SciLineData2D<DateTime, double>)
            {
                seriesData = Build2DSeries((SciLineData2D<DateTime, double>)data);
            }
            else
            {
                Logger.Error("Unsupported SciLineData instance: " + data.GetType());
            }

            return seriesData;
        }

        private static IDataSeries Build2DSeries<X, Y>(SciLineData2D<X, Y> data)
            where X : IComparable
            where Y : IComparable
        {
            var output = new XyDataSeries<X, Y>();
            // A null or empty legend name leaves the series name at its default.
            if (data.LegendName != null && data.LegendName.Length > 0)
            {
                output.SeriesName = data.LegendName;
            }

            // Data flagged as sorted is appended with unsorted input rejected.
            output.AcceptsUnsortedData = !data.Sorted;

            // If Append throws InvalidOperationException, which the log text treats as data
            // flagged sorted that is not, the series is switched to accept unsorted data and the
            // append is retried once. A second failure is not caught.
            try
            {
                output.Append(data.XData, data.YData);
            }
            catch (InvalidOperationException e)
            {
                // existing invalid operation exception catch
                Logger.Debug(e, "Exception from appending data.");

                Logger.Info("Attempted to append unsorted data that is marked as \"Sorted\" in line data {dataSeries}.", data.SeriesName);
                Logger.Info("Setting data as unsorted.  Please make sure that data assigned as \"Sorted\" is actually sorted in the X direction.");

                output.AcceptsUnsortedData = true;
                output.Append(data.XData, data.YData);
            }

            return output;
        }

        #endregion

        #region Render and Update

        /// <inheritdoc />
        public override IRenderableSeriesViewModel CreateRenderableSeries(ILineData data)
        {
            IRenderableSeriesViewModel output = null;

            // Any SciLineData is accepted here whatever its X and Y types, while other data gives
            // null.
            if (data is SciLineData)
            {
                output = BuildRenderableSeries((SciLineData)data);
            }

            return output;
        }

        /// <inheritdoc />
        public override bool CanUpdateRenderableSeries(IRenderableSeriesViewModel series,  ILineData data)
        {
            var canUpdate = false;

            if (data is SciLineData lineData)
            {
                // The result is true only when the view model class matches the PlotType: Area to
                // mountain, Line to line, Scatter to scatter and Column to column. Data that is
                // not SciLineData, or an unknown plot type, gives false.
                switch (lineData.PlotType)
                {
                    case PlotType.Area:
                        canUpdate = series is MountainRenderableSeriesViewModel;
                        break;
                    case PlotType.Line:
                        canUpdate = series is LineRenderableSeriesViewModel;
                        break;
                    case PlotType.Scatter:
                        canUpdate = series is XyScatterRenderableSeriesViewModel;
                        break;
                    case PlotType.Column:
                        canUpdate = series is ColumnRenderableSeriesViewModel;
                        break;
                    default:
                        Logger.Error("Unable to handle {lineName} plot type of {plottype}.", lineData.LegendName, lineData.PlotType);
                        break;
                }
            }

            return canUpdate;
        }

        /// <inheritdoc />
        public override void UpdateRenderableSeries(IRenderableSeriesViewModel series, ILineData data)
        {
            var lineData = data as SciLineData;
            var renderableSeries = series as BaseRenderableSeriesViewModel;

            // Nothing happens unless the data is SciLineData and the series is a
            // BaseRenderableSeriesViewModel. Each type-specific overload receives the series cast
            // to the class for its PlotType, the same pairing that CanUpdateRenderableSeries
            // checks.
            if (lineData != null && renderableSeries != null)
            {
                // update type-specific properties on the renderble series
                switch (lineData.PlotType)
                {
                    case PlotType.Area:
                        UpdateRenderableSeries(series as MountainRenderableSeriesViewModel, lineData);
                        break;
                    case PlotType.Line:
                        UpdateRenderableSeries(series as LineRenderableSeriesViewModel, lineData);
                        break;
                    case PlotType.Scatter:
                        UpdateRenderableSeries(series as XyScatterRenderableSeriesViewModel, lineData);
                        break;
                    case PlotType.Column:
                        UpdateRenderableSeries(series as ColumnRenderableSeriesViewModel, lineData);
                        break;
                    default:
                        Logger.Error("Unable to update {lineName} plot type of {plottype}.", lineData.LegendName, lineData.PlotType);
                        break;
                }

                // Shared properties are applied after the type-specific ones, and also when the
                // plot type is unknown.
                UpdateBaseRenderableSeries(lineData, renderableSeries);
            }
        }

        private static void UpdateRenderableSeries(MountainRenderableSeriesViewModel renderableSeries, SciLineData data)
        {
            renderableSeries.Fill = data.FillBrush;
            renderableSeries.IsDigitalLine = data.UseDigitalLine;
        }

        private static void UpdateRenderableSeries(LineRenderableSeriesViewModel renderableSeries, SciLineData data)
        {
            renderableSeries.StrokeDashArray = data.StrokeDashArray;
            renderableSeries.IsDigitalLine = data.UseDigitalLine;
        }

        private static void UpdateRenderableSeries(XyScatterRenderableSeriesViewModel renderableSeries, SciLineData data)
        {
            Logger.Trace("Updated scatter plot, but there's nothing beyond base renderable series to update at the moment.");
        }

        /// <summary>
        /// Column series also take their bar width settings from ColumnWidthFraction and
        /// UseUniformColumnWidth.
        /// </summary>
        private static void UpdateRenderableSeries(ColumnRenderableSeriesViewModel renderableSeries, SciLineData data)
        {
            renderableSeries.StrokeDashArray = data.StrokeDashArray;
            renderableSeries.Fill = data.FillBrush;
            renderableSeries.DataPointWidth = data.ColumnWidthFraction;
            renderableSeries.UseUniformWidth = data.UseUniformColumnWidth;
            Logger.Trace("Updated Column plot, but there's nothing beyond base renderable series to update at the moment.");
        }

        /// <summary>
        /// Creates the view model for the PlotType and applies its type-specific properties through
        /// the same overloads used for updates, then the shared ones. Scatter has no type-specific
        /// step.
        /// </summary>
        private static IRenderableSeriesViewModel BuildRenderableSeries(SciLineData data)
        {
            BaseRenderableSeriesViewModel renderableSeries;

            switch (data.PlotType)
            {
                case PlotType.Line:
                    var lineRenderableSeries = new LineRenderableSeriesViewModel();
                    UpdateRenderableSeries(lineRenderableSeries, data);
                    renderableSeries = lineRenderableSeries;
                    break;
                case PlotType.Area:
                    var mountainRenderableSeries = new MountainRenderableSeriesViewModel();
                    UpdateRenderableSeries(mountainRenderableSeries, data);
                    renderableSeries = mountainRenderableSeries;
                    break;
                case PlotType.Scatter:
                    var scatterRenderableSeries = new XyScatterRenderableSeriesViewModel();
                    renderableSeries = scatterRenderableSeries;
                    break;
                case PlotType.Column:
                    var columnRenderableSeries = new ColumnRenderableSeriesViewModel();
                    UpdateRenderableSeries(columnRenderableSeries, data);
                    renderableSeries = columnRenderableSeries;
                    break;
                default:
                    // An unknown plot type returns null before any shared properties are applied.
                    Logger.Error("Unsupported Plot Type: " + data.PlotType.ToString());
                    return null;
            }

            UpdateBaseRenderableSeries(data, renderableSeries);

            return renderableSeries;
        }

        #endregion
    }
}
