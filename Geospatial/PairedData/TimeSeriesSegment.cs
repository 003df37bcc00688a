/*
 * Models motion between two samples under constant acceleration and solves for the times at which
 * a given position is reached.
 */
using System;
using Utility;
using Math = Utility.MathHelpers;

namespace Geospatial.PairedData
{
    public struct TimeSeriesSegment
    {
        public TimeSeriesPoint A;
        public TimeSeriesPoint B;

        public TimeSeriesSegment(TimeSeriesPoint aPt, TimeSeriesPoint bPt)
        {
            A = aPt;
            B = bPt;
        }

        public double Acceleration => (B.Velocity - A.Velocity) / (B.Time - A.Time);

        public void TimeAtPosition(double yValue, out double time1, out double time2)
        {
            double accel = this.Acceleration;
            double yValueRelatedToAPoint = yValue - A.Position;
            // Solves 0.5·a·t² + v·t − (y − A.Position) = 0 for t measured from A, then shifts both
            // roots to absolute time.
            Math.Quadratic(0.5 * accel, A.Velocity, -yValueRelatedToAPoint, out time1, out time2);
            time1 += A.Time;
            time2 += A.Time;
        }
    }
}
