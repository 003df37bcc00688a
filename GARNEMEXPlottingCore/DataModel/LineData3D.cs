using System;
using System.Windows;
using System.Xml.Serialization;

namespace GARNEMEX.Plotting.Core.DataModel
{
    /// <summary>
    /// Provides a base class abstraction of 3-Dimensional Line Data and devines the standard input to create 3D Plotting datasets.
    /// </summary>
    public abstract class LineData3D : LineData, ILineData3D
    {
        #region Fields

        private bool _logXAxis;
        private bool _logYAxis;
        private bool _logZAxis;
        private string _xValueTableFormat;
        private string _yValueTableFormat;
        private string _zValueTableFormat;
        /// <summary>
        /// Units start as "" so GetAxisUnit never returns null for an unset unit.
        /// </summary>
        private string _xUnit = "";
        private string _yUnit = "";
        private string _zUnit = "";

        private Visibility _xAxisVisibility;
        private Visibility _yAxisVisibility;
        private Visibility _zAxisVisibility;
        #endregion Fields

        #region Properties

        /// <summary>
        /// The .Net type (like System.Type.Double) of the data being used for X-Axis Data
        /// </summary>
        public abstract Type XType { get; }

        /// <summary>
        /// The .Net type (like System.Type.Double) of the data being used for Y-Axis Data
        /// </summary>
        public abstract Type YType { get; }

        /// <summary>
        /// The .Net type (like System.Type.Double) of the data being used for Z-Axis Data
        /// </summary>
        public abstract Type ZType { get; }

        /// <summary>
        /// The name of the composite X-Axis in the Plotting host
        /// </summary>
        public string XAxisName { get; set; }

        /// <summary>
        /// The name of the composite Y-Axis in the Plotting host
        /// </summary>
        public string YAxisName { get; set; }

        /// <summary>
        /// The name of the composite Z-Axis in the Plotting host
        /// </summary>
        public string ZAxisName { get; set; }

        /// <summary>
        /// Used to flip Dataseries values around the X-Axis at display-Time, without having to modify the underlying data
        /// </summary>
        public bool FlipXAxisValues { get; set; }

        /// <summary>
        /// Used to flip Dataseries values around the Y-Axis at display-Time, without having to modify the underlying data
        /// </summary>
        public bool FlipYAxisValues { get; set; }

        /// <summary>
        /// Used to flip Dataseries values around the Z-Axis at display-Time, without having to modify the underlying data
        /// </summary>
        public bool FlipZAxisValues { get; set; }

        /// <summary>
        /// Toggle the visiblity of the x-Axis
        /// </summary>
        public Visibility XAxisVisibility { get { return _xAxisVisibility; } set { _xAxisVisibility = value; NotifyPropertyChanged(nameof(XAxisVisibility)); } }

        /// <summary>
        /// Toggle the visiblity of the y-axis.
        /// </summary>
        public Visibility YAxisVisibility { get { return _yAxisVisibility; } set { _yAxisVisibility = value; NotifyPropertyChanged(nameof(YAxisVisibility)); } }

        /// <summary>
        /// Toggle the visiblity of the z-axis.
        /// </summary>
        public Visibility ZAxisVisibility { get { return _zAxisVisibility; } set { _zAxisVisibility = value; NotifyPropertyChanged(nameof(ZAxisVisibility)); } }

        /// <summary>
        /// The format string used to show x-Axis values in a table viewing window
        /// </summary>
        public string XValueTableFormat { get { return _xValueTableFormat; } set { _xValueTableFormat = value; NotifyPropertyChanged(nameof(XValueTableFormat)); } }

        /// <summary>
        /// The format string used to show y-Axis values in a table viewing window
        /// </summary>
        public string YValueTableFormat { get { return _yValueTableFormat; } set { _yValueTableFormat = value; NotifyPropertyChanged(nameof(YValueTableFormat)); } }

        /// <summary>
        /// The format string used to show z-Axis values in a table viewing window
        /// </summary>
        public string ZValueTableFormat { get { return _zValueTableFormat; } set { _zValueTableFormat = value; NotifyPropertyChanged(nameof(ZValueTableFormat)); } }

        /// <summary>
        /// States whether to use a Logarithmic Scale on the X-Axis
        /// </summary>
        public bool UseLogXAxis { get { return _logXAxis; } set { _logXAxis = value; NotifyPropertyChanged(nameof(UseLogXAxis)); } }

        /// <summary>
        /// States whether to use a Logarithmic Scale on the Y-Axis
        /// </summary>
        public bool UseLogYAxis { get { return _logYAxis; } set { _logYAxis = value; NotifyPropertyChanged(nameof(UseLogYAxis)); } }

        /// <summary>
        /// States whether to use a Logarithmic Scale on the Z-Axis
        /// </summary>
        public bool UseLogZAxis { get { return _logZAxis; } set { _logZAxis = value; NotifyPropertyChanged(nameof(UseLogZAxis)); } }

        /// <summary>
        /// Axis Unit Associated with the XValues.
        /// </summary>
        public string XUnit { get { return _xUnit; } set { _xUnit = value; NotifyPropertyChanged(nameof(XUnit)); } }

        /// <summary>
        /// Axis Unit Associated with the YValues.
        /// </summary>
        public string YUnit { get { return _yUnit; } set { _yUnit = value; NotifyPropertyChanged(nameof(YUnit)); } }

        /// <summary>
        /// Axis Unit Associated with the ZValues.
        /// </summary>
        public string ZUnit { get { return _zUnit; } set { _zUnit = value; NotifyPropertyChanged(nameof(ZUnit)); } }
        #endregion Properties

        #region Constructors

        /// <summary>
        /// Used for XML Serialization
        /// </summary>
        [Obsolete("Used for XML Serialization")]
        protected LineData3D() { }

