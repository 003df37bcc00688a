// Plain stand-in for the commercial chart renderer's MVVM layer: view models of series, axes and annotations
// that keep what the project sets on them (no rendering).
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Media;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Numerics.TickProviders;
using SciChart.Charting.Visuals.Annotations;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.Axes.LabelProviders;
using SciChart.Charting.Visuals.PaletteProviders;
using SciChart.Charting.Visuals.PointMarkers;
using SciChart.Charting.Visuals.RenderableSeries;
using SciChart.Data.Model;

namespace SciChart.Charting.Model.ChartSeries
{
    /// <summary>Keeps property values by name and raises PropertyChanged when one changes.</summary>
    public abstract class BindableObject : INotifyPropertyChanged
    {
        private readonly Dictionary<string, object> _values = new();

        public event PropertyChangedEventHandler PropertyChanged;

        protected T Get<T>(T defaultValue = default, [CallerMemberName] string name = null) =>
            _values.TryGetValue(name, out object value) ? (T)value : defaultValue;

        protected void Set<T>(T value, [CallerMemberName] string name = null)
        {
            if (_values.TryGetValue(name, out object old) && Equals(old, value)) return;
            _values[name] = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }

    public interface IRenderableSeriesViewModel : INotifyPropertyChanged
    {
        IDataSeries DataSeries { get; set; }
        bool IsSelected { get; set; }
        Color Stroke { get; set; }
        int StrokeThickness { get; set; }
        string XAxisId { get; set; }
        string YAxisId { get; set; }
    }

    public abstract class BaseRenderableSeriesViewModel : BindableObject, IRenderableSeriesViewModel
    {
        public IDataSeries DataSeries { get => Get<IDataSeries>(); set => Set(value); }
        public bool IsSelected { get => Get<bool>(); set => Set(value); }
        public Color Stroke { get => Get<Color>(); set => Set(value); }
        public int StrokeThickness { get => Get<int>(1); set => Set(value); }
        public string XAxisId { get => Get<string>("DefaultAxisId"); set => Set(value); }
        public string YAxisId { get => Get<string>("DefaultAxisId"); set => Set(value); }
        public bool AntiAliasing { get => Get<bool>(true); set => Set(value); }
        public IPaletteProvider PaletteProvider { get => Get<IPaletteProvider>(); set => Set(value); }
        public IPointMarker PointMarker { get => Get<IPointMarker>(); set => Set(value); }
    }

    public class LineRenderableSeriesViewModel : BaseRenderableSeriesViewModel
    {
        public bool IsDigitalLine { get => Get<bool>(); set => Set(value); }
        public double[] StrokeDashArray { get => Get<double[]>(); set => Set(value); }
    }

    public class MountainRenderableSeriesViewModel : BaseRenderableSeriesViewModel
    {
        public Brush Fill { get => Get<Brush>(); set => Set(value); }
        public bool IsDigitalLine { get => Get<bool>(); set => Set(value); }
    }

    public class XyScatterRenderableSeriesViewModel : BaseRenderableSeriesViewModel
    {
    }

    public class ColumnRenderableSeriesViewModel : BaseRenderableSeriesViewModel
    {
        public Brush Fill { get => Get<Brush>(); set => Set(value); }
        public double[] StrokeDashArray { get => Get<double[]>(); set => Set(value); }
        public double DataPointWidth { get => Get<double>(); set => Set(value); }
        public bool UseUniformWidth { get => Get<bool>(); set => Set(value); }
    }

    public class BandRenderableSeriesViewModel : BaseRenderableSeriesViewModel
    {
        public Color? Fill { get => Get<Color?>(); set => Set(value); }
        public Color? FillY1 { get => Get<Color?>(); set => Set(value); }
        public Color? StrokeY1 { get => Get<Color?>(); set => Set(value); }
        public bool IsDigitalLine { get => Get<bool>(); set => Set(value); }
        public double[] StrokeDashArray { get => Get<double[]>(); set => Set(value); }
        public double[] StrokeDashArrayY1 { get => Get<double[]>(); set => Set(value); }
    }

