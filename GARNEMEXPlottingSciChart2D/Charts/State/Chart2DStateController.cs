/*
 * Gives one bindable property per chart setting and keeps each value in a ChartState, built from
 * the shared chart provider, a delegate that writes the value onto one Chart2D, and a default.
 * Property setters store the new value in its state and raise a change notification under the
 * property's own name. ApplyModifiersToChart replays every stored value onto a single chart, so a
 * chart handed to it picks up the current settings rather than the defaults.
 */
namespace GARNEMEX.Plotting.SciChart2D.Charts.State;

using System.Windows;
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Charts.Modifiers;
using GARNEMEX.Plotting.Core.Controller;

/// <summary>
/// Provides a simplified access to changing modifiers for a 2D chart.
/// </summary>
public class Chart2DStateController : ChartStateController<Chart2D>
{
    /// <summary>
    /// Starting values passed to the states: panning and zoom-to-extents on data change are on, the
    /// legend is visible, the remaining flags are off and no rollover template is set.
    /// </summary>
    public const bool DefaultBobberEnabledState = false;
    public const bool DefaultPanEnabledState = true;
    public const bool DefaultPointSelectionState = false;
    public const bool DefaultRectangleZoomState = false;
    public const bool DefaultGrowExtentsOnDataChangeState = false;
    public const bool DefaultZoomToExtentsOnDataChangeState = true;
    public const Visibility DefaultLegendVisibilityState = Visibility.Visible;
    public const bool DefaultCollapseTableXValuesState = false;
    /// <summary>
    /// A constant of a reference type such as DataTemplate can only be null in C#, so this default
    /// means no custom tooltip template.
    /// </summary>
    public const DataTemplate DefaultRolloverTooltipTemplateState = null;
    public const bool DefaultUseIsotropicRenderingState = false;

    /// <summary>
    /// One state per setting; the type argument of each matches the value its delegate writes to
    /// the chart.
    /// </summary>
    private readonly ChartState<bool, Chart2D> _bobberMod;
    private readonly ChartState<bool, Chart2D> _panMod;
    private readonly ChartState<bool, Chart2D> _selectionMod;
    private readonly ChartState<bool, Chart2D> _rectangleZoomMod;
    private readonly ChartState<bool, Chart2D> _growExtentsOnDataChangeMod;
    private readonly ChartState<bool, Chart2D> _zoomToExtentsOnDataChangeMod;
    private readonly ChartState<bool, Chart2D> _collapseTableXValuesMod;
    private readonly ChartState<bool, Chart2D> _useIsotropicRenderingMod;
    private readonly ChartState<DataTemplate, Chart2D> _rolloverTooltipTemplate;
    private readonly ChartState<Visibility, Chart2D> _legendVisibilityMod;

    #region Data Bound States

    /// <summary>
    /// Each property below reads straight from its state and, on set, writes the state before
    /// notifying, so a binding that re-reads on the notification sees the new value.
    /// </summary>
    public bool IsPanningEnabled
    {
        get { return _panMod.State; }
        set
        {
            _panMod.State = value;
            NotifyPropertyChanged(nameof(IsPanningEnabled));
        }
    }

    public bool IsBobberEnabled
    {
        get { return _bobberMod.State; }
        set
        {
            _bobberMod.State = value;
            NotifyPropertyChanged(nameof(IsBobberEnabled));
        }
    }

    public bool IsSelectionEnabled
    {
        get { return _selectionMod.State; }
        set
        {
            _selectionMod.State = value;
            NotifyPropertyChanged(nameof(IsSelectionEnabled));
        }
    }

    public bool IsRectangleZoomEnabled
    {
        get => _rectangleZoomMod.State;
        set
        {
            _rectangleZoomMod.State = value;
            NotifyPropertyChanged(nameof(IsRectangleZoomEnabled));
        }
    }

    public bool GrowExtentsOnDataChange
    {
        get => _growExtentsOnDataChangeMod.State;
        set
        {
            _growExtentsOnDataChangeMod.State = value;
            NotifyPropertyChanged(nameof(GrowExtentsOnDataChange));
        }
    }

    public bool ZoomToExtentsOnDataChange
    {
        get => _zoomToExtentsOnDataChangeMod.State;
        set
        {
            _zoomToExtentsOnDataChangeMod.State = value;
            NotifyPropertyChanged(nameof(ZoomToExtentsOnDataChange));
        }
    }

