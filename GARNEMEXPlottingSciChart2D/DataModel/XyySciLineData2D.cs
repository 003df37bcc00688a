/*
 * Line data that adds a second series of Y values (Y1) over the same X values, with its own stroke
 * colour, optional fill colour and dash pattern. The main constructor picks the Y1 colours at
 * random or sets both to white, depending on the static LineData.UseRandomColors flag. The X and Y
 * min/max overrides are empty, so no bounds are calculated here.
 */
using System;
using System.Windows.Media;
using System.Xml.Serialization;
using GARNEMEX.Plotting.Core.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    public class XyySciLineData2D<X, Y> : SciLineData2D<X, Y>, IXyySciLineData2D
        where X : IComparable
        where Y : IComparable
    {
        private double[] _strokeDashArrayY1;

        private Color _strokeColorY1;

        private Color? _fillColorY1;

        public Color StrokeColorY1
        {
            get
            {
                return _strokeColorY1;
            }
            set
            {
                _strokeColorY1 = value;
                NotifyPropertyChanged(nameof(StrokeColorY1));
            }
        }

        public Color? FillColorY1
        {
            get
            {
                return _fillColorY1;
            }
            set
            {
                _fillColorY1 = value;
                NotifyPropertyChanged(nameof(FillColorY1));
            }
        }

        public double[] StrokeDashArrayY1
        {
            get
            {
                return _strokeDashArrayY1;
            }
            set
            {
                _strokeDashArrayY1 = value;
                NotifyPropertyChanged(nameof(StrokeDashArrayY1));
            }
        }

        private Y[] _y1Data;

        /// <summary>
        /// Values to declare the Y1 Value of the data
        /// </summary>
        public Y[] Y1Data
        {
            get
            {
                return _y1Data;
            }
            set
            {
                _y1Data = value;
                NotifyPropertyChanged(nameof(Y1Data));
            }
        }
        
        /// <summary>
        /// Recomputed on each read from StrokeDashArrayY1. That setter notifies only under its own
        /// name, so bindings to LineStyleY1 get no change event.
        /// </summary>
        public LineStyle LineStyleY1 => LineStyleDashArrays.ConvertDashArraysToLineStyle(StrokeDashArrayY1);
        
        [Obsolete("This is used for serialization")]
        public XyySciLineData2D():base()
        {
        }
        /// <summary>
        /// Passes PlotType.None to the base class.
        /// </summary>
        public XyySciLineData2D(X[] xArray, Y[] yArray, Y[] y1Data, string chartName,
            string seriesName, string xAxisName, string yAxisName) : base(xArray, yArray, chartName, seriesName, xAxisName, yAxisName, PlotType.None)
        {
            // Stores the caller's array by reference.
            _y1Data = y1Data;
            if (LineData.UseRandomColors)
            {
                StrokeColorY1 = RandomLineColor.NextRandom();
                FillColorY1 = RandomLineColor.NextRandom();
            }
            else
            {
                // Opaque white is used for both stroke and fill.
                Color color = Color.FromRgb(255, 255, 255);
                StrokeColorY1 = color;
                FillColorY1 = color;
            }
        }

        public XyySciLineData2D(XyySciLineData2D<X, Y> lineData) : base(lineData)
        {
            _strokeColorY1 = lineData._strokeColorY1;
            _strokeDashArrayY1 = lineData._strokeDashArrayY1;
            // The copy shares the Y1 array and the dash array with the source, so element edits
            // made through one show in the other.
            _y1Data = lineData._y1Data;
            _fillColorY1 = lineData._fillColorY1;
        }

        public override SciLineData Clone()
        {
            return new XyySciLineData2D<X, Y>(this);
        }

        /// <summary>
        /// These no-op overrides replace the base class's bound updates, leaving the X and Y bounds
        /// at whatever values they already had.
        /// </summary>
        protected override void UpdateXMinMax()
        {
        }

        protected override void UpdateYMinMax()
        {
        }
    }
}
