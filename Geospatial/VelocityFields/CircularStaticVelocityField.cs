/*
 * An analytic rotating field around a fixed center. The velocity at a point is at right angles to
 * the radius, with speed equal to the point's distance from the center. GetPosition returns the
 * location after a given time in closed form instead of stepping.
 */
using System;

namespace Geospatial.VelocityFields
{
    using Vectors;

    public class CircularStaticVelocityField : IStaticVelocityField
    {
        public Point Center { get; private set; }

        public CircularStaticVelocityField(Point center)
        {
            Center = center;
        }

        public Vector GetVelocity(Point point)
        {
            Vector fromCenter = Center.To(point);
            float mag = (float)fromCenter.Length;
            // The center returns the zero vector directly, since a zero-length radius has no
            // perpendicular direction.
            if (fromCenter.X == 0 && fromCenter.Y == 0)
                return fromCenter;
            Vector velVector = fromCenter.Perpendicular(true);
            velVector.Normalize();
            return velVector * mag;
        }

        public Point GetPosition(Point start, float time)
        {
            int smoothingCycles = 1;

            double bearing = Math.Atan2(start.Y - Center.Y, start.X - Center.X);
            
            double r = Center.DistanceTo(start);
            double cir = 2 * Math.PI * r;

            //compute velocity
            Vector vel = GetVelocity(start);
            double cl = vel.Length;
            // Speed equals r, so segtime is time/(2π) turns and sg is time mod 2π radians; time π
            // moves a point half a turn at any radius, subtracted from its bearing.
            double segtime = cl * time / cir;

            double sg = (segtime - Math.Truncate(segtime)) * 2 * Math.PI;

            double ans = double.NaN;
            if (smoothingCycles > 0)
            {
                ans = bearing - sg;
            }
            else
            {
                ans = bearing + sg;
            }

            double xx = Center.X + Math.Cos(ans) * r;
            double yy = Center.Y + Math.Sin(ans) * r;

            return new Point((float)xx, (float)yy);
        }

    }
}
