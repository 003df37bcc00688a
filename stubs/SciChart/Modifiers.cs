// Plain stand-in for the commercial chart renderer's chart modifiers: elements attached to a surface that get its
// mouse and key input; the zoom and pan modifiers change the axes' visible ranges (nothing is drawn).
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using SciChart.Charting.Utility;
using SciChart.Charting.Model;
using SciChart.Charting.Visuals;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.RenderableSeries;
using SciChart.Core.Utility.Mouse;
using SciChart.Data.Model;
using SciChart.Charting.Numerics.CoordinateCalculators;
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
        bool IsEnabled { get; set; }
        void OnAttached();
        void OnDetached();
        void OnModifierMouseDown(ModifierMouseArgs e);
        void OnModifierMouseMove(ModifierMouseArgs e);
        void OnModifierMouseUp(ModifierMouseArgs e);
        void OnModifierDoubleClick(ModifierMouseArgs e);
        void OnModifierMouseWheel(ModifierMouseArgs e);
        void OnModifierKeyUp(ModifierKeyArgs e);
        void OnParentSurfaceRendered(SciChartRenderedMessage e);
        void OnParentSurfaceResized(SciChartResizedMessage e);
    }

    public abstract class ChartModifierBase : FrameworkElement, IChartModifier
    {
        public static readonly DependencyProperty ExecuteOnProperty = DependencyProperty.Register(
            nameof(ExecuteOn), typeof(ExecuteOn), typeof(ChartModifierBase), new PropertyMetadata(ExecuteOn.MouseLeftButton));

        protected ChartModifierBase()
        {
            IsEnabledChanged += (s, e) => OnIsEnabledChanged();
        }

        public SciChartSurface ParentSurface { get; set; }
        public ChartModifierSurface ModifierSurface => ParentSurface?.ModifierSurface;
        public UIElement RootGrid => ParentSurface;
        public bool ReceiveHandledEvents { get; set; }

        public new bool IsEnabled
        {
            get => base.IsEnabled;
            set => base.IsEnabled = value;
        }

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
            ExecuteOn.MouseMove => true,
            _ => false,
        };

        protected virtual void OnIsEnabledChanged() { }
        public virtual void OnAttached() { }
        public virtual void OnDetached() { }
        public virtual void OnModifierMouseDown(ModifierMouseArgs e) { }
        public virtual void OnModifierMouseMove(ModifierMouseArgs e) { }
        public virtual void OnModifierMouseUp(ModifierMouseArgs e) { }
        public virtual void OnModifierDoubleClick(ModifierMouseArgs e) { }
        public virtual void OnModifierMouseWheel(ModifierMouseArgs e) { }
        public virtual void OnModifierKeyUp(ModifierKeyArgs e) { }
        public virtual void OnParentSurfaceRendered(SciChartRenderedMessage e) { }
        public virtual void OnParentSurfaceResized(SciChartResizedMessage e) { }

        protected IEnumerable<IAxis> AllAxes => ParentSurface == null ? Enumerable.Empty<IAxis>() : ParentSurface.XAxes.Concat(ParentSurface.YAxes);
    }

    /// <summary>Passes the input on to each enabled child; a child attaches to the group's surface.</summary>
    public class ModifierGroup : ChartModifierBase
    {
        public ModifierGroup()
        {
            ChildModifiers.CollectionChanged += ChildrenChanged;
        }

        public ObservableCollection<IChartModifier> ChildModifiers { get; } = new();

        public string MouseEventGroup
        {
            get => SciChart.Core.Utility.Mouse.MouseManager.GetMouseEventGroup(this);
            set => SciChart.Core.Utility.Mouse.MouseManager.SetMouseEventGroup(this, value);
        }

        private void ChildrenChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (ParentSurface == null) return;
            foreach (IChartModifier m in e.OldItems ?? Array.Empty<IChartModifier>()) { m.OnDetached(); m.ParentSurface = null; }
            foreach (IChartModifier m in e.NewItems ?? Array.Empty<IChartModifier>()) { m.ParentSurface = ParentSurface; m.OnAttached(); }
        }

        public override void OnAttached() { foreach (var m in ChildModifiers) { m.ParentSurface = ParentSurface; m.OnAttached(); } }
        public override void OnDetached() { foreach (var m in ChildModifiers) { m.OnDetached(); m.ParentSurface = null; } }

        private void Each(Action<IChartModifier> action)
        {
            foreach (var m in ChildModifiers.ToList().Where(m => m.IsEnabled)) action(m);
        }

        public override void OnModifierMouseDown(ModifierMouseArgs e) => Each(m => m.OnModifierMouseDown(e));
        public override void OnModifierMouseMove(ModifierMouseArgs e) => Each(m => m.OnModifierMouseMove(e));
        public override void OnModifierMouseUp(ModifierMouseArgs e) => Each(m => m.OnModifierMouseUp(e));
        public override void OnModifierDoubleClick(ModifierMouseArgs e) => Each(m => m.OnModifierDoubleClick(e));
        public override void OnModifierMouseWheel(ModifierMouseArgs e) => Each(m => m.OnModifierMouseWheel(e));
        public override void OnModifierKeyUp(ModifierKeyArgs e) => Each(m => m.OnModifierKeyUp(e));
        public override void OnParentSurfaceRendered(SciChartRenderedMessage e) => Each(m => m.OnParentSurfaceRendered(e));
        public override void OnParentSurfaceResized(SciChartResizedMessage e) => Each(m => m.OnParentSurfaceResized(e));
    }

    /// <summary>Sets every axis to the range that shows all of its data.</summary>
    public class ZoomExtentsModifier : ChartModifierBase
    {
        public bool IsAnimated { get; set; } = true;

        public ZoomExtentsModifier()
        {
            ExecuteOn = ExecuteOn.MouseDoubleClick;
        }

        public override void OnModifierDoubleClick(ModifierMouseArgs e)
        {
            if (ExecuteOn == ExecuteOn.MouseDoubleClick) PerformZoom();
        }

        protected void PerformZoom() => ParentSurface?.ZoomExtents();
    }

    /// <summary>Drags the visible ranges along with the mouse.</summary>
    public class ZoomPanModifier : ChartModifierBase
    {
        private Point? _last;

        public ClipMode ClipModeX { get; set; } = ClipMode.StretchAtExtents;

        public override void OnModifierMouseDown(ModifierMouseArgs e)
        {
            if (MatchesExecuteOn(e.MouseButtons, ExecuteOn)) _last = e.MousePoint;
        }

        public override void OnModifierMouseMove(ModifierMouseArgs e)
        {
            if (_last is not Point last) return;
            foreach (IAxis axis in AllAxes)
            {
                double delta = axis.IsHorizontalAxis ? e.MousePoint.X - last.X : e.MousePoint.Y - last.Y;
                double from = axis.IsHorizontalAxis ? 0 : 0;
                axis.Zoom(from - delta, (axis.IsHorizontalAxis ? ((FrameworkElement)axis).ActualWidth : ((FrameworkElement)axis).ActualHeight) - delta);
            }
            _last = e.MousePoint;
        }

        public override void OnModifierMouseUp(ModifierMouseArgs e) => _last = null;
    }

    /// <summary>Zooms the axes to the rectangle dragged out with the mouse.</summary>
    public class RubberBandXyZoomModifier : ChartModifierBase
    {
        private Point? _start;

        public override void OnModifierMouseDown(ModifierMouseArgs e)
        {
            if (MatchesExecuteOn(e.MouseButtons, ExecuteOn)) _start = e.MousePoint;
        }

        public override void OnModifierMouseUp(ModifierMouseArgs e)
        {
            if (_start is not Point start) return;
            _start = null;
            if (Math.Abs(start.X - e.MousePoint.X) < 1 || Math.Abs(start.Y - e.MousePoint.Y) < 1) return;
            ParentSurface?.ZoomHistoryManager?.Push(AllAxes);
            foreach (IAxis axis in AllAxes)
            {
                if (axis.IsHorizontalAxis) axis.Zoom(start.X, e.MousePoint.X);
                else axis.Zoom(start.Y, e.MousePoint.Y);
            }
        }
    }

    /// <summary>Zooms the axes in or out about the mouse by a tenth per wheel notch.</summary>
    public class MouseWheelZoomModifier : ChartModifierBase
    {
        public override void OnModifierMouseWheel(ModifierMouseArgs e)
        {
            double factor = e.Delta > 0 ? 0.9 : 1.1;
            foreach (IAxis axis in AllAxes)
            {
                double at = axis.IsHorizontalAxis ? e.MousePoint.X : e.MousePoint.Y;
                double size = axis.IsHorizontalAxis ? ((FrameworkElement)axis).ActualWidth : ((FrameworkElement)axis).ActualHeight;
                axis.Zoom(at - at * factor, at + (size - at) * factor);
            }
        }
    }

    /// <summary>Shows the series values under the mouse; the tooltip template is kept per series.</summary>
    public class RolloverModifier : ChartModifierBase
    {
        public static readonly DependencyProperty TooltipTemplateProperty = DependencyProperty.RegisterAttached(
            "TooltipTemplate", typeof(DataTemplate), typeof(RolloverModifier), new PropertyMetadata(null));

        public ShowTooltipOptions ShowTooltipOn { get; set; }
        public SourceMode SourceMode { get; set; }
        public bool DrawVerticalLine { get; set; }

        public static void SetTooltipTemplate(DependencyObject element, DataTemplate template) =>
            element?.SetValue(TooltipTemplateProperty, template);

        public static DataTemplate GetTooltipTemplate(DependencyObject element) => (DataTemplate)element.GetValue(TooltipTemplateProperty);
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
