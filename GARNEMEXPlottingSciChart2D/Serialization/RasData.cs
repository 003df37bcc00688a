using System.Collections.Generic;
using System.Globalization;
using GARNEMEX.Plotting.SciChart2D.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Serialization
{
    /// <summary>
    /// One X-Y column pair of a tab-separated data file: the first line handed in holds the X and Y
    /// names, each later line one point. Points whose X or Y is empty or not a number are skipped.
    /// </summary>
    internal class RasData
    {
        private string _xName;
        private string _yName;
        private bool _hasHeader;
        private readonly List<double> _x = new List<double>();
        private readonly List<double> _y = new List<double>();

        /// <summary>Takes one "x\ty" line.</summary>
        public void AddLine(string line)
        {
            string[] fields = line.Split('\t');
            if (!_hasHeader)
            {
                _xName = fields[0].Trim();
                _yName = fields[1].Trim();
                _hasHeader = true;
                return;
            }

            if (double.TryParse(fields[0], NumberStyles.Float, CultureInfo.InvariantCulture, out double x)
                && double.TryParse(fields[1], NumberStyles.Float, CultureInfo.InvariantCulture, out double y))
            {
                _x.Add(x);
                _y.Add(y);
            }
        }

        /// <summary>The pair as a line named after its Y column, or null when it holds no point.</summary>
        public SciLineData BuildLineData()
        {
            if (_x.Count == 0)
            {
                return null;
            }

            return new NumericLineData(_x.ToArray(), _y.ToArray(), "", _yName, _xName, _yName, PlotType.Line)
            {
                LegendName = _yName
            };
        }
    }
}
