/*
 * Lets the user drag along an X or Y axis to select a range and zoom that axis to it. Every X or Y
 * axis of the parent surface is used, as chosen by _axis. A qualifying mouse-down captures the
 * mouse, records the start point and adds one rectangle per axis to that axis's modifier canvas.
 * Each mouse move resizes the rectangles to the span between the start point and the end point,
 * with the end point clipped to the axis. Mouse-up zooms each axis to its rectangle's pixel span,
 * removes the rectangles and restores the cursor. An optional label shows the pointer position and
 * the selection geometry as text.
 */
using System;

using System.Collections.Generic;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Shapes;

using GARNEMEX.Plotting.Core;

using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Visuals;
using SciChart.Charting.Visuals.Axes;
using SciChart.Core.Utility.Mouse;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers
{
    internal class AxisZoomChartModifier : ChartModifierBase
    {
        /// <summary>
        /// Mouse position at the mouse-down that started the drag; it is reset to the default point
        /// once the zoom has been applied.
        /// </summary>
        private Point _dragStart;
        /// <summary>
        /// True from a qualifying mouse-down until ClearReticule runs. It stops a second drag from
        /// starting, gates move and up handling, and picks the cursor in GetUsedCursor.
        /// </summary>
        private bool _isDragging;
        /// <summary>
        /// Selects X or Y behaviour everywhere: which axis collection is used, which coordinate is
        /// kept and clipped, which margin is set and which cursor is shown.
        /// </summary>
        private Axis _axis;
        /// <summary>
        /// Optional; it stays null when the single-argument constructor is used, and every label
        /// update is skipped then.
        /// </summary>
        private Label _label;

        private static readonly Cursor DefaultCursor = Cursors.Arrow;

        /// <summary>
        /// Read only when AddReticule creates the rectangles, so a change made during a drag takes
        /// effect on the next drag.
        /// </summary>
        public static readonly DependencyProperty SelectionPolygonStyleProperty =
            DependencyProperty.Register(nameof(SelectionPolygonStyle), typeof(Style), typeof(AxisZoomChartModifier), new PropertyMetadata(null));

        public static readonly DependencyProperty IsAnimatedProperty = DependencyProperty.Register(
          "IsAnimated", typeof(bool), typeof(AxisZoomChartModifier), new PropertyMetadata(true));

        public Style SelectionPolygonStyle
        {
            get { return (Style)GetValue(SelectionPolygonStyleProperty); }
            set { SetValue(SelectionPolygonStyleProperty, value); }
        }

        public bool IsAnimated
        {
            get { return (bool)GetValue(IsAnimatedProperty); }
            set { SetValue(IsAnimatedProperty, value); }
        }

        /// <summary>
        /// 500 ms when IsAnimated is true (its default), otherwise zero, so the zoom is applied at
        /// once.
        /// </summary>
        public TimeSpan AnimatedTimeSpan
        {
            get
            {
                if (!IsAnimated)
                {
                    return TimeSpan.Zero;
                }

                var pingerAnimationMilliseconds = 500;

                return TimeSpan.FromMilliseconds(pingerAnimationMilliseconds);
            }
        }

        /// <summary>
        /// One selection rectangle per axis. It is filled by AddReticule and emptied by
        /// ClearReticule, so it holds entries only while a drag is in progress.
        /// </summary>
        private readonly Dictionary<IAxis, Rectangle> _rectMap = new Dictionary<IAxis, Rectangle>();

        [Obsolete("Used for XML Serialization")]
        public AxisZoomChartModifier() { }

        public AxisZoomChartModifier(Axis axis)
        {
            _axis = axis;
            // Mouse-down and mouse-up both check this, so only a left-button drag zooms.
            ExecuteOn = ExecuteOn.MouseLeftButton;
        }

        public AxisZoomChartModifier(Axis axis, Label label)
        {
            _axis = axis;
            ExecuteOn = ExecuteOn.MouseLeftButton;
            _label = label;
        }

        public override void OnModifierMouseDown(ModifierMouseArgs e)
        {
            // The drag starts only if none is running, the button matches, the point lies inside
            // one of the axes, and the event is the master one.
            if (_isDragging || !MatchesExecuteOn(e.MouseButtons, ExecuteOn) || !AxesContainPoint(e) || !e.IsMaster)
            {
                return;
            }

            base.OnModifierMouseDown(e);

            // Capture keeps move and up events arriving while the pointer is outside the surface;
            // StopDragging releases it.
            ModifierSurface.CaptureMouse();
            StartDragging(e);
            e.Handled = true;
        }

        /// <summary>
        /// Returns true as soon as any axis of the chosen orientation contains the point. It
        /// returns false when there is no parent surface, because GetAxes is then empty.
        /// </summary>
        private bool AxesContainPoint(ModifierMouseArgs e)
        {
            bool containsPoint = false;
            Point mousePoint = e.MousePoint;
            var axes = GetAxes();
            foreach (IAxis axis in axes)
            {
                if (axis.IsPointWithinBounds(mousePoint))
                {
                    containsPoint = true;
                    break;
                }
            }
            return containsPoint;
        }

        private void StartDragging(ModifierMouseArgs e)
        {
            _dragStart = e.MousePoint;
            _isDragging = true;

            AddReticule();

            SetAxisCursor();
        }

        public override void OnModifierMouseMove(ModifierMouseArgs e)
        {
            if (!e.IsMaster)
            {
                return;
            }

            // The label is reset on every move, so the selection text that SetReticulePosition
            // appends never piles up across moves.
            if (_label != null)
            {
                _label.Content = "";
                if (AxesContainPoint(e))
                {
                    _label.Content = "X: " + e.MousePoint.X.ToString() + ", Y: " + e.MousePoint.Y.ToString();
                }

            }

            // Outside a drag only the label is updated, and the event is left unhandled for other
            // modifiers.
            if (!_isDragging)
            {
                return;
            }

            base.OnModifierMouseMove(e);

            e.Handled = true;

            Drag(e);
        }

        private void Drag(ModifierMouseArgs e)
        {
            var endPoint = e.MousePoint;
            SetReticulePosition(_dragStart, endPoint);
        }

        /// <summary>
        /// Needs every axis from GetAxes to be a key in _rectMap, which AddReticule sets up before
        /// the first call.
        /// </summary>
        private void SetReticulePosition(Point startPoint, Point endPoint)
        {
            var axes = GetAxes();
            foreach (IAxis axis in axes)
            {
                var rectangle = (FrameworkElement)_rectMap[axis];
                var bounds = BuildBoundingRect(axis as AxisBase);
                var selectionRect = BuildPositionRectWithinBounds(startPoint, endPoint, bounds);

                // Only the offset along the zoom direction is set, so an X selection spans the
                // full axis height and a Y selection the full axis width.
                rectangle.Margin = new Thickness(_axis == Axis.X ? selectionRect.X : 0, _axis == Axis.Y ? selectionRect.Y : 0, 0, 0);
                rectangle.Width = selectionRect.Width;
                rectangle.Height = selectionRect.Height;

                // Adds the rectangle's Left, Top, Width and Height, one per line, after the
                // coordinate text that the current move wrote.
                if (_label != null)
                {
                    var newLine = Environment.NewLine;
                    var outString = newLine + "Left: " + selectionRect.Left.ToString()
                                    + newLine + "Top: " + selectionRect.Top.ToString()
                                    + newLine + "Width: " + selectionRect.Width.ToString()
                                    + newLine + "Height: " + selectionRect.Height.ToString();
                    _label.Content += outString;
                }

            }
        }

        /// <summary>
        /// Only the end point is clipped; the start point came from a mouse-down inside an axis.
        /// Example for X: bounds X=50, Width=400, start 300, end 20 gives an end clipped to 50, a
        /// width of 250 and a rect X of 0.
        /// </summary>
        private Rect BuildPositionRectWithinBounds(Point startPoint, Point endPoint, Rect bounds)
        {
            Rect selectionRect = new Rect();

            endPoint = ClipToBounds(bounds, endPoint);

            if (_axis == Axis.X)
            {
                selectionRect = BuildHorizontalRectWithinBounds(startPoint, endPoint, bounds);
            }
            else
            {
                selectionRect = BuildVerticalRectWithinBounds(startPoint, endPoint, bounds);
            }

            return selectionRect;
        }

        /// <summary>
        /// Orders the two points by Y, so dragging up or down gives a positive height. The Y offset
        /// is made relative to the axis top.
        /// </summary>
        private Rect BuildVerticalRectWithinBounds(Point startPoint, Point endPoint, Rect bounds)
        {
            Point topLeft, bottomRight;
            if (startPoint.Y > endPoint.Y)
            {
                topLeft = endPoint;
                bottomRight = startPoint;
            }
            else
            {
                topLeft = startPoint;
                bottomRight = endPoint;
            }

            var height = bottomRight.Y - topLeft.Y;

            return new Rect(bounds.X, topLeft.Y - bounds.Y, bounds.Width, height);
        }

        /// <summary>
        /// Orders the two points by X and makes the X offset relative to the axis left edge. For
        /// example, bounds X=50, start 300 and end 120 give X=70 and width 180.
        /// </summary>
        private Rect BuildHorizontalRectWithinBounds(Point startPoint, Point endPoint, Rect bounds)
        {
            Point topLeft, bottomRight;
            if (startPoint.X > endPoint.X)
            {
                topLeft = endPoint;
                bottomRight = startPoint;
            }
            else
            {
                topLeft = startPoint;
                bottomRight = endPoint;
            }

            var width = bottomRight.X - topLeft.X;

            return new Rect(topLeft.X - bounds.X, bounds.Y, width, bounds.Height);
        }

        /// <summary>
        /// The axis origin is transformed into the parent SciChartSurface's coordinate space, and
        /// the axis's actual size completes the rectangle.
        /// </summary>
        private Rect BuildBoundingRect(AxisBase axis)
        {
            Rect bounds = new Rect();
            var parentSurface = ParentSurface as SciChartSurface;

            var topLeft = axis.TransformToAncestor(parentSurface).Transform(new Point(0, 0));

            bounds.X = topLeft.X;
            bounds.Y = topLeft.Y;
            bounds.Width = axis.ActualWidth;
            bounds.Height = axis.ActualHeight;
            return bounds;
        }

        /// <summary>
        /// Clamps each coordinate into the rectangle; a point already inside comes back unchanged.
        /// </summary>
        private static Point ClipToBounds(Rect rect, Point point)
        {
            var right = rect.Right;
            var left = rect.Left;
            var top = rect.Top;
            var bottom = rect.Bottom;

            point.X = point.X > right ? right : point.X;
            point.X = point.X < left ? left : point.X;

            point.Y = point.Y > bottom ? bottom : point.Y;
            point.Y = point.Y < top ? top : point.Y;

            return point;
        }
        public override void OnModifierMouseUp(ModifierMouseArgs e)
        {
            // Mouse-up ends only a drag that this modifier started, with the same button, on the
            // master event.
            if (!_isDragging || !MatchesExecuteOn(e.MouseButtons, ExecuteOn) || !e.IsMaster)
            {
                return;
            }

            base.OnModifierMouseUp(e);

            StopDragging(e);
            e.Handled = true;
        }

        /// <summary>
        /// Zoom must run before ClearReticule, because it reads the rectangles that ClearReticule
        /// removes. SetAxisCursor comes after _isDragging is cleared, so it restores the default
        /// cursor.
        /// </summary>
        private void StopDragging(ModifierMouseArgs e)
        {
            ModifierSurface.ReleaseMouseCapture();

            Zoom(e.MousePoint);

            _dragStart = default(Point);

            ClearReticule();

            SetAxisCursor();
        }

        /// <summary>
        /// For each axis, min and max are the rectangle's pixel offset and offset plus size along
        /// the zoom direction. For example, margin left 70 and width 180 zoom to 70–250. A span
        /// under 5 pixels returns from the method.
        /// </summary>
        private void Zoom(Point finalPoint)
        {
            foreach (IAxis axis in _rectMap.Keys)
            {
                var rect = _rectMap[axis];

                double min, max;
                if (_axis == Axis.X)
                {
                    min = rect.Margin.Left;
                    max = min + rect.Width;
                }
                else
                {
                    min = rect.Margin.Top;
                    max = min + rect.Height;
                }

                double valMin = Math.Abs(min - max);
                if (valMin < 5) { return; }   // Prevent super-tiny zooms

                axis.Zoom(min, max, AnimatedTimeSpan);
            }
        }

        /// <summary>
        /// Returns a new list of the parent surface's X or Y axes; it is empty when the modifier is
        /// not attached.
        /// </summary>
        private IEnumerable<IAxis> GetAxes()
        {
            var axes = new List<IAxis>();
            if (ParentSurface != null)
            {
                var axeCollection = _axis == Axis.X ? ParentSurface.XAxes : ParentSurface.YAxes;
                axes.AddRange(axeCollection);
            }

            return axes;
        }

        /// <summary>
        /// Gets the cursor to be used when mouse over the ChartModifierMouseArgs
        /// </summary>
        protected virtual Cursor GetUsedCursor()
        {
            // Shows a horizontal resize cursor for X and a vertical one for Y, but only while
            // dragging.
            var cursorForDragState = _axis == Axis.X ? Cursors.SizeWE : Cursors.SizeNS;

            return _isDragging ? cursorForDragState : DefaultCursor;
        }

        /// <summary>
        /// When no cursor is passed, GetUsedCursor decides, so the result follows the current value
        /// of _isDragging.
        /// </summary>
        private void SetAxisCursor(Cursor cursor = null)
        {
            var axes = GetAxes();
            foreach (IAxis axis in axes)
            {
                axis.SetMouseCursor(cursor ?? GetUsedCursor());
            }
        }

        /// <summary>
        /// The rectangles go into the map before SetReticulePosition, which indexes the map. With
        /// start equal to end, each rectangle has zero length along the zoom direction until the
        /// first move.
        /// </summary>
        private void AddReticule()
        {
            var axes = GetAxes();

            // Add a rectangle to each axis' modifier canvas to draw the rubber band
            foreach (IAxis axis in axes)
            {
                _rectMap.Add(axis, new Rectangle()
                {
                    Style = SelectionPolygonStyle
                });
            }

            SetReticulePosition(_dragStart, _dragStart);

            foreach (IAxis axis in axes)
            {
                axis.ModifierAxisCanvas.Children.Add(_rectMap[axis]);
            }
        }

        /// <summary>
        /// When ModifierSurface is null the canvases and the map are left as they are.
        /// </summary>
        private void ClearReticule()
        {
            _isDragging = false;

            // Remove the rectangles from the axis modifier canvases
            // Make sure you check if the ModifierSurface is null, since the modifier can be detached at any time
            if (ModifierSurface != null)
            {
                foreach (IAxis axis in _rectMap.Keys)
                {
                    axis.ModifierAxisCanvas.Children.Remove(_rectMap[axis]);
                }

                _rectMap.Clear();
            }
        }

        /// <summary>
        /// Resets any leftover drag state when the modifier is attached to a surface.
        /// </summary>
        public override void OnAttached()
        {
            base.OnAttached();
            ClearReticule();
        }

        /// <summary>
        /// Override this method to handle detaching of the modifier, including cleanup of resources like RenderableSeries, Visual children 
        /// etc
        /// </summary>
        public override void OnDetached()
        {
            // Removes any rectangles left by a drag that was still in progress when detached.
            base.OnDetached();
            ClearReticule();
        }
    }
}
