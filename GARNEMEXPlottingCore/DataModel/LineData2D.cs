using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Xml.Serialization;

namespace GARNEMEX.Plotting.Core.DataModel
{
    /// <summary>
    /// Provides a base class abstraction of 2-Dimensional Line Data and devines the standard input to create 2D Plotting datasets.
    /// </summary>
    public abstract class LineData2D : LineData, ILineData2D
    {
        #region Fields

        /// <summary>
        /// Backing fields let CopyStyleData assign styles silently and raise a single Refresh
        /// afterwards instead of one notification per property.
        /// </summary>
        private bool _antiAliasing;
        private double[] _strokeDashArray;
        private bool _useDigitalLine;
        private double _symbolSize;
        private double _symbolStrokeThickness;
        private double _strokeThickness;
        private string _xValueTableFormat;
        private string _yValueTableFormat;
        private Color _strokeColor;
        private Color _fillColor;
        private Color _symbolFillColor;
        private Color _symbolStrokeColor;
        private FillPattern _fillPattern;

        private AxisAlignment _yAlignment;
        private AxisAlignment _xAlignment;
        private string _xAxisName;
        private string _yAxisName;
        /// <summary>
        /// Units start as empty strings rather than null, so GetAxisUnit returns "" for a series
        /// whose unit was never set.
        /// </summary>
        private string _xUnit = "";
        private string _yUnit = "";

        private Visibility _xAxisVisibility;
        private Visibility _yAxisVisibility;
        #endregion Fields

        #region Properties

        /// <summary>
        /// X-Axis data as a System.Array type
        /// </summary>
        [XmlIgnore]
        public abstract Array XArray { get; }

        /// <summary>
        /// Y-Axis data as a System.Array type
        /// </summary>
        [XmlIgnore]
        public abstract Array YArray { get; }

        /// <summary>
        /// Used to determine if line data has any assoctited Z Data.
        /// </summary>
        public abstract bool HasZAxis { get; }

        /// <summary>
        /// The .Net type (like System.Type.Double) of the data being used for X-Axis Data
        /// </summary>
        public abstract Type XType { get; }

        /// <summary>
        /// The .Net type (like System.Type.Double) of the data being used for Y-Axis Data
        /// </summary>
        public abstract Type YType { get; }

        /// <summary>
        /// Used by certain chart types to define if edges should use anti-aliasing.
        /// </summary>
        public bool AntiAliasing { get { return _antiAliasing; } set { _antiAliasing = value; NotifyPropertyChanged(nameof(AntiAliasing)); } }

        /// <summary>
        /// States how the x-axis should be placed onto the chart.
        /// Default will have it placed at the bottom of the chart.
        /// </summary>
        public AxisAlignment XAxisAlignment { get { return _xAlignment; } set { _xAlignment = value; NotifyPropertyChanged(nameof(XAxisAlignment)); } }

        /// <summary>
        /// States how the y-axis should be placed onto the chart.
        /// Default will have it placed it on the Left.
        /// </summary>
        public AxisAlignment YAxisAlignment { get { return _yAlignment; } set { _yAlignment = value; NotifyPropertyChanged(nameof(YAxisAlignment)); } }

        /// <summary>
        /// Toggle the visiblity of the x-Axis
        /// </summary>
        public Visibility XAxisVisibility { get { return _xAxisVisibility; } set { _xAxisVisibility = value; NotifyPropertyChanged(nameof(XAxisVisibility)); } }

        /// <summary>
        /// Toggle the visiblity of the y-axis.
        /// </summary>
        public Visibility YAxisVisibility { get { return _yAxisVisibility; } set { _yAxisVisibility = value; NotifyPropertyChanged(nameof(YAxisVisibility)); } }

        /// <summary>
        /// The name of the composite X-Axis in the Plotting host
        /// </summary>
        public string XAxisName { get { return _xAxisName; } set { _xAxisName = value; NotifyPropertyChanged(nameof(XAxisName)); } }

        /// <summary>
        /// The name of the composite Y-Axis in the Plotting host
        /// </summary>
        public string YAxisName { get { return _yAxisName; } set { _yAxisName = value; NotifyPropertyChanged(nameof(YAxisName)); } }

