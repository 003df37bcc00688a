/*
 * Turns heatmap data into SciChart data series and view models for uniform or non-uniform grids.
 * CreateDataSeries matches the concrete generic data type and hands it to one of two generic
 * builders, which copy the Z values, grid layout and legend name. CreateRenderableSeries picks a
 * view model from the IsUniform flag. Both it and UpdateRenderableSeries then go through one
 * shared method that copies cell text settings, a fresh colour palette and the axis ids.
 * CanUpdateRenderableSeries allows an update only for a heatmap view model paired with heatmap
 * data.
 */
using System;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using NLog;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Model.DataSeries.Heatmap2DArrayDataSeries;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Factories
{
    public class HeatMapSeriesFactory : AbstractSeriesFactory
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Only double or DateTime X with double Y and Z are handled; other types are logged and
        /// give null.
        /// </summary>
        public override IDataSeries CreateDataSeries(ILineData data)
        {
            IDataSeries dataSeries = null;
            // Matching is on the exact closed generic type, so for example
            // UniformHeatMapData<double, double, float> falls through to the default branch.
            switch (data)
            {
                case UniformHeatMapData<double, double, double> uniform:
                    dataSeries = CreateHeatMapData(uniform);
                    break;
                case NonUniformHeatMapData<double, double, double> nonuniformDouble:
                    dataSeries = CreateHeatMapData(nonuniformDouble);
                    break;
                case UniformHeatMapData<DateTime, double, double> uniformDate:
                    dataSeries = CreateHeatMapData(uniformDate);
                    break;
                case NonUniformHeatMapData<DateTime, double, double> nonuniformDate:
                    dataSeries = CreateHeatMapData(nonuniformDate);
                    break;
                default:
                    Logger.Error("Unsupported heatmap type: " + data.GetType());
                    break;
            }

            return dataSeries;
        }

        /// <summary>
        /// The type arguments pass straight through to the SciChart series, so X here is double or
        /// DateTime as picked in CreateDataSeries.
        /// </summary>
        private IDataSeries CreateHeatMapData<X, Y, Z>(UniformHeatMapData<X, Y, Z> data)
            where X : IComparable
            where Y : IComparable
            where Z : IComparable
        {
            // Uniform grids are described by start and step per axis, not per-cell coordinates.
            var ds = new UniformHeatmapDataSeries<X, Y, Z>(data.ZValues, data.XStart, data.XStep, data.YStart, data.YStep)
            {
                SeriesName = data.LegendName
            };

            return ds;
        }

        private IDataSeries CreateHeatMapData<X, Y, Z>(NonUniformHeatMapData<X, Y, Z> data)
            where X : IComparable
            where Y : IComparable
            where Z : IComparable
        {
            // Non-uniform grids take explicit X and Y mappings for cell positions.
            var ds = new NonUniformHeatmapDataSeries<X, Y, Z>(data.ZValues, data.XMapping, data.YMapping)
            {
                SeriesName = data.LegendName
            };

            return ds;
        }

        public override IRenderableSeriesViewModel CreateRenderableSeries(ILineData data)
        {
            // Data that is not heatmap data gives null.
            BaseHeatmapRenderableSeriesViewModel vm = null;
            if (data is IHeatMapData hdata)
            {
                // The view model kind follows the IsUniform flag, while the data series kind is
                // chosen separately in CreateDataSeries from the concrete type.
                if (hdata.IsUniform)
                {
                    vm = new UniformHeatmapRenderableSeriesViewModel();
                }
                else
                {
                    vm = new NonUniformHeatmapRenderableSeriesViewModel();
                }
                // New view models get their settings from the same method that later updates use,
                // so both paths give identical results.
                UpdateHeatmapRenderer(vm, hdata);
            }

            return vm;
        }

        private void UpdateHeatmapRenderer(BaseHeatmapRenderableSeriesViewModel vm, IHeatMapData data)
        {
            vm.DrawTextInCell = data.ShowTextInCell;
            vm.CellFontSize = data.CellFontSize;
            vm.CellTextForeground = data.CellTextForeground;
            vm.CellTextFormatting = data.CellTextFormatting;
            // A new colour map is built on every update, so gradient stops are never added twice.
            vm.ColorMap = new SciChart.Charting.Visuals.RenderableSeries.HeatmapColorPalette
            {
                Minimum = data.ColorPalette.Minimum,
                Maximum = data.ColorPalette.Maximum,
            };
            // Stops are added in the palette's own order onto the colour map created just above.
            foreach (var gs in data.ColorPalette.Gradients)
            {
                vm.ColorMap.GradientStops.Add(gs);
            }

            // The X and Y axis ids are looked up on the data one at a time, so the series is drawn
            // against the axes that the data names.
            vm.XAxisId = data.GetAxisId(Axis.X);
            vm.YAxisId = data.GetAxisId(Axis.Y);
        }

        public override bool CanUpdateRenderableSeries(IRenderableSeriesViewModel series, ILineData data)
        {
            // Only the two types are checked here, not whether the data's IsUniform flag matches
            // the view model's uniform or non-uniform kind.
            return series is BaseHeatmapRenderableSeriesViewModel && data is IHeatMapData;
        }

        public override void UpdateRenderableSeries(IRenderableSeriesViewModel series, ILineData data)
        {
            // When either argument is of the wrong type, the call does nothing and the series
            // keeps its earlier settings.
            if (data is IHeatMapData hdata && series is BaseHeatmapRenderableSeriesViewModel vm)
            {
                UpdateHeatmapRenderer(vm, hdata);
            }
        }
    }
}
