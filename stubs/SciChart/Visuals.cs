// Plain stand-in for the commercial chart renderer's surface, renderable series, annotations and point markers: WPF
// elements that keep their axes, series and modifiers; nothing is drawn and no mouse input is passed on.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Model;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Visuals.Annotations;
using SciChart.Charting.Visuals.RenderableSeries;
using SciChart.Charting.Visuals.Axes;
using SciChart.Core;
using SciChart.Core.Framework;
using SciChart.Data.Model;
using SciChart.Drawing.Common;
using SciChart.Drawing.HighSpeedRasterizer;

[assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.abtsoftware.co.uk/scichart", "SciChart.Charting.Visuals")]
[assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.abtsoftware.co.uk/scichart", "SciChart.Charting.Visuals.RenderableSeries")]
[assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.abtsoftware.co.uk/scichart", "SciChart.Charting.Model.ChartSeries")]

namespace SciChart.Charting.Visuals
{
    /// <summary>An outer area of the surface that holds axes.</summary>
    public class AxisArea : ItemsControl
    {
    }

    /// <summary>The layer over the chart that modifiers put their shapes on.</summary>
    public class ChartModifierSurface : ContentControl
    {
        private readonly Canvas _canvas = new Canvas();

        public ChartModifierSurface() { Content = _canvas; }

        public UIElementCollection Children => _canvas.Children;
    }

    /// <summary>Names the group of charts stacked vertically whose axes line up (kept only).</summary>
    public static class SciChartGroup
    {
        public static readonly DependencyProperty VerticalChartGroupProperty = DependencyProperty.RegisterAttached(
            "VerticalChartGroup", typeof(string), typeof(SciChartGroup), new PropertyMetadata(null));
    }

    /// <summary>Names the group of charts side by side whose axes line up (kept only).</summary>
    public static class HorizontalGroupHelper
    {
        public static readonly DependencyProperty HorizontalChartGroupProperty = DependencyProperty.RegisterAttached(
            "HorizontalChartGroup", typeof(string), typeof(HorizontalGroupHelper), new PropertyMetadata(null));
    }

    /// <summary>Remembers the visible ranges of the axes before each zoom so that they can be restored.</summary>
    public class ZoomHistoryManager
    {
        private readonly Stack<List<(IAxis Axis, IRange Range)>> _history = new();

        public void Push(IEnumerable<IAxis> axes) =>
            _history.Push(axes.Select(a => (a, (IRange)a.VisibleRange?.Clone())).ToList());

        public bool CanUndo() => _history.Count > 0;

        public void Undo()
        {
            if (!CanUndo()) return;
            foreach (var (axis, range) in _history.Pop())
                axis.VisibleRange = range;
        }
    }

    /// <summary>The chart: its content is the render surface under the modifier surface, on a background that takes the mouse.</summary>
    public class SciChartSurface : ContentControl
    {
        public static readonly DependencyProperty RenderableSeriesProperty = DependencyProperty.Register(
            nameof(RenderableSeries), typeof(ObservableCollection<IRenderableSeries>), typeof(SciChartSurface),
            new PropertyMetadata(null));

        /// <summary>The modifier set on the surface gets the surface as its parent.</summary>
        public static readonly DependencyProperty ChartModifierProperty = DependencyProperty.Register(
            nameof(ChartModifier), typeof(IChartModifier), typeof(SciChartSurface),
            new PropertyMetadata(null, (d, e) => { if (e.NewValue is IChartModifier modifier) modifier.ParentSurface = (SciChartSurface)d; }));

        private readonly Grid _root = new Grid { Background = Brushes.Transparent };
        private IRenderSurface _renderSurface;
        private AxisCollection _xAxes;
        private AxisCollection _yAxes;
        private int _suspendCount;

        public SciChartSurface()
        {
            _root.Children.Add(ModifierSurface);
            Content = _root;
            RenderSurface = new HighSpeedRenderSurface();
            RenderableSeries = new ObservableCollection<IRenderableSeries>();
            XAxes = new AxisCollection();
            YAxes = new AxisCollection();
        }

        public AxisCollection XAxes { get => _xAxes; set => _xAxes = AttachAxes(value, true); }
        public AxisCollection YAxes { get => _yAxes; set => _yAxes = AttachAxes(value, false); }
        public ObservableCollection<AnnotationBase> Annotations { get; set; } = new();
        public AxisArea AxisAreaLeft { get; } = new AxisArea();
        public AxisArea AxisAreaRight { get; } = new AxisArea();
        public AxisArea AxisAreaTop { get; } = new AxisArea();
        public AxisArea AxisAreaBottom { get; } = new AxisArea();
        public ChartModifierSurface ModifierSurface { get; } = new ChartModifierSurface();

        public IRenderSurface RenderSurface
        {
            get => _renderSurface;
            set
            {
                if (_renderSurface is UIElement old) _root.Children.Remove(old);
                _renderSurface = value;
                _root.Children.Insert(0, (UIElement)value);
            }
        }

        public ZoomHistoryManager ZoomHistoryManager { get; set; } = new ZoomHistoryManager();

        public ObservableCollection<IRenderableSeries> RenderableSeries
        {
            get => (ObservableCollection<IRenderableSeries>)GetValue(RenderableSeriesProperty);
            set => SetValue(RenderableSeriesProperty, value);
        }

        public IChartModifier ChartModifier
        {
            get => (IChartModifier)GetValue(ChartModifierProperty);
            set => SetValue(ChartModifierProperty, value);
        }

        /// <summary>An axis added to the collection belongs to this surface, as an X axis or a Y axis.</summary>
        private AxisCollection AttachAxes(AxisCollection axes, bool isXAxis)
        {
            axes.CollectionChanged += (s, e) =>
            {
                foreach (AxisBase axis in e.NewItems?.OfType<AxisBase>() ?? Enumerable.Empty<AxisBase>())
                {
                    axis.ParentSurface = this;
                    axis.IsXAxis = isXAxis;
                }
            };
            return axes;
        }

        public IUpdateSuspender SuspendUpdates()
        {
            // The suspender only counts nesting and invalidates when the last one is disposed.
            // Unlike SciChart, which holds back drawing until then, this stub holds nothing back,
            // since it draws nothing.
            _suspendCount++;
            return new UpdateSuspender(() =>
            {
                if (--_suspendCount == 0) InvalidateElement();
            });
        }

        public void InvalidateElement() => InvalidateVisual();

        /// <summary>Sets every axis to the range that shows all its data.</summary>
        public void ZoomExtents()
        {
            ZoomHistoryManager?.Push(XAxes.Concat(YAxes));
            foreach (IAxis axis in XAxes.Concat(YAxes))
            {
                IRange range = axis.GetMaximumRange();
                if (range != null) axis.VisibleRange = range;
            }
        }

        /// <summary>
        /// The duration is ignored and the zoom happens at once, whereas SciChart animates the
        /// visible ranges over the duration given.
        /// </summary>
        public void AnimateZoomExtents(TimeSpan duration) => ZoomExtents();

        /// <summary>The surface as a bitmap of its size, or of the size given.</summary>
        public BitmapSource ExportToBitmapSource(bool useXamlRenderSurface = false, Size? size = null)
        {
            // The useXamlRenderSurface flag is ignored, unlike SciChart, where it chooses the
            // renderer used for the export. Here the element is rendered by WPF as it stands, at
            // 96 dpi, and a width or height under one pixel is raised to 1.
            Size s = size ?? new Size(ActualWidth, ActualHeight);
            var bitmap = new RenderTargetBitmap(Math.Max(1, (int)s.Width), Math.Max(1, (int)s.Height), 96, 96, PixelFormats.Pbgra32);
            bitmap.Render(this);
            return bitmap;
        }

        /// <summary>Writes the surface to a file as an image, or an XPS document, of the type given.</summary>
        public void ExportToFile(string fileName, ExportType exportType, bool useXamlRenderSurface, Size? size = null)
        {
            if (exportType == ExportType.Xps)
            {
                using var document = new System.Windows.Xps.Packaging.XpsDocument(fileName, System.IO.FileAccess.ReadWrite);
                System.Windows.Xps.Packaging.XpsDocument.CreateXpsDocumentWriter(document).Write(this);
                return;
            }
            BitmapEncoder encoder = exportType switch
            {
                ExportType.Jpeg => new JpegBitmapEncoder(),
                ExportType.Png => new PngBitmapEncoder(),
                _ => new BmpBitmapEncoder(),
            };
            encoder.Frames.Add(BitmapFrame.Create(ExportToBitmapSource(useXamlRenderSurface, size)));
            using var stream = System.IO.File.Create(fileName);
            encoder.Save(stream);
        }
    }
}

namespace SciChart.Charting.Visuals.RenderableSeries
{
    public struct HitTestInfo
    {
        public bool IsHit { get; set; }
        public int DataSeriesIndex { get; set; }
        public int HeatmapXIndex { get; set; }
        public int HeatmapYIndex { get; set; }
        public IComparable XValue { get; set; }
        public IComparable YValue { get; set; }
        public IComparable ZValue { get; set; }
    }

    public interface IHitTestProvider
    {
        HitTestInfo HitTest(Point rawPoint, bool interpolate = false);
        HitTestInfo HitTest(Point rawPoint, double hitTestRadius, bool interpolate = false);
    }

    public interface IRenderableSeries
    {
        object DataContext { get; set; }
        IDataSeries DataSeries { get; set; }
        IHitTestProvider HitTestProvider { get; }
        bool IsSelected { get; set; }
        Style SelectedSeriesStyle { get; set; }
        event EventHandler SelectionChanged;
        IAxis XAxis { get; }
        IAxis YAxis { get; }
        string XAxisId { get; set; }
        string YAxisId { get; set; }
    }

    /// <summary>A series as an element that keeps its data and axes; it is never drawn.</summary>
    public abstract class BaseRenderableSeries : Control, IRenderableSeries, IHitTestProvider
    {
        private bool _isSelected;

        public IDataSeries DataSeries { get; set; }
        public IHitTestProvider HitTestProvider => this;
        public Style SelectedSeriesStyle { get; set; }
        public SciChartSurface ParentSurface { get; set; }
        public IAxis XAxis => ParentSurface?.XAxes.GetAxisById(XAxisId);
        public IAxis YAxis => ParentSurface?.YAxes.GetAxisById(YAxisId);
        public string XAxisId { get; set; } = "DefaultAxisId";
        public string YAxisId { get; set; } = "DefaultAxisId";

        public event EventHandler SelectionChanged;

        public bool IsSelected
        {
            get => _isSelected;
            set
            {
                if (_isSelected == value) return;
                _isSelected = value;
                SelectionChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public HitTestInfo HitTest(Point rawPoint, bool interpolate = false) => HitTest(rawPoint, 0, interpolate);

        /// <summary>The nearest data point within the radius (pixels) of the point, found through the axes.</summary>
        public virtual HitTestInfo HitTest(Point rawPoint, double hitTestRadius, bool interpolate = false)
        {
            // The interpolate argument is ignored, so only stored points can be hit, whereas
            // SciChart can interpolate between points when it is true.
            if (DataSeries == null || XAxis == null || YAxis == null)
                return new HitTestInfo();
            int best = -1;
            double bestDistance = double.MaxValue;
            for (int i = 0; i < DataSeries.Count; i++)
            {
                double dx = XAxis.GetCoordinate((IComparable)DataSeries.XValues[i]) - rawPoint.X;
                double dy = YAxis.GetCoordinate((IComparable)DataSeries.YValues[i]) - rawPoint.Y;
                double distance = Math.Sqrt(dx * dx + dy * dy);
                if (distance < bestDistance) { best = i; bestDistance = distance; }
            }
            if (best < 0 || bestDistance > hitTestRadius)
                return new HitTestInfo();
            return new HitTestInfo
            {
                IsHit = true, DataSeriesIndex = best,
                XValue = (IComparable)DataSeries.XValues[best], YValue = (IComparable)DataSeries.YValues[best],
            };
        }
    }

    public class FastLineRenderableSeries : BaseRenderableSeries
    {
    }

    public class FastBandRenderableSeries : BaseRenderableSeries
    {
        public bool IsDigitalLine { get; set; }
    }

    public class HeatmapColorPalette
    {
        public double Minimum { get; set; }
        public double Maximum { get; set; }
        public ObservableCollection<GradientStop> GradientStops { get; } = new();
    }

    /// <summary>A heat map series; a hit finds the cell under the point through the axes and the cell edges.</summary>
    public abstract class BaseHeatmapRenderableSeries : BaseRenderableSeries
    {
        public string TextFormatting { get; set; }

        public override HitTestInfo HitTest(Point rawPoint, double hitTestRadius, bool interpolate = false)
        {
            if (DataSeries is not Model.DataSeries.Heatmap2DArrayDataSeries.IHeatmapDataSeries heatmap || XAxis == null || YAxis == null)
                return new HitTestInfo();
            int xi = CellIndex(XAxis.GetDataValue(rawPoint.X), heatmap.XValues.Count, heatmap.GetXValue);
            int yi = CellIndex(YAxis.GetDataValue(rawPoint.Y), heatmap.YValues.Count, heatmap.GetYValue);
            if (xi < 0 || yi < 0)
                return new HitTestInfo();
            return new HitTestInfo
            {
                IsHit = true, HeatmapXIndex = xi, HeatmapYIndex = yi,
                XValue = heatmap.GetXValue(xi), YValue = heatmap.GetYValue(yi), ZValue = ((Model.DataSeries.Heatmap2DArrayDataSeries.IHeatmapZValues)heatmap).GetZValue(xi, yi),
            };
        }

        private static int CellIndex(IComparable value, int count, Func<int, IComparable> edge)
        {
            for (int i = 0; i < count; i++)
            {
                IComparable lo = edge(i), hi = edge(i + 1);
                if (Convert.ToDouble(value) >= Convert.ToDouble(lo) && Convert.ToDouble(value) < Convert.ToDouble(hi))
                    return i;
            }
            return -1;
        }
    }

    public class FastUniformHeatmapRenderableSeries : BaseHeatmapRenderableSeries
    {
    }

    public class FastNonUniformHeatmapRenderableSeries : BaseHeatmapRenderableSeries
    {
    }
}

namespace SciChart.Charting.Visuals.Annotations
{
    /// <summary>An annotation as an element that keeps its view model; it is never drawn.</summary>
    public class AnnotationBase : FrameworkElement
    {
    }
}

namespace SciChart.Charting.Visuals.PointMarkers
{
    public interface IPointMarker
    {
        Color Fill { get; set; }
        Color Stroke { get; set; }
        double StrokeThickness { get; set; }
        double Width { get; set; }
        double Height { get; set; }
    }

    /// <summary>A marker drawn at each point of a series through a render context.</summary>
    public abstract class BasePointMarker : ContentControl, IPointMarker
    {
        public Color Fill { get; set; }
        public Color Stroke { get; set; }
        public double StrokeThickness { get; set; } = 1;

        public abstract void Draw(IRenderContext2D context, IEnumerable<Point> centers);
    }
}
