// Plain stand-in for the commercial chart renderer's chart modifiers: elements attached to a surface that get its
// mouse and key input; they draw nothing.
using System.Collections.ObjectModel;
using System.Windows;
using SciChart.Charting.Utility;
using SciChart.Charting.Visuals;
using SciChart.Core.Utility.Mouse;
using SciChart.Drawing.Common;

namespace SciChart.Charting.ChartModifiers
{
    public enum ExecuteOn { MouseLeftButton, MouseMiddleButton, MouseRightButton, MouseDoubleClick, MouseMove }

    public enum ClipMode { None, StretchAtExtents, ClipAtMin, ClipAtMax, ClipAtExtents }

    public enum ShowTooltipOptions { MouseOver, MouseHover, Always }

    public enum SourceMode { AllSeries, AllVisibleSeries, SelectedSeries, UnselectedSeries }

    public interface IChartModifier
    {
        SciChartSurface ParentSurface { get; set; }
    }

    /// <summary>A modifier as the surface would hand it the mouse and key input; every handler is empty here.</summary>
    public abstract class ChartModifierBase : FrameworkElement, IChartModifier
    {
        public static readonly DependencyProperty ExecuteOnProperty = DependencyProperty.Register(
            nameof(ExecuteOn), typeof(ExecuteOn), typeof(ChartModifierBase), new PropertyMetadata(ExecuteOn.MouseLeftButton));

        protected ChartModifierBase()
        {
            IsEnabledChanged += (s, e) => OnIsEnabledChanged();
        }

        public virtual SciChartSurface ParentSurface { get; set; }
        public ChartModifierSurface ModifierSurface => ParentSurface?.ModifierSurface;
        public UIElement RootGrid => ParentSurface;
        public bool ReceiveHandledEvents { get; set; }

        public ExecuteOn ExecuteOn
        {
            get => (ExecuteOn)GetValue(ExecuteOnProperty);
            set => SetValue(ExecuteOnProperty, value);
        }

        /// <summary>A point of the surface in the coordinates of the element.</summary>
        protected Point GetPointRelativeTo(Point point, UIElement element) =>
            ParentSurface == null || element == null ? point : ParentSurface.TranslatePoint(point, element);

        protected bool MatchesExecuteOn(MouseButtons buttons, ExecuteOn executeOn) => executeOn switch
        {
            ExecuteOn.MouseLeftButton => buttons.HasFlag(MouseButtons.Left),
            ExecuteOn.MouseMiddleButton => buttons.HasFlag(MouseButtons.Middle),
            ExecuteOn.MouseRightButton => buttons.HasFlag(MouseButtons.Right),
            _ => false,
        };

        protected virtual void OnIsEnabledChanged() { }
        public virtual void OnAttached() { }
        public virtual void OnDetached() { }
        public virtual void OnModifierMouseDown(ModifierMouseArgs e) { }
        public virtual void OnModifierMouseMove(ModifierMouseArgs e) { }
        public virtual void OnModifierMouseUp(ModifierMouseArgs e) { }
        public virtual void OnModifierDoubleClick(ModifierMouseArgs e) { }
        public virtual void OnModifierKeyUp(ModifierKeyArgs e) { }
        public virtual void OnParentSurfaceRendered(SciChartRenderedMessage e) { }
        public virtual void OnParentSurfaceResized(SciChartResizedMessage e) { }
    }

    /// <summary>A group of modifiers: the surface of the group is the surface of each of them.</summary>
    public class ModifierGroup : ChartModifierBase
    {
        public ModifierGroup()
        {
            ChildModifiers.CollectionChanged += (s, e) =>
            {
                foreach (IChartModifier modifier in e.NewItems ?? Array.Empty<object>())
                    modifier.ParentSurface = ParentSurface;
            };
        }

        public ObservableCollection<IChartModifier> ChildModifiers { get; } = new();

        public override SciChartSurface ParentSurface
        {
            get => base.ParentSurface;
            set
            {
                base.ParentSurface = value;
                foreach (IChartModifier modifier in ChildModifiers)
                    modifier.ParentSurface = value;
            }
        }

        /// <summary>
        /// This stub only stores the group name on the element. In SciChart, modifiers that share a
        /// group name share their mouse events across surfaces.
        /// </summary>
        public string MouseEventGroup
        {
            get => (string)GetValue(SciChart.Core.Utility.Mouse.MouseManager.MouseEventGroupProperty);
            set => SciChart.Core.Utility.Mouse.MouseManager.SetMouseEventGroup(this, value);
        }
    }

    /// <summary>Sets every axis of the surface to the range that shows all of its data.</summary>
    public class ZoomExtentsModifier : ChartModifierBase
    {
        public bool IsAnimated { get; set; } = true;

        /// <summary>
        /// This stub ignores IsAnimated and calls ZoomExtents directly, whereas SciChart animates
        /// the zoom when IsAnimated is true.
        /// </summary>
        protected void PerformZoom() => ParentSurface?.ZoomExtents();
    }

    /// <summary>
    /// Dragging does nothing in this stub, unlike SciChart, where it pans the visible range.
    /// </summary>
    public class ZoomPanModifier : ChartModifierBase
    {
        public ClipMode ClipModeX { get; set; }
    }

    /// <summary>
    /// Dragging draws nothing and zooms nothing in this stub, unlike SciChart, which draws a
    /// rectangle and zooms to it.
    /// </summary>
    public class RubberBandXyZoomModifier : ChartModifierBase
    {
    }

    /// <summary>
    /// The mouse wheel does nothing in this stub, unlike SciChart, where it zooms the chart.
    /// </summary>
    public class MouseWheelZoomModifier : ChartModifierBase
    {
    }

    /// <summary>Would show the series values under the mouse; the tooltip template is kept per series.</summary>
    public class RolloverModifier : ChartModifierBase
    {
        public static readonly DependencyProperty TooltipTemplateProperty = DependencyProperty.RegisterAttached(
            "TooltipTemplate", typeof(DataTemplate), typeof(RolloverModifier), new PropertyMetadata(null));

        public ShowTooltipOptions ShowTooltipOn { get; set; }
        public SourceMode SourceMode { get; set; }
        public bool DrawVerticalLine { get; set; }

        public static void SetTooltipTemplate(DependencyObject element, DataTemplate template) =>
            element?.SetValue(TooltipTemplateProperty, template);
    }
}

namespace SciChart.Charting.Utility
{
    public class SciChartRenderedMessage
    {
        public SciChartRenderedMessage(IRenderContext2D renderContext) { RenderContext = renderContext; }
        public IRenderContext2D RenderContext { get; }
    }

    public class SciChartResizedMessage
    {
    }
}