        /// <summary>
        /// The Color value of the stroked outline of the lineSeries
        /// </summary>
        public Color StrokeColor { get { return _strokeColor; } set { _strokeColor = value; NotifyPropertyChanged(nameof(StrokeColor)); } }

        /// <summary>
        /// The thickness of the outline of the line
        /// </summary>
        public double StrokeThickness { get { return _strokeThickness; } set { _strokeThickness = value; NotifyPropertyChanged(nameof(StrokeThickness)); } }

        /// <summary>
        /// Used by certain chart types to draw the Line in a Digital Style, where connection between points is
        /// made with H -> V lines
        /// </summary>
        public bool UseDigitalLine { get { return _useDigitalLine; } set { _useDigitalLine = value; NotifyPropertyChanged(nameof(UseDigitalLine)); } }

        /// <summary>
        /// An array of heights and gaps that define a dashed line pattern to be repeated along the length of the
        /// XY Line
        /// </summary>
        public double[] StrokeDashArray { get { return _strokeDashArray; } set { _strokeDashArray = value; NotifyPropertyChanged(nameof(StrokeDashArray)); } }

        /// <summary>
        /// The FillColor used for the optional XY Line Series Fill
        /// </summary>
        public Color FillColor { get { return _fillColor; } set { _fillColor = value; NotifyPropertyChanged(nameof(FillColor)); } }

        /// <summary>
        /// The pattern used for the Path Fill of the XY Line data series.
        /// </summary>
        public FillPattern FillPattern { get { return _fillPattern; } set { _fillPattern = value; NotifyPropertyChanged(nameof(FillPattern)); } }

        /// <summary>
        /// The Color value of the stroked outline of the symbols
        /// </summary>
        public Color SymbolStrokeColor { get { return _symbolStrokeColor; } set { _symbolStrokeColor = value; NotifyPropertyChanged(nameof(SymbolStrokeColor)); } }

        /// <summary>
        /// The Color value of the fill of the symbol series
        /// </summary>
        public Color SymbolFillColor { get { return _symbolFillColor; } set { _symbolFillColor = value; NotifyPropertyChanged(nameof(SymbolFillColor)); } }

        /// <summary>
        /// Control the size of rendered symbols associated with each XY Point
        /// </summary>
        public double SymbolSize { get { return _symbolSize; } set { _symbolSize = value; NotifyPropertyChanged(nameof(SymbolSize)); } }

        /// <summary>
        /// Control the stroke thickness of the rendered symbols.
        /// </summary>
        public double SymbolStrokeThickness { get { return _symbolStrokeThickness; } set { _symbolStrokeThickness = value; NotifyPropertyChanged(nameof(SymbolStrokeThickness)); } }

        /// <summary>
        /// Used to flip Dataseries values around the X-Axis at display-Time, without having to modify the underlying data
        /// </summary>
        public bool FlipXAxisValues { get; set; }

        /// <summary>
        /// Used to flip Dataseries values around the Y-Axis at display-Time, without having to modify the underlying data
        /// </summary>
        public bool FlipYAxisValues { get; set; }

        /// <summary>
        /// The format string used to show x-Axis values in a table viewing window
        /// </summary>
        public string XValueTableFormat { get { return _xValueTableFormat; } set { _xValueTableFormat = value; NotifyPropertyChanged(nameof(XValueTableFormat)); } }

        /// <summary>
        /// The format string used to show y-Axis values in a table viewing window
        /// </summary>
        public string YValueTableFormat { get { return _yValueTableFormat; } set { _yValueTableFormat = value; NotifyPropertyChanged(nameof(YValueTableFormat)); } }

        /// <summary>
        /// Axis Unit Associated with the XValues.
        /// </summary>
        public string XUnit { get { return _xUnit; } set { _xUnit = value; NotifyPropertyChanged(nameof(XUnit)); } }

        /// <summary>
        /// Axis Unit Associated with the YValues.
        /// </summary>
        public string YUnit { get { return _yUnit; } set { _yUnit = value; NotifyPropertyChanged(nameof(YUnit)); } }

