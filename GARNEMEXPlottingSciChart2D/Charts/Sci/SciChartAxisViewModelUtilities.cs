/*
 * Three steps manage the axes. AddAxesIfNeeded(data, chart) covers both axes. UpdateAxis(data,
 * chart, axis) handles one axis and then prunes unused axes from it. BuildAxis picks the axis view
 * model type from the data, and the private UpdateAxis copies title, id, alignment, flip,
 * visibility and formats onto it. GetAxisCollection casts the chart's axis view model to
 * SciChartAxisViewModel, so every method depends on that type.
 */
using System;
using GARNEMEX.CS.Collections;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.ViewModel;
using GARNEMEX.Plotting.SciChart2D.ViewModel.ChartAxis;
using SciChart.Charting.Model.ChartSeries;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;

/// <summary>
/// Keeps the chart's X and Y axis collections in step with the line data: axes are matched by title
/// with units and id, created when missing and removed once no renderable series points at their id.
/// </summary>
internal static class SciChartAxisViewModelUtilities
{
    /// <summary>
    /// Adds axes to the chart view model if they require it.
    /// </summary>
    public static void AddAxesIfNeeded(ILineData data, SciChart2DChartViewModel chartViewModel)
    {
        // Neither call removes axes. Pruning happens only through the public UpdateAxis.
        AddAxesIfNeeded(data, chartViewModel, Axis.X);
        AddAxesIfNeeded(data, chartViewModel, Axis.Y);
    }

    private static void AddAxesIfNeeded(ILineData data, SciChart2DChartViewModel chartViewModel, Axis axis)
    {
        // An axis is matched by its title with units and by its id, so two series share one axis
        // only when both match; a series with another id gets its own axis and keeps it.
        AxisBaseViewModel realAxis = GetAxis(chartViewModel, data, axis);
        // A new axis is built and added. An existing match only has its properties refreshed from
        // the data.
        if (realAxis == null)
        {
            BuildAxis(chartViewModel, data, axis);
        }
        else
        {
            UpdateAxis(realAxis, data, axis);
        }
    }

    /// <summary>
    /// Adds the axis if it is new, otherwise updates the axis and then clears old axes.
    /// </summary>
    public static void UpdateAxis(SciLineData data, SciChart2DChartViewModel chartViewModel, Axis axis)
    {
        // An axis survives pruning only if a series already in RenderableSeries carries its id.
        // The series for this data should therefore be in the chart before this runs.
        AddAxesIfNeeded(data, chartViewModel, axis);
        ClearUnusedAxes(chartViewModel, axis);
    }

    private static void ClearUnusedAxes(SciChart2DChartViewModel chartViewModel, Axis axis)
    {
        CustomObservableCollection<IAxisViewModel> axes = GetAxisCollection(chartViewModel, axis);
        CustomObservableCollection<IRenderableSeriesViewModel> renderableSeries = chartViewModel.RenderableSeries;

        //Get axes to removed
        var removedAxes = new System.Collections.Generic.List<AxisBaseViewModel>();
        // Axes to drop are collected first and removed after the loop, since removing them during
        // enumeration would break the foreach.
        foreach (IAxisViewModel chartAxis in axes)
        {
            bool isUsed = false;
            foreach (IRenderableSeriesViewModel renderableSerie in renderableSeries)
            {
                // The static Equals also compares null ids without throwing.
                if (Equals(axis == Axis.X ? renderableSerie.XAxisId : renderableSerie.YAxisId, chartAxis.Id))
                {
                    isUsed = true;
                    break;
                }
            }

            // Axes that are not AxisBaseViewModel are never removed.
            if (!isUsed && chartAxis is AxisBaseViewModel axisBase)
            {
                removedAxes.Add(axisBase);
            }
        }

        //Remove those axes from the chart
        foreach (AxisBaseViewModel removedAxis in removedAxes)
        {
            RemoveAxisFromChart(chartViewModel, removedAxis, axis);
        }
    }

    private static AxisBaseViewModel GetAxis(SciChart2DChartViewModel chartViewModel, ILineData data, Axis axis)
    {
        AxisBaseViewModel ret = null;
        CustomObservableCollection<IAxisViewModel> axes = GetAxisCollection(chartViewModel, axis);
        var axisName = data.GetAxisNameWithUnits(axis);
        foreach (IAxisViewModel chartAxis in axes)
        {
            // The first axis whose title and id both match wins.
            if (chartAxis.AxisTitle.Equals(axisName) && Equals(chartAxis.Id, data.GetAxisId(axis)) && chartAxis is AxisBaseViewModel axisBase)
            {
                ret = axisBase;
                break;
            }
        }

        return ret;
    }

