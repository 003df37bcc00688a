// Plain stand-in for the commercial chart renderer's axes: WPF controls that keep the ranges, titles and formats
// and convert between data values and pixels linearly over their size (no rendering).
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using SciChart.Charting.Model;
using SciChart.Charting.Numerics.CoordinateCalculators;
using SciChart.Charting.Numerics.TickProviders;
using SciChart.Charting.Themes;
using SciChart.Charting.Visuals;
using SciChart.Charting.Visuals.Axes.LabelProviders;
using SciChart.Data.Model;
using SciChart.Drawing.Common;

namespace SciChart.Charting.Visuals.Axes
{
    public enum AxisAlignment { Default, Left, Right, Top, Bottom }

    public interface IAxisDelta<T> where T : IComparable
    {
    }

    public interface IAxis
    {
        string Id { get; set; }
        IRange VisibleRange { get; set; }
        string AxisTitle { get; set; }
        IRange DataRange { get; }
        IRange<double> GrowBy { get; set; }
        bool IsXAxis { get; }
        bool IsHorizontalAxis { get; }
        ILabelProvider LabelProvider { get; set; }
        Canvas ModifierAxisCanvas { get; }
        IComparable GetDataValue(double pixelCoordinate);
        double GetCoordinate(IComparable value);
        IRange GetMaximumRange();
        ICoordinateCalculator<double> GetCurrentCoordinateCalculator();
        void AnimateVisibleRangeTo(IRange range, TimeSpan duration, Action onCompleted = null);
        bool IsPointWithinBounds(Point point);
        void SetMouseCursor(Cursor cursor);
        void Zoom(double fromCoord, double toCoord);
        void Zoom(double fromCoord, double toCoord, TimeSpan duration);
    }

    public class AxisBase : Control, IAxis
    {
        public static readonly DependencyProperty VisibleRangeProperty = DependencyProperty.Register(
            nameof(VisibleRange), typeof(IRange), typeof(AxisBase), new PropertyMetadata(null));

        private ILabelProvider _labelProvider;

        public AxisBase() { VisibleRange = new DoubleRange(0, 10); }

        public string Id { get; set; } = "DefaultAxisId";
        public string AxisTitle { get; set; }
        public bool FlipCoordinates { get; set; }
        public bool DrawMajorBands { get; set; }
        public bool DrawLabels { get; set; } = true;
        public bool DrawMajorTicks { get; set; } = true;
        public bool DrawMinorTicks { get; set; } = true;
        public bool DrawMajorGridLines { get; set; } = true;
        public bool DrawMinorGridLines { get; set; } = true;
        public bool IsLabelCullingEnabled { get; set; } = true;
        public ITickProvider TickProvider { get; set; }

        /// <summary>The label provider set, else one that formats with the axis's text format.</summary>
        public ILabelProvider LabelProvider
        {
            get => _labelProvider ?? new NumericLabelProvider { TextFormatting = TextFormatting };
            set => _labelProvider = value;
        }

        public Thickness AxisTitleOffset { get; set; }
        public AxisAlignment AxisAlignment { get; set; }
        public Brush TickTextBrush { get; set; }
        public IRange<double> GrowBy { get; set; }
        public string TextFormatting { get; set; }
        public string CursorTextFormatting { get; set; }
        public Style TickLabelStyle { get; set; }
        public IRange VisibleRangeLimit { get; set; }
        public IThemeProvider ThemeProvider => ThemeManager.ThemeProvider;
        public SciChartSurface ParentSurface { get; set; }
        public IRenderSurface RenderSurface => ParentSurface?.RenderSurface;
        public Canvas ModifierAxisCanvas { get; } = new Canvas();
        public bool IsXAxis { get; set; } = true;
        public virtual bool IsHorizontalAxis => AxisAlignment is AxisAlignment.Top or AxisAlignment.Bottom
            || (AxisAlignment == AxisAlignment.Default && IsXAxis);

        public IRange VisibleRange
        {
            get => (IRange)GetValue(VisibleRangeProperty);
            set => SetValue(VisibleRangeProperty, value);
        }

        /// <summary>The axis spans the render surface, the area the series are drawn on (the stand-in lays out no axis).</summary>
        private double Length => (IsHorizontalAxis ? RenderSurface?.ActualWidth : RenderSurface?.ActualHeight) ?? 0;

        /// <summary>Linear over the axis length; a vertical axis, or a flipped one, counts from the far end.</summary>
        public virtual ICoordinateCalculator<double> GetCurrentCoordinateCalculator()
        {
            DoubleRange range = (VisibleRange ?? new DoubleRange(0, 10)).AsDoubleRange();
            return new LinearCoordinateCalculator(range.Min, range.Max, Length, IsHorizontalAxis == FlipCoordinates);
        }

        public IComparable GetDataValue(double pixelCoordinate) => GetCurrentCoordinateCalculator().GetDataValue(pixelCoordinate);

        public double GetCoordinate(IComparable value) => GetCurrentCoordinateCalculator().GetCoordinate(ToDouble(value));

        /// <summary>The range the axis would show all its data in; its own limit when it has no data range.</summary>
        public IRange GetMaximumRange()
        {
            IRange range = DataRange ?? VisibleRangeLimit ?? VisibleRange;
            if (range != null && GrowBy != null)
            {
                DoubleRange grow = GrowBy.AsDoubleRange();
                range = ((IRange)range.Clone()).GrowBy(grow.Min, grow.Max);
            }
            return range;
        }