        /// <summary>
        /// Creates a new XYZ Line Data Object with the specified 
        /// Chart, Series, and Axis Names
        /// </summary>
        /// <param name="chartName"></param>
        /// <param name="seriesName"></param>
        /// <param name="xAxisName"></param>
        /// <param name="yAxisName"></param>
        /// <param name="zAxisName"></param>
        protected LineData3D(string chartName, string seriesName, string xAxisName, string yAxisName, string zAxisName) : base(chartName, seriesName, seriesName)
        {
            // Axis names have no change notification in 3D data, so a rename after creation does
            // not reach listeners on its own.
            XAxisName = xAxisName;
            YAxisName = yAxisName;
            ZAxisName = zAxisName;
        }


        /// <summary>
        /// Copies all related LineData3D Properties needed to generate a 3D line data set(e.g. different chart)
        /// </summary>
        /// <param name="lineData"></param>
        protected LineData3D(LineData3D lineData) : base(lineData)
        {
            // The backing fields are copied directly, so the copy raises no change notification
            // for log scale, table format or unit.
            _logXAxis = lineData._logXAxis;
            _logYAxis = lineData._logYAxis;
            _logZAxis = lineData._logZAxis;
            _xValueTableFormat = lineData._xValueTableFormat;
            _yValueTableFormat = lineData._yValueTableFormat;
            _zValueTableFormat = lineData._zValueTableFormat;
            _xUnit = lineData._xUnit;
            _yUnit = lineData._yUnit;
            _zUnit = lineData._zUnit;
            
            // Axis visibility is not copied and stays at the default value.
            FlipXAxisValues = lineData.FlipXAxisValues;
            FlipYAxisValues = lineData.FlipYAxisValues;
            FlipZAxisValues = lineData.FlipZAxisValues;
            XAxisName = lineData.XAxisName;
            YAxisName = lineData.YAxisName;
            ZAxisName = lineData.ZAxisName;
        }
        #endregion Constructors

        #region Methods

        // Return the proper axis name of an input axis
        public override string AxisName(Axis axis)
        {
            string name = "";

            // An axis value outside X, Y and Z gives an empty name rather than throwing, because
            // ValidateAxis accepts every axis here.
            switch (axis)
            {
                case Axis.X:
                    name = XAxisName;
                    break;
                case Axis.Y:
                    name = YAxisName;
                    break;
                case Axis.Z:
                    name = ZAxisName;
                    break;
            }

            return name;
        }

        // Return the proper axis type based on an input axis
        public override Type AxisType(Axis axis)
        {
            // An unknown axis value returns null.
            Type type = null;

            switch (axis)
            {
                case Axis.X:
                    type = XType;
                    break;
                case Axis.Y:
                    type = YType;
                    break;
                case Axis.Z:
                    type = ZType;
                    break;
            }

            return type;
        }

        // Not necessary for 3D Data
        // 3D Data Providers implement the needed array in the aabstract classes
        public override Array GetArray(Axis axis) => null;


        /// <summary>
        /// 3D data has no alignment setting, so every axis reports Default.
        /// </summary>
        public override AxisAlignment GetAxisAlignment(Axis axis) => AxisAlignment.Default;

        // Determine if an axis is flipped
        public override bool IsFlipped(Axis axis)
        {
            bool isFlipped = false;

            switch (axis)
            {
                case Axis.X:
                    isFlipped = FlipXAxisValues;
                    break;
                case Axis.Y:
                    isFlipped = FlipYAxisValues;
                    break;
                case Axis.Z:
                    isFlipped = FlipZAxisValues;
                    break;
            }

            return isFlipped;
        }

        // Requests a refresh of all data
        public override void Refresh()
        {
            NotifyPropertyChanged(REFRESH_EVERTYHING);
        }

        // Return the table format of the axis
        public override string TableFormat(Axis axis)
        {
            string format = "";

            switch (axis)
            {
                case Axis.X:
                    format = _xValueTableFormat;
                    break;
                case Axis.Y:
                    format = _yValueTableFormat;
                    break;
                case Axis.Z:
                    format = _zValueTableFormat;
                    break;
            }

            return format;
        }

        // Determine if an Axis is logarhimic
        public bool UseLogAxis(Axis axis)
        {
            // Reads the backing fields, which always match UseLogXAxis, UseLogYAxis and
            // UseLogZAxis because the properties only wrap them.
            bool isLogAxis = false;

            switch (axis)
            {
                case Axis.X:
                    isLogAxis = _logXAxis;
                    break;
                case Axis.Y:
                    isLogAxis = _logYAxis;
                    break;
                case Axis.Z:
                    isLogAxis = _logZAxis;
                    break;
            }

            return isLogAxis;
        } 

        protected override void ValidateAxis(Axis axis)
        {
            // All axis are available in 3D Line Data Sets
            // No need to check axis ever
        }

        // Return the axis unit of any axis value provided
        public override string GetAxisUnit(Axis axis)
        {
            string unit = "";

            switch (axis)
            {
                case Axis.X:
                    unit = XUnit;
                    break;
                case Axis.Y:
                    unit = YUnit;
                    break;
                case Axis.Z:
                    unit = ZUnit;
                    break;
            }

            return unit;
        }

        public override Visibility GetAxisVisibility(Axis axis)
        {
            // Visible is the result for an axis value outside X, Y and Z.
            Visibility visible = Visibility.Visible;

            switch (axis)
            {
                case Axis.X:
                    visible = XAxisVisibility;
                    break;
                case Axis.Y:
                    visible = YAxisVisibility;
                    break;
                case Axis.Z:
                    visible = ZAxisVisibility;
                    break;
            }

            return visible;
        }

        #endregion Methods

    }
}
