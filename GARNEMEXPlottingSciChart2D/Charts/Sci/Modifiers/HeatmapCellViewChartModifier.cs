/*
 * Outlines the heatmap cell under the mouse pointer, with one rectangle per heatmap series on the
 * modifier surface. On a move with no button pressed, each heatmap series is hit-tested and its
 * rectangle is moved and shown on a hit or hidden on a miss. Rectangles whose series no longer
 * exist are removed. A move with a button pressed hides every rectangle. After each render the
 * last mouse event is replayed, so the outlines follow the current axes.
 */
using SciChart.Charting.Model.DataSeries.Heatmap2DArrayDataSeries;
using SciChart.Charting.Utility;
using SciChart.Charting.Visuals;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.RenderableSeries;
using SciChart.Core.Utility.Mouse;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Shapes;
using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Model.DataSeries;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers;

public class HeatmapCellViewChartModifier : ChartModifierBase
{
    /// <summary>
    /// Keyed by the data series' SeriesName, so series with the same name share one rectangle.
    /// </summary>
    private readonly Dictionary<string, HeatmapCell> _cellMap = new Dictionary<string, HeatmapCell>();
    private Style _cellPolygonStyle;

    private ModifierMouseArgs _lastKnownArguments;

    /// <summary>
    /// The setter restyles existing rectangles, and GetCell applies the stored style to rectangles
    /// it creates later.
    /// </summary>
    public Style CellPolygonStyle
    {
        get => _cellPolygonStyle;
        set
        {
            _cellPolygonStyle = value;
            foreach (var cell in _cellMap.Values)
            {
                cell.Rect.Style = value;
            }
        }
    }

    /// <summary>
    /// Existing cell rectangles are added to or removed from the surface to match IsEnabled.
    /// </summary>
    protected override void OnIsEnabledChanged()
    {
        foreach (var cell in _cellMap.Values)
        {
            if (IsEnabled)
            {
                ModifierSurface.Children.Add(cell.Rect);
            }
            else
            {
                ModifierSurface.Children.Remove(cell.Rect);
            }
        }
    }

    /// <summary>
    /// Before the first mouse move there is nothing to replay, so rendering changes nothing.
    /// </summary>
    public override void OnParentSurfaceRendered(SciChartRenderedMessage e)
    {
        // When images are saved they need to be rerendered. This ensures that the image render
        if (null != _lastKnownArguments)
        {
            OnModifierMouseMove(_lastKnownArguments);
        }
    }

    public override void OnModifierMouseMove(ModifierMouseArgs e)
    {
        // The event is stored before the button check, so a replay repeats the same hide or
        // highlight choice.
        _lastKnownArguments = e;
        if (e.MouseButtons == MouseButtons.None)
        {
            var heatmapSeries = ParentSurface.RenderableSeries.OfType<BaseHeatmapRenderableSeries>().ToList();
            if (heatmapSeries.Any())
            {
                foreach (var series in heatmapSeries)
                {
                    var cell = GetCell(series);
                    var hitTest = series.HitTestProvider.HitTest(e.MousePoint);
                    if (hitTest.IsHit)
                    {
                        cell.Highlight(series, hitTest, e);
                    }
                    else
                    {
                        cell.Hide();
                    }
                }

                // Runs only when at least one heatmap series is present.
                CleanupDeadSeries(heatmapSeries);
            }
        }
        else
        {
            // If the user is doing something other chart (eg. zooming, or rubberband)
            // then hide the shape
            foreach (var cell in _cellMap.Values)
            {
                cell.Hide();
            }
        }
    }

    /// <summary>
    /// The rectangle is created hidden and added to the surface the first time a series name is
    /// seen. Later calls return the same cell, so Highlight only has to move and show it.
    /// </summary>
    private HeatmapCell GetCell(BaseHeatmapRenderableSeries series)
    {
        var seriesName = series.DataSeries.SeriesName;

        HeatmapCell cell;
        if (_cellMap.ContainsKey(seriesName))
        {
            cell = _cellMap[seriesName];
        }
        else
        {
            var rect = new Rectangle
            {
                Visibility = Visibility.Hidden,
                Style = _cellPolygonStyle
            };
            cell = new HeatmapCell(rect);
            _cellMap[seriesName] = cell;

            // Put the cell in the modifier surface so it appears above the chart rendersurface
            ModifierSurface.Children.Add(rect);
        }

        return cell;
    }

    /// <summary>
    /// Names to remove are collected first, because the dictionary cannot change while its keys are
    /// being enumerated.
    /// </summary>
    private void CleanupDeadSeries(List<BaseHeatmapRenderableSeries> heatmapSeries)
    {
        var currentSeries = heatmapSeries.Select(series => series.DataSeries).Select(series => series.SeriesName);
        var columnsWithoutSeries = new List<string>();
        foreach (var series in _cellMap.Keys)
        {
            if (!currentSeries.Contains(series))
            {
                columnsWithoutSeries.Add(series);
            }
        }

        foreach (var series in columnsWithoutSeries)
        {
            var rect = _cellMap[series].Rect;
            ModifierSurface.Children.Remove(rect);
            _cellMap.Remove(series);
        }
    }

    private class HeatmapCell
    {
        public Rectangle Rect { get; }
        public Point LastKnownMousePosition { get; }

        public HeatmapCell(Rectangle rect)
        {
            Rect = rect;
        }

        /// <summary>
        /// Converts the hit cell's indices into its edge values, then into pixel coordinates. For
        /// example, xIndex 2 spans GetXValue(2) to GetXValue(3), and yIndex 3 spans GetYValue(4) to
        /// GetYValue(3). If the data series is not an IHeatmapDataSeries, the rectangle is left as
        /// it was.
        /// </summary>
        public void Highlight(BaseHeatmapRenderableSeries series, HitTestInfo hitTest, ModifierMouseArgs e)
        {
            //the hit should only work if what we are hitting is "rectangular" otherwise there should be some other logic around contours.
            if (series.DataSeries is IHeatmapDataSeries dataSeries)
            {
                var xIndex = hitTest.HeatmapXIndex;
                var yIndex = hitTest.HeatmapYIndex;

                Rect.Visibility = Visibility.Visible;

                var bottomLeftX = dataSeries.GetXValue(xIndex);
                var bottomLeftY = dataSeries.GetYValue(yIndex + 1);

                var topRightX = dataSeries.GetXValue(xIndex + 1);
                var topRightY = dataSeries.GetYValue(yIndex);

                var xAxis = series.XAxis;
                var yAxis = series.YAxis;

                var left = xAxis.GetCoordinate(bottomLeftX);
                var right = xAxis.GetCoordinate(topRightX);

                var top = yAxis.GetCoordinate(bottomLeftY);
                var bottom = yAxis.GetCoordinate(topRightY);

                // The margin places the rectangle's top-left corner at the converted edges; width
                // and height reach the opposite edges.
                Rect.Margin = new Thickness(left, top, 0, 0);
                Rect.Width = right - left;
                Rect.Height = bottom - top;
            }
        }

        /// <summary>
        /// The rectangle stays on the surface and is only hidden, so it can be shown again without
        /// being added back.
        /// </summary>
        public void Hide()
        {
            Rect.Visibility = Visibility.Hidden;
        }
    }
}
