/*
 * Builds band charts from line data that carries two Y arrays. CreateDataSeries fills an
 * XyyDataSeries. CreateRenderableSeries and UpdateRenderableSeries both configure a
 * BandRenderableSeriesViewModel through UpdateBandRenderableSeries, which sets dash, fill and
 * stroke properties for both lines and then the shared base properties.
 */
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Factories
{
    /// <inheritdoc />
    public class XyySciLineData2DSeriesFactory : AbstractSeriesFactory
    {
        /// <summary>
        /// Logger for the <see cref="XyySciLineData2DSeriesFactory"/> class.
        /// </summary>
        private static readonly NLog.Logger Logger = NLog.LogManager.GetCurrentClassLogger();


        /// <inheritdoc />
        public override IDataSeries CreateDataSeries(ILineData data)
        {
            IDataSeries output = null;
            // Only XyySciLineData2D<double, double> and XyySciLineData2D<DateTime, double> produce
            // a series; other types return null without any log entry.
            if (data is XyySciLineData2D<double, double>)
            {
                output = CreateDataSeries((XyySciLineData2D<double, double>)data);

            }
            else if (data is XyySciLineData2D<DateTime, double>)
            {
                output = CreateDataSeries((XyySciLineData2D<DateTime, double>)data);
            }
            return output;
        }

        private static XyyDataSeries<X, Y> CreateDataSeries<X, Y>(XyySciLineData2D<X, Y> data)
            where X : IComparable
            where Y : IComparable
        {
            var series = new XyyDataSeries<X, Y>();
            // A null or empty legend name keeps the default series name.
            if (data.LegendName != null && data.LegendName.Length > 0)
            {
                series.SeriesName = data.LegendName;
            }
            series.AcceptsUnsortedData = !data.Sorted;

            // On InvalidOperationException from Append, the series switches to accepting unsorted
            // data and appends XData, YData and Y1Data once more; a second failure is not caught.
            try
            {
                series.Append(data.XData, data.YData, data.Y1Data);
            }
            catch (InvalidOperationException e)
            {
                // existing invalid operation exception catch
                Logger.Debug(e, "Exception from appending data.");

                Logger.Info("Attempted to append unsorted data that is marked as \"Sorted\" in line data {dataSeries}.", data.SeriesName);
                Logger.Info("Setting data as unsorted.  Please make sure that data assigned as \"Sorted\" is actually sorted in the X direction.");

                series.AcceptsUnsortedData = true;
                series.Append(data.XData, data.YData, data.Y1Data);
            }

            return series;
        }

        /// <inheritdoc />
        public override IRenderableSeriesViewModel CreateRenderableSeries(ILineData data)
        {
            BaseRenderableSeriesViewModel output = null;

            // Any IXyySciLineData2D gives a band view model, while other data gives null.
            if (data is IXyySciLineData2D xyyData)
            {
                BandRenderableSeriesViewModel bandRenderableSeries = new BandRenderableSeriesViewModel();
                UpdateBandRenderableSeries(bandRenderableSeries, xyyData);
                output = bandRenderableSeries;
            }

            return output;
        }

        private void UpdateBandRenderableSeries(BandRenderableSeriesViewModel output, IXyySciLineData2D xyyData)
        {
            output.StrokeDashArray = xyyData.StrokeDashArray;
            output.StrokeDashArrayY1 = xyyData.StrokeDashArrayY1;
            output.FillY1 = xyyData.FillColorY1;
            output.Fill = xyyData.FillColor;
            output.StrokeY1 = xyyData.StrokeColorY1;
            output.IsDigitalLine = xyyData.UseDigitalLine;
            // The shared properties are applied last, with the data viewed as SciLineData.
            UpdateBaseRenderableSeries(xyyData as SciLineData, output);
        }

        /// <inheritdoc />
        public override bool CanUpdateRenderableSeries(IRenderableSeriesViewModel series, ILineData data)
        {
            bool output = false;
            if (data is IXyySciLineData2D)
            {
                // Only a band view model counts as updatable from XYY data.
                output = series is BandRenderableSeriesViewModel;
            }
            return output;
        }

        /// <inheritdoc />
        public override void UpdateRenderableSeries(IRenderableSeriesViewModel series, ILineData data)
        {
            var xyyData = data as IXyySciLineData2D;
            var renderableSeries = series as BandRenderableSeriesViewModel;

            // If either cast fails, the call does nothing.
            if (xyyData != null && renderableSeries != null)
            {
                UpdateBandRenderableSeries(renderableSeries, xyyData);
            }
        }
    }
}
