namespace GARNEMEX.Plotting.SciChart2D.Charts;

using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GARNEMEX.Plotting.Core.ViewModel;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Visuals;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.RenderableSeries;
using Point = System.Windows.Point;

/// <summary>
/// This helper class encapsulates all the mouse events for a chart.  This was done to allow
/// the display area chart to have the same features without duplicating code.
/// </summary>
public static class Chart2DMouseBehavior
{
    /// <summary>
    /// Builds the readout text only while the position display is visible, so hidden charts do no
    /// hit testing.
    /// </summary>
    public static void MouseMoved(ChartViewModel vm, SciChartSurface surface, MouseEventArgs e)
    {
        bool hasHeatmap = HasHeatmap(surface);

        if (vm.MousePositionVisibility == System.Windows.Visibility.Visible)
        {
            string formattedValues;

            UIElement chartArea = surface.RenderSurface as UIElement;
            // The position is taken relative to the render surface, so the axes convert pixels
            // within the plot area itself.
            Point position = e.GetPosition(chartArea);

            // is mouse over bitmap area
            if (surface.RenderSurface.IsPointWithinBounds(position))
            {
                var axises = new List<IAxis>();
                axises.AddRange(surface.XAxes);
                axises.AddRange(surface.YAxes);

                // Every X and Y axis is listed, and a heatmap value is added only inside the plot
                // area.
                formattedValues = CatalogValues(surface, hasHeatmap, position, axises);
            }
            else
            {
                // is mouse over one of the outer axis areas?
                // I am using hard coded names here because the axis area collection has much more than just the standard outer surroundings.
                formattedValues = RetrieveXAndYValuesFromAxisAreas(surface, e);
            }

            vm.MousePosition = formattedValues;
        }
    }

    public static void MouseLeft(ChartViewModel vm)
    {
        // Clears the readout so a stale value does not stay on screen after the mouse leaves.
        vm.MousePosition = "";
    }

    private static bool HasHeatmap(SciChartSurface surface)
    {
        var hasHeatmap = false;
        if (surface != null)
        {
            hasHeatmap = surface.RenderableSeries.OfType<BaseHeatmapRenderableSeries>().Any();
        }

        return hasHeatmap;
    }

    private static string RetrieveXAndYValuesFromAxisAreas(SciChartSurface surface, MouseEventArgs e)
    {
        string formattedValues = "";

        var axisAreas = new List<AxisArea>();
        axisAreas.Add(surface.AxisAreaLeft);
        axisAreas.Add(surface.AxisAreaBottom);
        axisAreas.Add(surface.AxisAreaRight);
        axisAreas.Add(surface.AxisAreaTop);

        // If more than one area reported the mouse, the last one checked wins, because each match
        // overwrites the result.
        foreach (AxisArea axisArea in axisAreas)
        {
            // is mouse over one of the outer axis areas?
            if (axisArea.IsMouseOver)
            {
                Point position = e.GetPosition(axisArea);

                // Heatmap values are never looked up here, because a point over an axis area has
                // no cell under it.
                formattedValues = CatalogValues(surface, false, position, axisArea.Items);
            }
        }

        return formattedValues;
    }

    private static string CatalogValue(Point position, IAxis axis)
    {
        // Uses the coordinate along the axis direction: X for horizontal axes, Y for vertical
        // ones.
        IComparable axisValue = axis.GetDataValue(axis.IsXAxis ? position.X : position.Y);
        string result = axis.LabelProvider.FormatLabel(axisValue);

        string title = axis.AxisTitle ?? "";

        string units = "";
        // Units are the text between the first "(" and the first ")" of the title, so "Time (s)"
        // gives "12.5 s". A ")" before the "(" makes the length negative and Substring throws. A
        // null title gives no units.
        int index1 = title.IndexOf("(", System.StringComparison.Ordinal);
        int index2 = title.IndexOf(")", System.StringComparison.Ordinal);
        if ((index1 != -1) && (index2 != -1))
        {
            units = " " + title.Substring(index1 + 1, index2 - index1 - 1);
        }

        return result + units;
    }

    private static List<string> GetHeatmapValues(Point position, SciChartSurface surface)
    {
        List<string> values = new();
        // should be a single value
        foreach (BaseHeatmapRenderableSeries series in surface.RenderableSeries.OfType<BaseHeatmapRenderableSeries>())
        {
            // A hit test outside the heatmap's data may still return a result, but it is only used
            // when it carries a Z value.
            HitTestInfo info = series.HitTestProvider.HitTest(position, false);
            IComparable zValue = info.ZValue;
            if (zValue != null)
            {
                if (series.TextFormatting != null)
                {
                    // TextFormatting is used as a composite format string, so it needs a "{0}"
                    // placeholder to show the value.
                    values.Add(string.Format(series.TextFormatting, zValue));
                }
                else
                {
                    values.Add(zValue.ToString());
                }
            }
        }

        return values;
    }

    private static string CatalogValues(SciChartSurface surface, bool hasHeatmap, Point position, ICollection collection)
    {
        var axises = collection.OfType<IAxis>().ToList();
        string formattedValue = "";
        if (axises.Any())
        {
            var values = new List<string>();
            foreach (IAxis axis in axises)
            {
                values.Add(CatalogValue(position, axis));
            }
            if (hasHeatmap)
            {
                values.AddRange(GetHeatmapValues(position, surface));
            }
            // For example, the values "1.2 s", "3.4 V" and "7" become "( 1.2 s, 3.4 V, 7 )". An
            // empty axis list returns an empty string with no parentheses.
            formattedValue = $"( {string.Join(", ", values)} )";
        }

        return formattedValue;
    }
}