    public bool CollapseTableXValues
    {
        get { return _collapseTableXValuesMod.State; }
        set
        {
            _collapseTableXValuesMod.State = value;
            NotifyPropertyChanged(nameof(CollapseTableXValues));
        }
    }

    public Visibility LegendVisibility
    {
        get => _legendVisibilityMod.State;
        set
        {
            _legendVisibilityMod.State = value;
            NotifyPropertyChanged(nameof(LegendVisibility));
        }
    }

    public DataTemplate RolloverTooltipTemplate
    {
        get => _rolloverTooltipTemplate.State;
        set
        {
            _rolloverTooltipTemplate.State = value;
            NotifyPropertyChanged(nameof(RolloverTooltipTemplate));
        }
    }
    public bool UseIsotropicRendering
    {
        get => _useIsotropicRenderingMod.State;
        set
        {
            _useIsotropicRenderingMod.State = value;
            NotifyPropertyChanged(nameof(UseIsotropicRendering));
        }
    }

    #endregion

    /// <summary>
    /// The provider is passed both to the base and to every state, so they all refer to the same
    /// set of charts.
    /// </summary>
    public Chart2DStateController(IChartProvider<Chart2D> provider) : base(provider)
    {
        // Bobber, panning, point selection and rectangle zoom are switched through Enable methods
        // on the chart; the later states assign chart properties directly.
        _bobberMod = new ChartState<bool, Chart2D>(provider, (c, value) =>
        {
            c.EnableBobber(value);
        }, DefaultBobberEnabledState);

        _panMod = new ChartState<bool, Chart2D>(provider, (c, value) =>
        {
            c.EnablePanning(value);
        }, DefaultPanEnabledState);

        _selectionMod = new ChartState<bool, Chart2D>(provider, (c, value) =>
        {
            c.EnablePointSelection(value);
        }, DefaultPointSelectionState);

        _rectangleZoomMod = new ChartState<bool, Chart2D>(provider, (c, value) =>
        {
            c.EnableRectangleZoom(value);
        }, DefaultRectangleZoomState);

        _growExtentsOnDataChangeMod = new ChartState<bool, Chart2D>(provider, (c, value) =>
        {
            c.GrowExtentsOnDataChange = value;
        }, DefaultGrowExtentsOnDataChangeState);

        _zoomToExtentsOnDataChangeMod = new ChartState<bool, Chart2D>(provider, (c, value) =>
        {
            c.ZoomToExtentsOnDataChange = value;
        }, DefaultZoomToExtentsOnDataChangeState);

        // Legend visibility is written to the chart's view model rather than to the chart itself,
        // so the chart's ViewModel must be set when this delegate runs.
        _legendVisibilityMod = new ChartState<Visibility, Chart2D>(provider, (c, value) =>
        {
            c.ViewModel.LegendVisibility = value;
        }, DefaultLegendVisibilityState);

        _collapseTableXValuesMod = new ChartState<bool, Chart2D>(provider, (c, value) =>
        {
            c.CollapseTableXValue = value;
        }, DefaultCollapseTableXValuesState);

        _rolloverTooltipTemplate = new ChartState<DataTemplate, Chart2D>(provider, (c, value) =>
        {
            c.RolloverTooltipTemplate = value;
        }, DefaultRolloverTooltipTemplateState);
        _useIsotropicRenderingMod = new ChartState<bool, Chart2D>(provider, (c, value) =>
        {
            c.UseIsotropicRendering = value;
        }, DefaultUseIsotropicRenderingState);
    }
    /// <summary>
    /// Pushes each of the ten stored values onto the given chart through its state's Update; a new
    /// setting needs both a field created in the constructor and a line here, or charts passed in
    /// will not receive it.
    /// </summary>
    protected override void ApplyModifiersToChart(Chart2D chart)
    {
        _bobberMod.Update(chart);
        _selectionMod.Update(chart);
        _rectangleZoomMod.Update(chart);
        _panMod.Update(chart);
        _legendVisibilityMod.Update(chart);
        _growExtentsOnDataChangeMod.Update(chart);
        _zoomToExtentsOnDataChangeMod.Update(chart);
        _collapseTableXValuesMod.Update(chart);
        _rolloverTooltipTemplate.Update(chart);
        _useIsotropicRenderingMod.Update(chart);
    }
}
