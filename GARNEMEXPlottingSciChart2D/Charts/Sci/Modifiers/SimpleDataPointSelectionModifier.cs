/*
 * Lets the user pick data points by dragging a box or by clicking, and draws the picked points as
 * circles. Mouse down starts a drag and adds a rectangle to the modifier surface, mouse move
 * resizes it, and mouse up chooses box selection when the pointer moved more than 10 pixels,
 * otherwise a click hit test that falls back to selecting a whole line. Results go to the view
 * model's SelectedPoints as one list per series. A change of that property invalidates the
 * surface, and each render then draws the stored points.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;
using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Numerics.CoordinateCalculators;
using SciChart.Charting.Utility;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.RenderableSeries;
using SciChart.Core.Framework;
using SciChart.Core.Utility.Mouse;
using SciChart.Drawing.Utility;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers
{
    internal class SimpleDataPointSelectionModifier : ChartModifierBase
    {
        /// <summary>
        /// Style applied to the rectangle drawn while dragging; null leaves the Rectangle unstyled.
        /// </summary>
        public static readonly DependencyProperty SelectionPolygonStyleProperty = DependencyProperty.Register(
            nameof(SelectionPolygonStyle), typeof(Style), typeof(SimpleDataPointSelectionModifier), new PropertyMetadata(null));

        private Rectangle _rectangle;

        /// <summary>
        /// True between the mouse down that started a drag and the matching mouse up; move and up
        /// events are ignored outside a drag, and a second drag cannot start during one.
        /// </summary>
        private bool _isDragging;
        private Point _startPoint;
        private Point _endPoint;
        /// <summary>
        /// Null when the parameterless constructor is used; selections are then computed but not
        /// stored, and nothing is drawn.
        /// </summary>
        private readonly Chart2DSelectedPointsViewModel _viewModel;

        public Style SelectionPolygonStyle
        {
            get => (Style)GetValue(SelectionPolygonStyleProperty);
            set => SetValue(SelectionPolygonStyleProperty, value);
        }

        public double SelectedPointSize { get; set; }

        public Color SelectedPointColor { get; set; }
        
        [Obsolete("Used for XML Serialization")]
        public SimpleDataPointSelectionModifier()
        {
        }

        public SimpleDataPointSelectionModifier(Chart2DSelectedPointsViewModel viewModel)
        {
            _viewModel = viewModel;
            // PropertyChangedEventManager holds a weak subscription, so the view model does not
            // keep this modifier alive; the handler filters by property name.
            PropertyChangedEventManager.AddHandler(viewModel, ViewModel_PropertyChanged, string.Empty);
        }

        private void ViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName.Equals(nameof(_viewModel.SelectedPoints)))
            {
                // Forces a redraw so OnParentSurfaceRendered repaints the new selection; does
                // nothing while detached.
                ParentSurface?.InvalidateElement();
            }
        }

        public override void OnAttached()
        {
            base.OnAttached();

            // Removes any rectangle left from a drag that never got its mouse up.
            ClearReticule();
        }

        public override void OnDetached()
        {
            base.OnDetached();

            ClearReticule();
        }

        public override void OnModifierMouseDown(ModifierMouseArgs e)
        {
            if (!IsEnabled || !e.IsMaster)
            {
                return;
            }

            base.OnModifierMouseDown(e);

            // Only one drag at a time, and only for the mouse buttons set in ExecuteOn.
            if (_isDragging || !MatchesExecuteOn(e.MouseButtons, ExecuteOn))
            {
                return;
            }

            // Presses outside the modifier surface's bounds do not start a selection.
            if (!ModifierSurface.GetBoundsRelativeTo(RootGrid).Contains(e.MousePoint))
            {
                return;
            }

            if (e.IsMaster)
            {
                // Capture keeps move and up events coming to this modifier even when the pointer
                // leaves the surface.
                ModifierSurface.CaptureMouse();
            }

            var ptTrans = GetPointRelativeTo(e.MousePoint, ModifierSurface);

            _startPoint = ptTrans;
            // The rectangle starts with zero size at the press point and grows as the mouse moves.
            _rectangle = new Rectangle { Style = SelectionPolygonStyle };
            SetReticulePosition(_rectangle, _startPoint, _startPoint, e.IsMaster);
            ModifierSurface.Children.Add(_rectangle);

            _isDragging = true;
        }

        public override void OnModifierMouseMove(ModifierMouseArgs e)
        {
            if (!_isDragging || !IsEnabled || !e.IsMaster)
            {
                return;
            }

            base.OnModifierMouseMove(e);

            e.Handled = true;

            var ptTrans = GetPointRelativeTo(e.MousePoint, ModifierSurface);
            
            SetReticulePosition(_rectangle, _startPoint, ptTrans, e.IsMaster);
        }

        public override void OnModifierMouseUp(ModifierMouseArgs e)
        {
            if (!_isDragging || !IsEnabled || !e.IsMaster)
            {
                return;
            }

            base.OnModifierMouseUp(e);

            var ptTrans = GetPointRelativeTo(e.MousePoint, ModifierSurface);

            // The clipped corner is kept for the box, while the click distance below uses the
            // unclipped pointer position.
            _endPoint = SetReticulePosition(_rectangle, _startPoint, ptTrans, e.IsMaster);
            
            double distance = PointUtil.Distance(_startPoint, ptTrans);
            // Clears any previous line highlight before either kind of selection.
            DeSelectRenderableSeries();

            // Example: a move of 6 px across and 8 px down is exactly 10 px, which is not more
            // than 10, so it counts as a click.
            if (distance > 10) {
                PerformSelection(_startPoint, _endPoint);
                
            }else {
                PerformSingleSelection(ptTrans);
            }
            e.Handled = true;

            ClearReticule();
            _isDragging = false;

            if (e.IsMaster)
            {
                ModifierSurface.ReleaseMouseCapture();
            }
        }

        /// <summary>
        /// Point hits take priority: a whole line is looked for only when no series has a point
        /// within 5 px of the click. The selected points are set in every case, so a click on empty
        /// space clears the previous selection.
        /// </summary>
        private void PerformSingleSelection(Point ptTrans)
        {
            var dataPoints = AttemptSingleSelection(ptTrans);
            if (IsEmpty(dataPoints)) {
                AttemptLineSelection(ptTrans);
            } else {
                foreach (IRenderableSeries rs in ParentSurface.RenderableSeries) {
                    rs.IsSelected = false;
                }
            }
            SetSelectedPoints(dataPoints);
            ParentSurface.InvalidateElement();       
        }

        private void SetSelectedPoints(Dictionary<IRenderableSeries, List<DataPoint>> dataPoints)
        {
            if (_viewModel != null)
            {
                _viewModel.SelectedPoints = dataPoints;
            }
        }

        private void DeSelectRenderableSeries()
        {
            foreach (IRenderableSeries rs in ParentSurface.RenderableSeries) {
                rs.IsSelected = false;
            }
        }

        /// <summary>
        /// Marks only the first series in collection order whose drawn line passes within 5 px of
        /// the click; missing every line leaves all series unselected.
        /// </summary>
        private void AttemptLineSelection(Point ptTrans)
        {
            foreach (IRenderableSeries rs in ParentSurface.RenderableSeries) {
                if (rs.HitTestProvider.HitTest(ptTrans, 5, true).IsHit)
                {
                    rs.IsSelected = true;
                    return;
                }
            }
        }

        /// <summary>
        /// True when every list is empty, including when the dictionary has no entries.
        /// </summary>
        private bool IsEmpty(Dictionary<IRenderableSeries, List<DataPoint>> dataPoints)
        {
            bool isEmpty = true;
            foreach (List<DataPoint> d in dataPoints.Values) {
                if (d.Count > 0) {
                    isEmpty = false;
                    break;
                }
            }
            return isEmpty;
        }

        /// <summary>
        /// Every series gets an entry, possibly empty, but hit testing stops after the first series
        /// with a hit, so at most one point is returned. The hit test is run without interpolation,
        /// so it reports an actual data point within 5 px along with its index in the data series.
        /// </summary>
        private Dictionary<IRenderableSeries, List<DataPoint>> AttemptSingleSelection(Point ptTrans)
        {
            var dataPoints = new Dictionary<IRenderableSeries, List<DataPoint>>();
            bool found = false;
            foreach (IRenderableSeries rs in ParentSurface.RenderableSeries) {
                var viewModelPoints = new List<DataPoint>();
                dataPoints.Add(rs, viewModelPoints);
                if (rs.DataSeries == null | found)
                {
                    continue;
                }

                rs.XAxis.GetCurrentCoordinateCalculator();
                rs.YAxis.GetCurrentCoordinateCalculator();
                var res = rs.HitTestProvider.HitTest(ptTrans, 5, false);

                if (res.IsHit) {
                    found = true;

                    double x = GetDoubleValueFromAxisValue(res.XValue);
                    double y = GetDoubleValueFromAxisValue(res.YValue);
                    var index = res.DataSeriesIndex;

                    DataPoint dPoint = new DataPoint()
                    {
                        XValue = x,
                        YValue = y,
                        Index = index
                    };
                    viewModelPoints.Add(dPoint);
                }
            }
            return dataPoints;
        }

        private void ClearReticule()
        {
            if (ModifierSurface != null && _rectangle != null)
            {
                ModifierSurface.Children.Remove(_rectangle);
                _rectangle = null;
                _isDragging = false;
            }
        }

        /// <summary>
        /// Clips the moving corner to the surface and builds the Rect from both corners, which
        /// orders them, so dragging left or up still gives a positive width and height; returns the
        /// clipped corner.
        /// </summary>
        private Point SetReticulePosition(Rectangle rectangle, Point startPoint, Point endPoint, bool isMaster)
        {
            endPoint = ClipToBounds(new Rect(0, 0, ModifierSurface.ActualWidth, ModifierSurface.ActualHeight), endPoint);

            Rect rectBounds = new Rect(startPoint, endPoint);
            Canvas.SetLeft(rectangle, rectBounds.X);
            Canvas.SetTop(rectangle, rectBounds.Y);
            rectangle.Width = rectBounds.Width;
            rectangle.Height = rectBounds.Height;

            return endPoint;
        }

        /// <summary>
        /// Example: on a 200 by 250 surface, the point (-5, 300) becomes (0, 250).
        /// </summary>
        private static Point ClipToBounds(Rect rect, Point point)
        {
            double clipRight = rect.Right;

            double clipLeft = rect.Left;
            double clipTop = rect.Top;
            double clipBottom = rect.Bottom;

            point.X = point.X > clipRight ? clipRight : point.X;
            point.X = point.X < clipLeft ? clipLeft : point.X;
            point.Y = point.Y > clipBottom ? clipBottom : point.Y;
            point.Y = point.Y < clipTop ? clipTop : point.Y;

            return point;
        }

        /// <summary>
        /// Each series converts the box corners through its own axes, so series on different axes
        /// each get the region that matches the screen. Every point of every series with data is
        /// tested, and such a series is stored even when none of its points fall inside.
        /// </summary>
        private void PerformSelection(Point startPoint, Point endPoint)
        {
            var dict = new Dictionary<IRenderableSeries, List<DataPoint>>();
            foreach (IRenderableSeries rs in ParentSurface.RenderableSeries)
            {
                IDataSeries dataSeries = rs.DataSeries;

                if (dataSeries == null)
                {
                    continue;
                }
                
                ICoordinateCalculator<double> xCalc = rs.XAxis.GetCurrentCoordinateCalculator();
                ICoordinateCalculator<double> yCalc = rs.YAxis.GetCurrentCoordinateCalculator();

                double x1 = xCalc.GetDataValue(startPoint.X);
                double x2 = xCalc.GetDataValue(endPoint.X);
                double y1 = yCalc.GetDataValue(startPoint.Y);
                double y2 = yCalc.GetDataValue(endPoint.Y);

                // The Rect constructor orders the corners, so the region is valid whichever way
                // the axes run in pixels.
                Rect selectionRegion = new Rect(new Point(x1, y1), new Point(x2, y2));

                var xyDataSeries = dataSeries;

                var viewModelPoints = new List<DataPoint>();

                for (int i = 0; i < xyDataSeries.Count; i++)
                {
                    var x = GetDoubleValueFromAxisValue(xyDataSeries.XValues[i]);
                    var y = GetDoubleValueFromAxisValue(xyDataSeries.YValues[i]);
                    Point point = new Point(x, y);

                    // Contains includes the edges; a point whose value converted to NaN never lies
                    // inside.
                    if (selectionRegion.Contains(point))
                    {
                        DataPoint dPoint = new DataPoint()
                        {
                            Index = i,
                            XValue = point.X,
                            YValue = point.Y
                        };
                        viewModelPoints.Add(dPoint);
                    }
                }
                dict[rs] = viewModelPoints;
            }
            SetSelectedPoints(dict);
            ParentSurface.InvalidateElement();
        }

        /// <summary>
        /// Returns DateTime values as ticks and any other type, including a boxed int or float, as
        /// NaN, so such points can never be matched.
        /// </summary>
        public static double GetDoubleValueFromAxisValue(object obj)
        {
            double value = double.NaN;
            if (obj is double) {
                value = (double)obj;
            }else if (obj is DateTime time) {
                value = time.Ticks;
            }

            return value;
        }

        public override void OnParentSurfaceRendered(SciChart.Charting.Utility.SciChartRenderedMessage e)
        {
            base.OnParentSurfaceRendered(e);

            // Draws from the stored selection on every render, so the circles follow pans and
            // zooms.
            Dictionary<IRenderableSeries, List<DataPoint>> dict = _viewModel?.SelectedPoints;
            if (dict == null)
            {
                return;
            }
            
            double size = this.SelectedPointSize;
            using var selectBrush = e.RenderContext.CreateBrush(this.SelectedPointColor);
            foreach (IRenderableSeries rs in dict.Keys)
            {
                using var selectPen = e.RenderContext.CreatePen(Colors.DarkRed, true, 1.5f);
                // Axes are looked up by the series' axis IDs; a series whose axes are missing is
                // skipped instead of being drawn with the wrong scales.
                var xAxis = ParentSurface.XAxes.GetAxisById(rs.XAxisId);
                var yAxis = ParentSurface.YAxes.GetAxisById(rs.YAxisId);

                if (xAxis == null || yAxis == null)
                {
                    continue;
                }
                
                var xCalc = xAxis.GetCurrentCoordinateCalculator();
                var yCalc = yAxis.GetCurrentCoordinateCalculator();

                foreach (var dataPoint in dict[rs])
                {
                    // Data values are turned back into pixel coordinates with the current
                    // calculators, the reverse of the conversion in PerformSelection.
                    var eP = new Point(xCalc.GetCoordinate(dataPoint.XValue), yCalc.GetCoordinate(dataPoint.YValue));
                    e.RenderContext.DrawEllipse(selectPen, selectBrush, eP, size, size);
                }
            }
        }
    }
}
