/*
 * A single sample of time, position and velocity, used as an endpoint of TimeSeriesSegment.
 */
namespace Geospatial.PairedData
{
    public struct TimeSeriesPoint
    {
        public double Time;
        public double Position;
        public double Velocity;

        public TimeSeriesPoint(double t, double pos, double vel)
        {
            this.Time = t;
            this.Position = pos;
            this.Velocity = vel;
        }
    }
}
