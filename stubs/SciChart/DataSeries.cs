// Plain stand-in for the commercial chart renderer's data series: they hold the points they are given.
using System.Collections;
using System.Windows.Media;
using SciChart.Charting.Visuals.RenderableSeries;

namespace SciChart.Charting.Model.DataSeries
{
    public enum DataSeriesType { XY, Xyy, Heatmap }

    public interface IDataSeries
    {
        string SeriesName { get; set; }
        int Count { get; }
        IList XValues { get; }
        IList YValues { get; }
        DataSeriesType DataSeriesType { get; }
    }

    public interface IPointMetadata
    {
        bool IsSelected { get; set; }
    }

    public class XyDataSeries<TX, TY> : IDataSeries where TX : IComparable where TY : IComparable
    {
        private readonly List<TX> _x = new();
        private readonly List<TY> _y = new();

        public string SeriesName { get; set; }
        public bool AcceptsUnsortedData { get; set; }
        public int Count => _x.Count;
        public IList XValues => _x;
        public IList YValues => _y;
        public virtual DataSeriesType DataSeriesType => DataSeriesType.XY;

        /// <summary>
        /// This stub appends X and Y as given, ignoring AcceptsUnsortedData and not checking that
        /// the two counts match. SciChart's series checks that the counts match, and it throws on X
        /// values appended out of order unless AcceptsUnsortedData is true.
        /// </summary>
        public void Append(IEnumerable<TX> x, IEnumerable<TY> y)
        {
            _x.AddRange(x);
            _y.AddRange(y);
        }
    }

    public class XyyDataSeries<TX, TY> : XyDataSeries<TX, TY> where TX : IComparable where TY : IComparable
    {
        private readonly List<TY> _y1 = new();

        public IList Y1Values => _y1;
        public override DataSeriesType DataSeriesType => DataSeriesType.Xyy;

        public void Append(IEnumerable<TX> x, IEnumerable<TY> y, IEnumerable<TY> y1)
        {
            Append(x, y);
            _y1.AddRange(y1);
        }
    }
}

namespace SciChart.Charting.Model.DataSeries.Heatmap2DArrayDataSeries
{
    public interface IHeatmapDataSeries : IDataSeries
    {
        /// <summary>X of the edge of cell column <paramref name="index"/>.</summary>
        IComparable GetXValue(int index);
        IComparable GetYValue(int index);
    }

    /// <summary>A grid of Z values with cell edges given by a mapping from index to X and to Y.</summary>
    internal interface IHeatmapZValues
    {
        IComparable GetZValue(int xIndex, int yIndex);
    }

    public class NonUniformHeatmapDataSeries<TX, TY, TZ> : IHeatmapDataSeries, IHeatmapZValues
        where TX : IComparable where TY : IComparable where TZ : IComparable
    {
        private readonly Func<int, TX> _xMapping;
        private readonly Func<int, TY> _yMapping;

        public NonUniformHeatmapDataSeries(TZ[,] zValues, Func<int, TX> xMapping, Func<int, TY> yMapping)
        {
            ZValues = zValues;
            _xMapping = xMapping;
            _yMapping = yMapping;
        }

        public TZ[,] ZValues { get; }
        public string SeriesName { get; set; }
        public int Count => ZValues.Length;
        public IList XValues => Enumerable.Range(0, ZValues.GetLength(1)).Select(_xMapping).ToList();
        public IList YValues => Enumerable.Range(0, ZValues.GetLength(0)).Select(_yMapping).ToList();
        public DataSeriesType DataSeriesType => DataSeriesType.Heatmap;
        public IComparable GetXValue(int index) => _xMapping(index);
        IComparable IHeatmapZValues.GetZValue(int xIndex, int yIndex) => ZValues[yIndex, xIndex];
        public IComparable GetYValue(int index) => _yMapping(index);
    }

    /// <summary>A grid of Z values with evenly spaced cells: column i starts at xStart + i * xStep.</summary>
    public class UniformHeatmapDataSeries<TX, TY, TZ> : NonUniformHeatmapDataSeries<TX, TY, TZ>
        where TX : IComparable where TY : IComparable where TZ : IComparable
    {
        public UniformHeatmapDataSeries(TZ[,] zValues, TX xStart, TX xStep, TY yStart, TY yStep)
            : base(zValues, i => Step(xStart, xStep, i), i => Step(yStart, yStep, i))
        {
        }

        private static T Step<T>(T start, T step, int index)
        {
            if (start is DateTime time)
                return (T)(object)time.AddTicks(((DateTime)(object)step).Ticks * index);
            return (T)Convert.ChangeType(Convert.ToDouble(start) + Convert.ToDouble(step) * index, typeof(T));
        }
    }
}

namespace SciChart.Charting.Visuals.PaletteProviders
{
    using SciChart.Charting.Model.DataSeries;

    public interface IPaletteProvider
    {
        void OnBeginSeriesDraw(IRenderableSeries rSeries);
    }

    public interface IFillPaletteProvider : IPaletteProvider
    {
        Brush OverrideFillBrush(IRenderableSeries rSeries, int index, IPointMetadata metadata);
    }

    public interface IStrokePaletteProvider : IPaletteProvider
    {
        Color? OverrideStrokeColor(IRenderableSeries rSeries, int index, IPointMetadata metadata);
    }

    public interface IHeatmapPaletteProvider : IPaletteProvider
    {
        Color? OverrideCellColor(IRenderableSeries rSeries, int xIndex, int yIndex, IComparable zValue, Color cellColor, IPointMetadata metadata);
    }

    public interface IPointMarkerPaletteProvider : IPaletteProvider
    {
        PointPaletteInfo? OverridePointMarker(IRenderableSeries rSeries, int index, IPointMetadata metadata);
    }

    public struct PointPaletteInfo
    {
        public Color? Fill { get; set; }
        public Color? Stroke { get; set; }
    }
}
