/*
 * Specialises the generic line data to double X and Y values, adding flags for log and probability
 * axes. It implements the min/max hooks the base setters call whenever XData or YData changes.
 * Clone and CopyStyleData carry the axis flags across, alongside the style the base classes copy.
 */
using GARNEMEX.Plotting.Core.DataModel;
using System;
using System.Linq;
using System.Windows.Media;
using System.Xml.Serialization;
using HECPL = GARNEMEX.Plotting.Core;

namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    public class NumericLineData : SciLineData2D<double, double>
    {
        public double[] CustomProbabilityTicks { get; set; }
        [Obsolete("Used for XML Serialization")]
        public NumericLineData() : base()
        {

        }
        public bool UseLogXAxis { get; set; }
        public bool UseLogYAxis { get; set; }

        public bool UseProbabilityXAxis { get; set; }

        /// <summary>
        /// This constructor sets only the two log flags; UseProbabilityXAxis keeps its default of
        /// false.
        /// </summary>
        [Obsolete("Use alternative CTOR")]
        public NumericLineData(double[] xArray, double[] yArray,
                               string chartName, string seriesName,
                               Color lineColor, float lineWidth,
                               Color fillColor, bool sorted,
                               HECPL.DataModel.AxisAlignment xAxisAlignment, HECPL.DataModel.AxisAlignment yAxisAlignment,
                               string legendName,
                               bool useDigital, PlotType plotType, SymbolType symbolType, Color symbolColor, float symbolSize,
                               double[] strokeDashArray,
                               string xAxisName, string yAxisName, bool useLogXAxis, bool useLogYAxis, bool flipXAxis, bool flipYAxis) :
            base(xArray, yArray, chartName, seriesName, lineColor, lineWidth, fillColor, sorted, xAxisAlignment, yAxisAlignment, legendName, useDigital, plotType, symbolType, symbolColor, symbolSize, strokeDashArray, xAxisName, yAxisName, flipXAxis, flipYAxis)
        {
            UseLogXAxis = useLogXAxis;
            UseLogYAxis = useLogYAxis;
        }

        /// <summary>
        /// The base constructor has already assigned XData and YData, and that ran this class's
        /// UpdateXMinMax and UpdateYMinMax overrides before this body.
        /// </summary>
        public NumericLineData(double[] xArray, double[] yArray,
                       string chartName, string seriesName,
                       string xAxisName, string yAxisName,
                       PlotType plotType) : base(xArray, yArray, chartName, seriesName, xAxisName, yAxisName, plotType)
        {
            UseLogXAxis = false;
            UseLogYAxis = false;
            UseProbabilityXAxis = false;
        }

        public NumericLineData(NumericLineData lineData) : base(lineData)
        {
            UseLogXAxis = lineData.UseLogXAxis;
            UseLogYAxis = lineData.UseLogYAxis;
            UseProbabilityXAxis = lineData.UseProbabilityXAxis;
        }

        /// <summary>
        /// Any axis other than X, Z included, reports the Y log flag.
        /// </summary>
        public bool UseLogAxis(HECPL.Axis axis)
        {
            if (axis == HECPL.Axis.X)
            {
                return UseLogXAxis;
            }
            return UseLogYAxis;
        }

        public override SciLineData Clone()
        {
            return new NumericLineData(this);
        }

        /// <summary>
        /// The axis flags are copied only when the source is also NumericLineData. The base style
        /// copy runs whatever the source type.
        /// </summary>
        public override void CopyStyleData(SciLineData lineData)
        {
            if (lineData is NumericLineData numeric)
            {
                UseLogXAxis = numeric.UseLogXAxis;
                UseLogYAxis = numeric.UseLogYAxis;
                UseProbabilityXAxis = numeric.UseProbabilityXAxis;
            }
            base.CopyStyleData(lineData);
        }

        /// <summary>
        /// Scans the values in a single pass. For {3, -1, 7} it returns (-1, 7). A null or empty
        /// array returns (+Infinity, -Infinity), so the minimum is greater than the maximum.
        /// Math.Min and Math.Max return NaN when either argument is NaN, so one NaN value makes
        /// both results NaN.
        /// </summary>
        private Tuple<double,double> GetMinMax(double[] values)
        {
            double minValue = double.PositiveInfinity;
            double maxValue = double.NegativeInfinity;
            if (values != null)
            {
                foreach (double value in values)
                {
                    minValue = Math.Min(minValue, value);
                    maxValue = Math.Max(maxValue, value);
                }
            }
            return new Tuple<double, double>(minValue, maxValue);
        }
        /// <summary>
        /// Called by the YData setter and by SetValues in the base class, so MinY and MaxY follow
        /// each whole-array replacement.
        /// </summary>
        protected override void UpdateYMinMax()
        {
            var minMax = GetMinMax(YData);
            MinY = minMax.Item1;
            MaxY = minMax.Item2;
        }

        protected override void UpdateXMinMax()
        {
            var minMax = GetMinMax(XData);
            MinX = minMax.Item1;
            MaxX = minMax.Item2;
        }
    }
}
