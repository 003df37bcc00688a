/*
 * Carries three corners with X, Y, Z and M, and interpolates between a plan-view position and the
 * two values Z and M. The Compute methods first call Contains, which turns an XY position into
 * three weights via Triangle.InterpolationWeights and checks them against a tolerance. They then
 * blend the corner Z, M or both with those weights. ComputeXY runs the same weight routine the
 * other way, treating each corner's (Z, M) as a 2D coordinate and blending the corners' X and Y.
 * Rasterize hands the corners to Triangle.Rasterize.
 */
using System;
using Utility.CoreUtilGeo;
using Geospatial.Rasters;

namespace Geospatial.Vectors
{
    public struct Triangle4D
    {
        public Point4D PointA;
        public Point4D PointB;
        public Point4D PointC;

        public Triangle4D(Point4D p0, Point4D p1, Point4D p2)
        {
            PointA = p0;
            PointB = p1;
            PointC = p2;
        }

        public bool ComputeZ(Point pt, out double z)
        {
            return ComputeZ(pt.X, pt.Y, out z);
        }

        public bool ComputeZ(double ptx, double pty, out double Z)
        {
            double lambda0;
            double lambda1;
            double lambda2;
            // This is the same containment test as Contains, at a fixed 1e-6 tolerance; outside it
            // Z is NaN rather than an extrapolated value.
            if (Contains(ptx, pty, out lambda0, out lambda1, out lambda2, 1e-6))
            {
                var z0 = PointA.Z;
                var z1 = PointB.Z;
                var z2 = PointC.Z;
                Z = z0 * lambda0 + z1 * lambda1 + z2 * lambda2;
                return true;
            }
            else
            {
                Z = double.NaN;
                return false;
            }

        }

        public bool ComputeM(Point pt, out double m)
        {
            return ComputeM(pt.X, pt.Y, out m);
        }

        public bool ComputeM(double ptx, double pty, out double M)
        {
            double lambda0;
            double lambda1;
            double lambda2;
            if (Contains(ptx, pty, out lambda0, out lambda1, out lambda2, 1e-6))
            {
                var m0 = PointA.M;
                var m1 = PointB.M;
                var m2 = PointC.M;
                // M is blended exactly like Z: weights 0.2, 0.3, 0.5 over M values 0, 100, 200
                // give 0 + 30 + 100 = 130.
                M = m0 * lambda0 + m1 * lambda1 + m2 * lambda2;
                return true;
            }
            else
            {
                M = double.NaN;
                return false;
            }
        }

        public bool ComputeZM(Point pt, out double Z, out double M)
        {
            return ComputeZM(pt.X, pt.Y, out Z, out M);
        }

        public bool ComputeZM(double ptx, double pty, out double Z, out double M)
        {
            double lambda0;
            double lambda1;
            double lambda2;
            // One weight computation serves both outputs, so Z and M always come from the same
            // position and become NaN together on failure.
            if (Contains(ptx, pty, out lambda0, out lambda1, out lambda2, 1e-6))
            {
                var z0 = PointA.Z;
                var z1 = PointB.Z;
                var z2 = PointC.Z;
                var m0 = PointA.M;
                var m1 = PointB.M;
                var m2 = PointC.M;
                Z = z0 * lambda0 + z1 * lambda1 + z2 * lambda2;
                M = m0 * lambda0 + m1 * lambda1 + m2 * lambda2;
                return true;
            }
            else
            {
                Z = double.NaN;
                M = double.NaN;
                return false;
            }
        }

        public bool Contains(Point pt)
        {
            return Contains(pt.X, pt.Y, out _, out _, out _, 1e-6);
        }

        public bool Contains(Point pt, out double lambda0, out double lambda1, out double lambda2)
        {
            return Contains(pt.X, pt.Y, out lambda0, out lambda1, out lambda2, 1e-6);
        }

        /// <summary>
        /// The reverse of ComputeZM: zm gives a (Z, M) pair, and xy the point of the triangle
        /// that interpolates to it. False, with a null point, when the pair lies outside the
        /// triangle's (Z, M) corners by more than tolerance in weight units.
        /// </summary>
        public bool ComputeXY(Point zm, out Point xy, double tolerance = 1e-6)
        {
            // Corner Z and M act as the x and y of the weight computation here, so the weights
            // describe where the pair sits among the three (Z, M) corners.
            Triangle.InterpolationWeights(
                PointA.Z, PointA.M,
                PointB.Z, PointB.M,
                PointC.Z, PointC.M,
                zm.X, zm.Y,
                out double l0, out double l1, out double l2);
            // Only the lower bound of each weight is tested, unlike Contains, which also caps each
            // weight at 1 + tolerance. A NaN in any weight makes the sum NaN and is rejected too.
            if (l0 < -tolerance || l1 < -tolerance || l2 < -tolerance || double.IsNaN(l0 + l1 + l2))
            {
                xy = Point.NullPoint;
                return false;
            }
            // The weights found in (Z, M) space are applied to the corners' X and Y; weights 1, 0,
            // 0 return PointA's X and Y.
            xy = new Point(l0 * PointA.X + l1 * PointB.X + l2 * PointC.X, l0 * PointA.Y + l1 * PointB.Y + l2 * PointC.Y);
            return true;
        }

        public bool Contains(double ptx, double pty, out double lambda0, out double lambda1, out double lambda2, double tolerance = 1e-6)
        {
            Triangle.InterpolationWeights(
                PointA.X, PointA.Y,
                PointB.X, PointB.Y,
                PointC.X, PointC.Y,
                ptx, pty,
                out lambda0,
                out lambda1,
                out lambda2);
            // Corner Z and M have no effect on containment; only X and Y feed the weights.
            var lambda0_within = lambda0 >= -tolerance && lambda0 <= 1 + tolerance;
            var lambda1_within = lambda1 >= -tolerance && lambda1 <= 1 + tolerance;
            var lambda2_within = lambda2 >= -tolerance && lambda2 <= 1 + tolerance;
            return lambda0_within && lambda1_within && lambda2_within;
        }

        /// <summary>
        /// Rasterize triangle
        /// </summary>
        /// <param name="raster"></param>
        /// <param name="fillCellAction">void fillCellAction(int flatCellIndex, double cellMinXExtent, double cellMaxXExtent, double cellMinYExtent, double cellMaxYExtent)</param>
        public void Rasterize(RasterDefinition raster, Action<int, double, double, double, double> fillCellAction)
        {
            // Only the corners are passed on; Triangle.Rasterize decides which cells are chosen
            // and what fillCellAction receives.
            Triangle.Rasterize(raster, PointA, PointB, PointC, fillCellAction);
        }
    }
}
