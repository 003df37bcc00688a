/*
 * Adds typed X and Y arrays to SciLineData. The non-generic XArray/YArray and XType/YType members
 * expose those arrays to callers that do not know the element types. Setting XData or YData stores
 * the array, runs the subclass's min/max hook and raises a change notification. SetValues replaces
 * both arrays with a single Refresh instead.
 */
using System;
using System.Windows.Media;
using System.Xml.Serialization;
using HECPL = GARNEMEX.Plotting.Core;

namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    public abstract class SciLineData2D<X, Y> : SciLineData where X : IComparable where Y : IComparable
    {

        [XmlIgnore]
        private X[] _xData;

        [XmlIgnore]
        private Y[] _yData;

        /// <summary>
        /// Returns the same array instance as XData, so element writes made through XArray change
        /// this series' data directly.
        /// </summary>
        [XmlIgnore]
        public override Array XArray { get { return XData; } }

        [XmlIgnore]
        public override Array YArray { get { return YData; } }

        public virtual X[] XData
        {
            get { return _xData; }
            set
            {
                // The bounds are updated before the notification, so handlers that read MinX or
                // MaxX see values that match the new array.
                _xData = value;
                UpdateXMinMax();
                NotifyPropertyChanged(nameof(XData));
            }
        }

        /// <summary>
        /// MinX and MaxX are derived from XData and are not serialized; the XData setter recomputes
        /// them after deserialization.
        /// </summary>
        [XmlIgnore]
        public X MinX { get; protected set; }

        [XmlIgnore]
        public X MaxX { get; protected set; }

        public virtual Y[] YData
        {
            get { return _yData; }
            set
            {
                _yData = value;
                UpdateYMinMax();
                NotifyPropertyChanged(nameof(YData));
            }
        }

        [XmlIgnore]
        public Y MinY { get; protected set; }

        [XmlIgnore]
        public Y MaxY { get; protected set; }

        [XmlIgnore]
        public override Type XType { get { return typeof(X); } }

        [XmlIgnore]
        public override Type YType { get { return typeof(Y); } }

        [XmlIgnore]
        public override bool HasZAxis { get { return false; } }

        [Obsolete("Used for XML Serialization")]
        public SciLineData2D() : base()
        {
        }

        /// <summary>
        /// The chained constructor already sets the data, names and plot type. This body assigns
        /// XData, YData, SeriesName and PlotType again, which runs the min/max hooks and
        /// notifications a second time.
        /// </summary>
        [Obsolete("Use alternative CTOR")]
        public SciLineData2D(X[] xArray, Y[] yArray,
                             string chartName, string seriesName,
                             Color lineColor, float lineWidth,
                             Color fillColor, bool sorted, HECPL.DataModel.AxisAlignment xAxisAlignment, HECPL.DataModel.AxisAlignment yAxisAlignment, string legendName,
                             bool useDigital, PlotType plotType,
                             SymbolType symbolType, Color symbolColor, float symbolSize,
                             double[] strokeDashArray,
                             string xAxisName, string yAxisName,
                             bool flipXAxisValues, bool flipYAxisValues) : this(xArray, yArray, chartName, seriesName, xAxisName, yAxisName, plotType)
        {
            XData = xArray;
            YData = yArray;
            SeriesName = seriesName;
            StrokeColor = lineColor;
            StrokeThickness = lineWidth;
            FillColor = fillColor;
            Sorted = sorted;
            XAxisAlignment = xAxisAlignment;
            YAxisAlignment = yAxisAlignment;
            LegendName = legendName;
            UseDigitalLine = useDigital;
            PlotType = plotType;
            SymbolType = symbolType;
            SymbolStrokeColor = symbolColor;
            SymbolSize = symbolSize;
            StrokeDashArray = strokeDashArray;
            FlipXAxisValues = flipXAxisValues;
            FlipYAxisValues = flipYAxisValues;
        }

        public SciLineData2D(X[] xArray, Y[] yArray,
                             string chartName, string seriesName,
                             string xAxisName, string yAxisName,
                             PlotType plotType) : base(chartName, seriesName, xAxisName, yAxisName, plotType)
        {
            XData = xArray;
            YData = yArray;
        }

        /// <summary>
        /// Copies each array into a new one of the same length, so element writes on the clone do
        /// not reach the source. Both XData and YData of the source must be non-null, because their
        /// Length is read. The two arrays may differ in length.
        /// </summary>
        public SciLineData2D(SciLineData2D<X, Y> lineData) : base(lineData)
        {
            X[] xArray = new X[lineData.XData.Length];
            Y[] yArray = new Y[lineData.YData.Length];
            Array.Copy(lineData.XData, xArray, lineData.XData.Length);
            Array.Copy(lineData.YData, yArray, lineData.YData.Length);
            XData = xArray;
            YData = yArray;
        }

        /// <summary>
        /// Writes the backing fields directly, so no XData or YData PropertyChanged event is
        /// raised. The bounds are recomputed first, then a single Refresh signals the change.
        /// </summary>
        public void SetValues(X[] xValues, Y[] yValues)
        {
            _xData = xValues;
            _yData = yValues;
            UpdateXMinMax();
            UpdateYMinMax();
            Refresh();
        }

        /// <summary>
        /// A subclass must set MinY and MaxY from the current YData. The YData setter, SetValues
        /// and the constructors that assign data all call this.
        /// </summary>
        protected abstract void UpdateYMinMax();

        protected abstract void UpdateXMinMax();

    }
}
