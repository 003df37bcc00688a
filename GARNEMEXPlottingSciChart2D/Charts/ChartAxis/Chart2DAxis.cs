/*
 * Wraps a SciChart axis behind the plotting layer's IChartAxis interface. BindTo links this axis's
 * visible range with an axis on another surface through a two-way WPF binding, so zooming or
 * panning either axis moves both.
 */
using System;
using System.Windows;
using System.Windows.Data;
using GARNEMEX.Plotting.Core.Charts.ChartAxis;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ChartAxis;

public class Chart2DAxis : IChartAxis
{
    private readonly AxisBase _axis;

    public Chart2DAxis(AxisBase chartAxis)
    {
        _axis = chartAxis;
    }

    public void BindTo(IChartAxis otherAxis)
    {
        if (otherAxis is Chart2DAxis otherAxe2D)
        {
            // Axes on the same surface are skipped, so an axis is never bound to a sibling on its
            // own chart.
            if (otherAxe2D._axis.ParentSurface != _axis.ParentSurface)
            {
                Bind(otherAxe2D._axis);
            }
        }
        else
        {
            // Only another Chart2DAxis can be bound; any other IChartAxis implementation throws.
            throw new InvalidOperationException("Chart2DAxis is unable to bind to a " + otherAxis.GetType());
        }
    }

    private void Bind(AxisBase axis)
    {
        // The binding is set on the other axis and has this axis as its source. TwoWay makes range
        // changes on either side flow to the other.
        Binding axisBinding = new Binding(nameof(_axis.VisibleRange))
        {
            Source = _axis,
            Mode = BindingMode.TwoWay
        };
        axis.SetBinding(AxisBase.VisibleRangeProperty, axisBinding);
    }

    public string GetAxisName() => _axis.Id;

    public void SetVisibility(Visibility visibility)
    {
        _axis.Visibility = visibility;
    }
}