    public abstract class BaseHeatmapRenderableSeriesViewModel : BaseRenderableSeriesViewModel
    {
        public HeatmapColorPalette ColorMap { get => Get<HeatmapColorPalette>(); set => Set(value); }
        public bool DrawTextInCell { get => Get<bool>(); set => Set(value); }
        public double CellFontSize { get => Get<double>(); set => Set(value); }
        public Color CellTextForeground { get => Get<Color>(); set => Set(value); }
        public string CellTextFormatting { get => Get<string>(); set => Set(value); }
    }

    public class UniformHeatmapRenderableSeriesViewModel : BaseHeatmapRenderableSeriesViewModel
    {
    }

    public class NonUniformHeatmapRenderableSeriesViewModel : BaseHeatmapRenderableSeriesViewModel
    {
    }

    public interface IAxisViewModel : INotifyPropertyChanged
    {
        string Id { get; set; }
        string AxisTitle { get; set; }
        bool DrawMajorGridLines { get; set; }
        bool DrawMinorGridLines { get; set; }
        bool DrawMajorTicks { get; set; }
        bool DrawMinorTicks { get; set; }
    }

    public abstract class AxisBaseViewModel : BindableObject, IAxisViewModel
    {
        public string Id { get => Get<string>("DefaultAxisId"); set => Set(value); }
        public string AxisTitle { get => Get<string>(); set => Set(value); }
        public bool DrawMajorGridLines { get => Get<bool>(true); set => Set(value); }
        public bool DrawMinorGridLines { get => Get<bool>(true); set => Set(value); }
        public bool DrawMajorTicks { get => Get<bool>(true); set => Set(value); }
        public bool DrawMinorTicks { get => Get<bool>(true); set => Set(value); }
        public bool DrawMajorBands { get => Get<bool>(); set => Set(value); }
        public bool DrawLabels { get => Get<bool>(true); set => Set(value); }
        public Visibility Visibility { get => Get<Visibility>(); set => Set(value); }
        public AxisAlignment AxisAlignment { get => Get<AxisAlignment>(); set => Set(value); }
        public bool FlipCoordinates { get => Get<bool>(); set => Set(value); }
        public IRange<double> GrowBy { get => Get<IRange<double>>(); set => Set(value); }
        public string TextFormatting { get => Get<string>(); set => Set(value); }
        public string CursorTextFormatting { get => Get<string>(); set => Set(value); }
        public bool AutoTicks { get => Get<bool>(true); set => Set(value); }
        public ITickProvider TickProvider { get => Get<ITickProvider>(); set => Set(value); }
        public ILabelProvider LabelProvider { get => Get<ILabelProvider>(); set => Set(value); }
        public Brush TickTextBrush { get => Get<Brush>(); set => Set(value); }
        public Thickness AxisTitleOffset { get => Get<Thickness>(); set => Set(value); }

        /// <summary>The axis control this view model is shown by.</summary>
        public virtual Type ViewType => typeof(NumericAxis);
    }

    public class NumericAxisViewModel : AxisBaseViewModel
    {
        public double MajorDelta { get => Get<double>(); set => Set(value); }
        public double MinorDelta { get => Get<double>(); set => Set(value); }
    }

    /// <summary>
    /// Adds nothing to NumericAxisViewModel and inherits NumericAxis as its ViewType, whereas in
    /// SciChart this view model is shown by a LogarithmicNumericAxis.
    /// </summary>
    public class LogarithmicNumericAxisViewModel : NumericAxisViewModel
    {
    }

    /// <summary>
    /// Does not override ViewType, so a date-time axis view model reports NumericAxis in this stub;
    /// in SciChart it is shown by a DateTimeAxis.
    /// </summary>
    public class DateTimeAxisViewModel : AxisBaseViewModel
    {
    }

