/*
 * Holds three 3D corners and answers, for an XY position, whether it falls in the triangle's
 * plan-view footprint and what Z it has there. Containment and interpolation share one weight
 * computation. Contains gets three weights from Triangle.InterpolationWeights using only the
 * corners' X and Y, and ComputeZ blends the corner Z values with those same weights.
 */
using Utility.CoreUtilGeo;

namespace Geospatial.Vectors
{
    public readonly struct Triangle3D
    {
        public readonly Point3D PointA;
        public readonly Point3D PointB;
        public readonly Point3D PointC;

        public Triangle3D(Point3D p0, Point3D p1, Point3D p2)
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
            // Tolerance is fixed at 1e-6 here, so points just outside an edge still get a Z
            // extrapolated from the same weights.
            if (Contains(ptx, pty, out lambda0, out lambda1, out lambda2, 1e-6))
            {
                var z0 = PointA.Z;
                var z1 = PointB.Z;
                var z2 = PointC.Z;
                // For weights 0.5, 0.25, 0.25 and corner Z values 10, 20, 30, this gives 5 + 5 +
                // 7.5 = 17.5.
                Z = z0 * lambda0 + z1 * lambda1 + z2 * lambda2;
                return true;
            }
            else
            {
                // NaN marks a point outside the triangle, so callers must check the return value
                // before using Z.
                Z = double.NaN;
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
            // Each weight must lie in [-tolerance, 1 + tolerance]; corner Z plays no part in the
            // test.
            var lambda0_within = lambda0 >= -tolerance && lambda0 <= 1 + tolerance;
            var lambda1_within = lambda1 >= -tolerance && lambda1 <= 1 + tolerance;
            var lambda2_within = lambda2 >= -tolerance && lambda2 <= 1 + tolerance;
            return lambda0_within && lambda1_within && lambda2_within;
        }
    }
}
