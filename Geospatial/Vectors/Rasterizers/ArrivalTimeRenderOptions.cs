/*
 * Holds arrival-time rendering settings: plot tolerance, depth threshold, start time in days, and
 * report time units, which default to hours.
 */
using Utility.Units;
using Geospatial.Rasters;
using Utility.Scaling;

namespace Geospatial.Vectors.Rasterizers
{
    public class ArrivalTimeRenderOptions
    {
        public float MinWsPlotTolerance { get; set; }

        public float DepthThreshold { get; set; }

        public double StartTimeDays { get; set; }

        public Time ReportTimeUnits { get; set; } = Time.Hours;
    }
}
