/*
 * Pairs a time series with a point location, and AccumulatedGauge narrows the series type to
 * IAccumulatedTimeSeries.
 */
using Geospatial.Vectors;

namespace Geospatial.PairedData
{
    public class TimeSeriesGauge
    {
        public IDiscreteTimeSeries TimeSeries { get; }
        public Point Location { get; }

        public TimeSeriesGauge(IDiscreteTimeSeries timeSeries, Point loc)
        {
            this.TimeSeries = timeSeries;
            this.Location = loc;
        }
    }

    public class AccumulatedGauge
        : TimeSeriesGauge
    {
        /// <summary>
        /// Hides the base property, and since the constructor sets both, base and derived access
        /// return the same object.
        /// </summary>
        public new IAccumulatedTimeSeries TimeSeries { get; }

        public AccumulatedGauge(IAccumulatedTimeSeries timeSeries, Point loc)
            : base(timeSeries, loc)
        {
            this.TimeSeries = timeSeries;
        }
    }
}
