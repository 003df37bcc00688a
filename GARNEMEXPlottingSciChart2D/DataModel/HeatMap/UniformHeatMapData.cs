/*
 * Heat-map data on a regular grid, described by a start and a step on each axis. Each of the four
 * values has its own change notification.
 */
using System;
namespace GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap
{
    public class UniformHeatMapData<X, Y, Z> : GenericHeatMapData<X, Y, Z> where X : IComparable where Y : IComparable where Z : IComparable
    {
        private X _xStep;
        private X _xStart;
        private Y _yStep;
        private Y _yStart;

        public X XStart
        {
            get
            {
                return _xStart;
            }
            set
            {
                _xStart = value;
                NotifyPropertyChanged(nameof(XStart));
            }
        }
        public X XStep
        {
            get
            {
                return _xStep;
            }
            set
            {
                _xStep = value;
                NotifyPropertyChanged(nameof(XStep));
            }
        }
        public Y YStart
        {
            get
            {
                return _yStart;
            }
            set
            {
                _yStart = value;
                NotifyPropertyChanged(nameof(YStart));
            }
        }
        public Y YStep
        {
            get
            {
                return _yStep;
            }
            set
            {
                _yStep = value;
                NotifyPropertyChanged(nameof(YStep));
            }
        }
        public override bool IsUniform { get; } = true;

        [Obsolete("Used for XML Serialization")]
        protected UniformHeatMapData() : base() { }

        /// <summary>
        /// Writes the fields directly, so construction raises no notifications.
        /// </summary>
        public UniformHeatMapData(string chartName, string seriesName, string xAxisName, string yAxisName, ColorPalette palette, X xStart, X xStep, Y yStart, Y yStep) : base (chartName, seriesName, xAxisName, yAxisName, palette)
        {
            _xStart = xStart;
            _xStep = xStep;
            _yStart = yStart;
            _yStep = yStep;
        }
        /// <summary>
        /// XStep, YStep and XStart are set through their setters and raise notifications. YStart is
        /// written straight to its field and raises none.
        /// </summary>
        protected UniformHeatMapData (UniformHeatMapData<X, Y, Z> lineData) : base (lineData)
        {
            XStep = lineData._xStep;
            YStep = lineData._yStep;
            XStart = lineData._xStart;
            _yStart = lineData._yStart;
        }
    }
}