    private static void BuildAxis(SciChart2DChartViewModel chartViewModel, ILineData data, Axis axis)
    {
        AxisBaseViewModel realAxis;

        // The DateTime check comes first, so date axes never become logarithmic or probability
        // axes.
        if (data.AxisType(axis) == typeof(DateTime))
        {
            realAxis = new DateTimeAxisViewModel();
        }
        else
        {
            var numData = data as NumericLineData;
            if (numData != null)
            {
                // Log takes precedence over probability. If UseLogXAxis and UseProbabilityXAxis
                // are both true, the X axis is logarithmic. Probability applies only to X.
                if ((numData.UseLogXAxis && axis == Axis.X) || (numData.UseLogYAxis && axis == Axis.Y))
                {
                    realAxis = new LogarithmicNumericAxisViewModel { AutoTicks = false, MajorDelta = 1, MinorDelta = 2 };
                }
                else if (numData.UseProbabilityXAxis && axis == Axis.X)
                {
                    realAxis = new ProbabilityNumericAxisViewModel(numData.CustomProbabilityTicks);
                }
                else
                {
                    realAxis = new NumericAxisViewModel();
                }
            }
            else
            {
                // Data that is not NumericLineData always gets a linear numeric axis.
                realAxis = new NumericAxisViewModel();
            }
        }

        // The properties, including the Id that later matching relies on, are set before the axis
        // joins the chart's collection.
        UpdateAxis(realAxis, data, axis);
        AddAxisToChart(chartViewModel, realAxis, axis);
    }

    private static void UpdateAxis(AxisBaseViewModel axisBase, ILineData data, Axis axis)
    {
        string axisTitle = data.GetAxisNameWithUnits(axis);
        string axisId = data.GetAxisId(axis);
        Core.DataModel.AxisAlignment axisAlignment = data.GetAxisAlignment(axis);
        var isFlipped = data.IsFlipped(axis);

        axisBase.Visibility = data.GetAxisVisibility(axis);
        axisBase.AxisTitle = axisTitle;
        axisBase.AxisAlignment = AxisAlignmentConverter.Convert(axisAlignment);
        axisBase.Id = axisId;
        axisBase.FlipCoordinates = isFlipped;
        // GrowBy pads each end by 5 % of the data range. For example, data from 0 to 100 shows
        // from −5 to 105.
        axisBase.GrowBy = new SciChart.Data.Model.DoubleRange(0.05, 0.05);
        // Tick labels and cursor readouts use the same format string from the data.
        axisBase.TextFormatting = data.TableFormat(axis);
        axisBase.CursorTextFormatting = data.TableFormat(axis);
    }

    private static void AddAxisToChart(SciChart2DChartViewModel chartViewModel, AxisBaseViewModel realAxis, Axis axis)
    {
        GetAxisCollection(chartViewModel, axis).Add(realAxis);
    }

    private static void RemoveAxisFromChart(SciChart2DChartViewModel chartViewModel, AxisBaseViewModel realAxis, Axis axis)
    {
        GetAxisCollection(chartViewModel, axis).Remove(realAxis);
    }

    private static CustomObservableCollection<IAxisViewModel> GetAxisCollection(SciChart2DChartViewModel chartViewModel, Axis axis)
    {
        CustomObservableCollection<IAxisViewModel> axes;
        switch (axis)
        {
            case Axis.X:
                axes = ((SciChartAxisViewModel)chartViewModel.AxisViewModel).XAxisViewModels;
                break;
            case Axis.Y:
                axes = ((SciChartAxisViewModel)chartViewModel.AxisViewModel).YAxisViewModels;
                break;
            default:
                // Any Axis value other than X or Y throws.
                throw new System.ComponentModel.InvalidEnumArgumentException("Unsupported axis: " + axis);
        }

        return axes;
    }

    /// <summary>
    /// Returns true only when no renderable series refers to the axis id on that axis. A null axis
    /// gives false.
    /// </summary>
    private static bool CanRemoveAxis(SciChart2DChartViewModel chartViewModel, AxisBaseViewModel iAxis, Axis axis)
    {
        if (iAxis == null) { return false; }
        bool canRemove = true;

        foreach (IRenderableSeriesViewModel rendSerie in chartViewModel.RenderableSeries)
        {
            string id = axis == Axis.X ? rendSerie.XAxisId : rendSerie.YAxisId;
            if (iAxis.Id.Equals(id))
            {
                canRemove = false;
                break;
            }
        }
        return canRemove;
    }
}