        /// <summary>
        /// A Combination of the Fill Pattern and the Fill Color, in a Brush type for rendering performance
        /// </summary>
        [XmlIgnore]
        public Brush FillBrush => RmaBrushes.CreateBrush(FillColor, FillPattern);

        /// <summary>
        /// A Combination of the Symbol Fill Pattern and the Symbol Fill Color, in a Brush type for rendering performance
        /// </summary>
        [XmlIgnore]
        public Brush SymbolFillBrush => RmaBrushes.CreateBrush(SymbolFillColor, FillPattern.Solid);

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Used for XML Serialization
        /// </summary>
        [Obsolete("Used for XML Serialization")]
        protected LineData2D() { }

        /// <summary>
        /// Creates a new XYLineData Object with the specified chart and series name.
        /// </summary>
        /// <param name="chartName">The name of the chart to be added to.  This will create the chart in the host if it doesn't already exist</param>
        /// <param name="seriesName">The name of the lineSeries being added as a member of the chart.  This will create a new series if the name doesn't already exist</param>
        protected LineData2D(string chartName, string seriesName, string xAxisName, string yAxisName) : base(chartName, seriesName, seriesName)
        {
            // Every assignment below goes through a property setter, so each raises its own change
            // notification during construction.
            XAxisName = xAxisName;
            YAxisName = yAxisName;

            XAxisAlignment = AxisAlignment.Bottom;
            YAxisAlignment = AxisAlignment.Left;
            // Null means a solid line; the dash pattern is only applied when an array is set.
            StrokeDashArray = null;
            StrokeThickness = 1;
            SymbolStrokeThickness = 1;
            FillPattern = FillPattern.Solid;
            FlipXAxisValues = false;
            FlipYAxisValues = false;
            // UseRandomColors is read from the base type; when it is set, each of the three
            // colours takes an independent RGB draw, so stroke, fill and symbol stroke usually
            // differ.
            if (UseRandomColors)
            {
                StrokeColor = RandomLineColor.NextRandom();
                FillColor = RandomLineColor.NextRandom();
                SymbolStrokeColor = RandomLineColor.NextRandom();
                // Alpha 0 makes the symbol fill fully transparent in both branches, so only the
                // symbol outline is drawn until a fill colour is set.
                SymbolFillColor = Color.FromArgb(0, 0, 0, 0);
            }
            else
            {
                // Without random colours every visible colour is opaque white, which matches the
                // whitest plot background, so callers are expected to set colours themselves.
                Color white = Color.FromRgb((byte)255, (byte)255, (byte)255);
                StrokeColor = white;
                FillColor = white;
                SymbolStrokeColor = white;
                SymbolFillColor = Color.FromArgb(0, 0, 0, 0);
            }
        }