        protected virtual IRange CalculateDataRange() => null;

        /// <summary>The range of the data of the series on this axis, or null when none.</summary>
        public IRange DataRange
        {
            get
            {
                IRange own = CalculateDataRange();
                if (own != null || ParentSurface == null) return own;
                var values = ParentSurface.RenderableSeries
                    .Where(s => s.DataSeries != null && (IsXAxis ? s.XAxisId : s.YAxisId) == Id)
                    .SelectMany(s => (IsXAxis ? s.DataSeries.XValues : s.DataSeries.YValues).Cast<IComparable>())
                    .Select(ToDouble).ToList();
                return values.Count == 0 ? null : new DoubleRange(values.Min(), values.Max());
            }
        }

        /// <summary>
        /// In this stub the range is set at once and onCompleted runs right away, with duration
        /// ignored, unlike SciChart, which animates the visible range to the new range over that
        /// duration.
        /// </summary>
        public void AnimateVisibleRangeTo(IRange range, TimeSpan duration, Action onCompleted = null)
        {
            VisibleRange = range;
            onCompleted?.Invoke();
        }

        /// <summary>
        /// The duration is ignored here and the zoom takes effect at once, unlike SciChart, which
        /// animates the zoom over the given duration.
        /// </summary>
        public void Zoom(double fromCoord, double toCoord, TimeSpan duration) => Zoom(fromCoord, toCoord);

        public bool IsPointWithinBounds(Point point) => point.X >= 0 && point.Y >= 0 && point.X <= ActualWidth && point.Y <= ActualHeight;

        public void SetMouseCursor(Cursor cursor) => Cursor = cursor;

        /// <summary>Shows the data between the two pixel coordinates.</summary>
        public void Zoom(double fromCoord, double toCoord)
        {
            double a = ToDouble(GetDataValue(fromCoord));
            double b = ToDouble(GetDataValue(toCoord));
            VisibleRange = new DoubleRange(Math.Min(a, b), Math.Max(a, b));
        }

        private static double ToDouble(IComparable value) => value is DateTime time ? time.Ticks : Convert.ToDouble(value);
    }

    public class NumericAxis : AxisBase
    {
    }

    public class DefaultTickLabel : ContentControl
    {
    }
}

namespace SciChart.Charting.Model
{
    public class AxisCollection : ObservableCollection<SciChart.Charting.Visuals.Axes.IAxis>
    {
        public SciChart.Charting.Visuals.Axes.IAxis GetAxisById(string id) => this.FirstOrDefault(a => a.Id == id);
    }
}

namespace SciChart.Charting.Numerics.CoordinateCalculators
{
    /// <summary>Turns data values into pixel coordinates of one axis, and back.</summary>
    public interface ICoordinateCalculator<T> where T : IComparable
    {
        double GetCoordinate(double dataValue);
        double GetDataValue(double pixelCoordinate);
    }

    public sealed class LinearCoordinateCalculator : ICoordinateCalculator<double>
    {
        private readonly double _min, _max, _size;
        private readonly bool _fromFarEnd;

        public LinearCoordinateCalculator(double min, double max, double size, bool fromFarEnd)
        {
            _min = min; _max = max; _size = size; _fromFarEnd = fromFarEnd;
        }

        public double GetCoordinate(double dataValue)
        {
            double fraction = (dataValue - _min) / (_max - _min);
            return (_fromFarEnd ? 1 - fraction : fraction) * _size;
        }

        public double GetDataValue(double pixelCoordinate)
        {
            double fraction = pixelCoordinate / _size;
            return _min + (_fromFarEnd ? 1 - fraction : fraction) * (_max - _min);
        }
    }
}

namespace SciChart.Charting.Visuals.Axes.LogarithmicAxis
{
    public interface ILogarithmicAxis
    {
        double LogarithmicBase { get; set; }
    }
}

namespace SciChart.Charting.Visuals.Axes.LabelProviders
{
    public interface ILabelProvider
    {
        string FormatLabel(IComparable dataValue);
    }

    /// <summary>Formats numbers with the axis's text format, or in general form.</summary>
    public class NumericLabelProvider : ILabelProvider
    {
        public string TextFormatting { get; set; }

        public virtual string FormatLabel(IComparable dataValue) =>
            dataValue is IFormattable f && TextFormatting != null ? f.ToString(TextFormatting, null) : dataValue?.ToString();
    }
}

namespace SciChart.Charting.Numerics.TickProviders
{
    using SciChart.Charting.Visuals.Axes;

    public interface ITickProvider
    {
    }

    /// <summary>Works out where an axis puts its ticks; the stand-in draws no axis and gives none.</summary>
    public class NumericTickProvider : ITickProvider
    {
        /// <summary>
        /// Unlike SciChart's NumericTickProvider, which works out major ticks from the range and
        /// delta, this base returns an empty list, so a subclass that calls base gets no ticks to
        /// build on.
        /// </summary>
        protected virtual IList<double> CalculateMajorTicks(IRange<double> tickRange, IAxisDelta<double> tickDelta) => new List<double>();

        protected virtual IList<double> CalculateMinorTicks(IRange<double> tickRange, IAxisDelta<double> tickDelta, IList<double> majorTicks) =>
            CalculateMinorTicks(tickRange, tickDelta);

        protected virtual IList<double> CalculateMinorTicks(IRange<double> tickRange, IAxisDelta<double> tickDelta) => new List<double>();
    }
}
