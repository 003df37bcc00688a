/*
 * Holds histogram bins as column-plot line data. Each bin's count or height becomes a Y value, and
 * its X value is the centre of the bin, found from the bin width and the start of the first bin.
 * The constructor and every UpdateHistogram overload funnel into ComputeXyData, which replaces
 * both arrays through the inherited XData/YData setters, so min/max bounds and change
 * notifications follow.
 */
using System.Collections.Generic;
using System.Linq;

namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    public class HistogramData2D : NumericLineData
    {
        /// <summary>
        /// The plot type is always Column. The setter ignores its value, so the base constructor's
        /// `PlotType = plotType` and the copy constructor's PlotType copy have no effect on this
        /// class.
        /// </summary>
        public override PlotType PlotType
        {
            get
            {
                return DataModel.PlotType.Column;
            }
            set
            {
                //don't set ever...
            }
        }

        public HistogramData2D() : base()
        {
        }

        /// <summary>
        /// The base is given empty arrays only to satisfy its constructor; ComputeXyData then
        /// replaces them with the real bin data.
        /// </summary>
        public HistogramData2D(double binWidth, double binStart, double[] binValues, string chartName, string seriesName, string xAxisName, string yAxisName) : base(new double[] { }, new double[] { }, chartName, seriesName, xAxisName, yAxisName, DataModel.PlotType.Column)
        {
            ComputeXyData(binWidth, binStart, binValues);
        }

        public HistogramData2D(HistogramData2D data) : base(data)
        {
        }

        private void ComputeXyData(double binWidth, double binStart, double[] binValues)
        {
            List<double> xData = new List<double>();
            // The caller's array is stored as is, not copied, so later writes to it change this
            // series' Y data without going through the setter.
            YData = binValues;
            double halfWidth = 0.5 * binWidth;
            for (int i = 0; i < binValues.Length; i++)
            {
                // Bin i is centred at binStart + i*binWidth + binWidth/2. For example, binStart 10
                // and binWidth 2 give centres 11, 13 and 15 for three bins.
                double xValue = binStart + (binWidth * i) + halfWidth;
                xData.Add(xValue);
            }
            XData = xData.ToArray();
        }

        public void UpdateHistogram(double binWidth, double binStart, double[] binValues)
        {
            ComputeXyData(binWidth, binStart, binValues);
        }

        /// <summary>
        /// The fixed first parameter means at least one bin is always present. A null params array
        /// yields just that single bin.
        /// </summary>
        public void UpdateHistogram(double binWidth, double binStart, double binValue, params double[] binValues)
        {
            List<double> binValueList = new List<double>() { binValue };
            if (binValues != null)
            {
                binValueList.AddRange(binValues);
            }
            ComputeXyData(binWidth, binStart, binValueList.ToArray());
        }

        public void UpdateHistogram(double binWidth, double binStart, IEnumerable<double> binValues)
        {
            ComputeXyData(binWidth, binStart, binValues.ToArray());
        }

        public override SciLineData Clone()
        {
            return new HistogramData2D(this);
        }
    }
}