        /// <summary>
        /// Copies all related LineData2D Properties needed to generate a 2D line data set(e.g. different chart)
        /// </summary>
        /// <param name="lineData">LineData Object to copy information from</param>
        protected LineData2D(LineData2D lineData) : base(lineData)
        {
            // Shallow copy: StrokeDashArray is assigned by reference, so the copy and the source
            // share the same dash array instance.
            FillColor = lineData.FillColor;
            FlipXAxisValues = lineData.FlipXAxisValues;
            FlipYAxisValues = lineData.FlipYAxisValues;
            StrokeColor = lineData.StrokeColor;
            StrokeDashArray = lineData.StrokeDashArray;
            StrokeThickness = lineData.StrokeThickness;
            FillPattern = lineData.FillPattern;
            SymbolFillColor = lineData.SymbolFillColor;
            SymbolSize = lineData.SymbolSize;
            SymbolStrokeColor = lineData.SymbolStrokeColor;
            SymbolStrokeThickness = lineData.SymbolStrokeThickness;
            UseDigitalLine = lineData.UseDigitalLine;
            XAxisAlignment = lineData.XAxisAlignment;
            XAxisName = lineData.XAxisName;
            XValueTableFormat = lineData.XValueTableFormat;
            YAxisAlignment = lineData.YAxisAlignment;
            YAxisName = lineData.YAxisName;
            YValueTableFormat = lineData.YValueTableFormat;
            XUnit = lineData.XUnit;
            YUnit = lineData.YUnit;
            // Reads the source's backing field directly; XAxisVisibility and YAxisVisibility are
            // not copied and keep their default value.
            AntiAliasing = lineData._antiAliasing;
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// One notification with the refresh key tells listeners to re-read every property instead
        /// of a single one.
        /// </summary>
        public override void Refresh() => NotifyPropertyChanged(REFRESH_EVERTYHING);

        // Axis.X returns X, while any other value returns Y
        public override Type AxisType(Axis axis)
        {
            // Only Axis.Z throws; any other axis value falls through to the Y branch of the
            // conditional below.
            ValidateAxis(axis);

            return axis == Axis.X ? XType : YType;
        }

        public override Array GetArray(Axis axis)
        {
            ValidateAxis(axis);

            return axis == Axis.X ? XArray : YArray;
        }

        public override bool IsFlipped(Axis axis)
        {
            ValidateAxis(axis);

            return axis == Axis.X ? FlipXAxisValues : FlipYAxisValues;
        }

        public override string TableFormat(Axis axis)
        {
            ValidateAxis(axis);

            return axis == Axis.X ? XValueTableFormat : YValueTableFormat;
        }

        public override string AxisName(Axis axis)
        {
            ValidateAxis(axis);

            return axis == Axis.X ? XAxisName : YAxisName;
        }

        public override string GetAxisUnit(Axis axis)
        {
            ValidateAxis(axis);

            return axis == Axis.X ? XUnit : YUnit;
        }

        public override AxisAlignment GetAxisAlignment(Axis axis)
        {
            ValidateAxis(axis);

            return axis == Axis.X ? XAxisAlignment : YAxisAlignment;
        }

        public override Visibility GetAxisVisibility(Axis axis)
        {
            ValidateAxis(axis);

            return axis == Axis.X ? XAxisVisibility : YAxisVisibility;
        }

        // Validates the pased in axis as either x or y
        // Throws an exception if axis isn't either
        // Used by all of the method from ILineData for 2D Line Datasets
        protected override void ValidateAxis(Axis axis)
        {
            // Listing only Z means any future axis value other than X is treated as Y by every
            // accessor above.
            if (axis == Axis.Z)
            {
                throw new NotSupportedException("Z Axis commands are not supported in a 2D XY Line Data set.");
            }
        }

        /// <summary>
        /// Writes backing fields directly so that no per-property notification fires; the single
        /// Refresh at the end is what informs listeners, so it must stay last.
        /// </summary>
        protected void CopyStyleData(ILineData2D lineData)
        {
            _xAlignment = lineData.XAxisAlignment;
            _yAlignment = lineData.YAxisAlignment;
            _yValueTableFormat = lineData.YValueTableFormat;
            _xValueTableFormat = lineData.XValueTableFormat;
            _useDigitalLine = lineData.UseDigitalLine;
            _symbolStrokeThickness = lineData.SymbolStrokeThickness;
            _symbolStrokeColor = lineData.SymbolStrokeColor;
            _symbolSize = lineData.SymbolSize;
            _symbolFillColor = lineData.SymbolFillColor;
            _strokeThickness = lineData.StrokeThickness;
            // The dash array is shared by reference with the source series, not cloned.
            _strokeDashArray = lineData.StrokeDashArray;
            _strokeColor = lineData.StrokeColor;
            _fillColor = lineData.FillColor;
            _fillPattern = lineData.FillPattern;
            // Axis names, units and visibility are not part of the copied style; they stay as they
            // were on this series.
            _antiAliasing = lineData.AntiAliasing;
            FlipYAxisValues = lineData.FlipYAxisValues;
            FlipXAxisValues = lineData.FlipXAxisValues;

            // Without this call listeners would never learn of the style change, because none of
            // the field writes above raise events.
            Refresh();
        }

        #endregion Methods
    }
}