    public interface IAnnotationViewModel : INotifyPropertyChanged
    {
        IComparable X1 { get; set; }
        IComparable X2 { get; set; }
        IComparable Y1 { get; set; }
        IComparable Y2 { get; set; }
        string XAxisId { get; set; }
        string YAxisId { get; set; }
        AnnotationCoordinateMode CoordinateMode { get; set; }
    }

    public abstract class BaseAnnotationViewModel : BindableObject, IAnnotationViewModel
    {
        public IComparable X1 { get => Get<IComparable>(); set => Set(value); }
        public IComparable X2 { get => Get<IComparable>(); set => Set(value); }
        public IComparable Y1 { get => Get<IComparable>(); set => Set(value); }
        public IComparable Y2 { get => Get<IComparable>(); set => Set(value); }
        public string XAxisId { get => Get<string>("DefaultAxisId"); set => Set(value); }
        public string YAxisId { get => Get<string>("DefaultAxisId"); set => Set(value); }
        public AnnotationCoordinateMode CoordinateMode { get => Get<AnnotationCoordinateMode>(); set => Set(value); }
    }

    public class BoxAnnotationViewModel : BaseAnnotationViewModel
    {
        public Brush Background { get => Get<Brush>(); set => Set(value); }
        public Brush Foreground { get => Get<Brush>(); set => Set(value); }
        public Brush BorderBrush { get => Get<Brush>(); set => Set(value); }
        public Thickness BorderThickness { get => Get<Thickness>(); set => Set(value); }
        public CornerRadius CornerRadius { get => Get<CornerRadius>(); set => Set(value); }
        public Thickness Margin { get => Get<Thickness>(); set => Set(value); }
    }

    public class TextAnnotationViewModel : BaseAnnotationViewModel
    {
        public string Text { get => Get<string>(); set => Set(value); }
        public double FontSize { get => Get<double>(); set => Set(value); }
        public FontFamily FontFamily { get => Get<FontFamily>(); set => Set(value); }
        public FontWeight FontWeight { get => Get<FontWeight>(); set => Set(value); }
        public Brush Background { get => Get<Brush>(); set => Set(value); }
        public CornerRadius CornerRadius { get => Get<CornerRadius>(); set => Set(value); }
        public TextAlignment TextAlignment { get => Get<TextAlignment>(); set => Set(value); }
        public Stretch TextStretch { get => Get<Stretch>(); set => Set(value); }
        public HorizontalAnchorPoint HorizontalAnchorPoint { get => Get<HorizontalAnchorPoint>(); set => Set(value); }
        public VerticalAnchorPoint VerticalAnchorPoint { get => Get<VerticalAnchorPoint>(); set => Set(value); }
    }

    public abstract class LineAnnotationWithLabelsBaseViewModel : BaseAnnotationViewModel
    {
        public Color? Stroke { get => Get<Color?>(); set => Set(value); }
        public double StrokeThickness { get => Get<double>(1); set => Set(value); }
        public DoubleCollection StrokeDashArray { get => Get<DoubleCollection>(); set => Set(value); }
        public bool ShowLabel { get => Get<bool>(); set => Set(value); }
        public object LabelValue { get => Get<object>(); set => Set(value); }
        public LabelPlacement LabelPlacement { get => Get<LabelPlacement>(); set => Set(value); }
    }

    public class HorizontalLineAnnotationViewModel : LineAnnotationWithLabelsBaseViewModel
    {
    }

    public class VerticalLineAnnotationViewModel : LineAnnotationWithLabelsBaseViewModel
    {
    }
}

namespace SciChart.Charting.Visuals.Annotations
{
    public enum AnnotationCoordinateMode { Absolute, Relative, RelativeX, RelativeY }

    public enum HorizontalAnchorPoint { Left, Center, Right }

    public enum VerticalAnchorPoint { Top, Center, Bottom }

    public enum LabelPlacement { Auto, Axis, Left, Top, Right, Bottom, TopLeft, TopRight, BottomLeft, BottomRight }
}
