/*
 * Holds two plane equations over the same x and y: A·x + B·y + C·z + D = 0 for Z, and E·x + F·y +
 * G·m + H = 0 for M. One value type can therefore interpolate both Z and M across a triangle. The
 * constructor derives the coefficients from three 4D points through the cross product of their
 * edge vectors. Z and M then solve the equations for a given x and y.
 */
using System.Collections.Concurrent;
using Utility;

namespace Geospatial.Vectors
{
    public struct Plane
    {
        public double A, B, C, D;
        public double E, F, G, H;

        /// <summary>
        /// From A·x + B·y + C·z + D = 0 it follows that ∂z/∂x = −A/C; dM_dX is the same for the M
        /// equation.
        /// </summary>
        public double dZ_dX => -A / (double)C;
        public double dM_dX => -E / (double)G;

        public Plane(IPoint4D pt0, IPoint4D pt1, IPoint4D pt2)
        {
            // Starting from zero means a Z or M part whose flag is false on pt0 stays all-zero, so
            // Z or M then return 0.
            A = 0.0;
            B = 0.0;
            C = 0.0;
            D = 0.0;
            E = 0.0;
            F = 0.0;
            G = 0.0;
            H = 0.0;

            var delta01 = pt0.To(pt1);
            var delta02 = pt0.To(pt2);
            SetCoeffientsPtDeltaDelta(pt0, delta01, delta02);
        }

        /// <summary>
        /// The coefficients are the cross product of the two edge vectors. C and G depend only on
        /// the X/Y deltas, so they are equal when both are set. Parts whose flag is false keep their
        /// previous values.
        /// </summary>
        public void SetCoeffientsPtDeltaDelta(IPoint4D pt0, IVector4D delta01, IVector4D delta02)
        {
            if (pt0.HasZ)
            {
                A = delta01.DeltaY * delta02.DeltaZ - delta01.DeltaZ * delta02.DeltaY;
                B = delta01.DeltaZ * delta02.DeltaX - delta01.DeltaX * delta02.DeltaZ;
                C = delta01.DeltaX * delta02.DeltaY - delta01.DeltaY * delta02.DeltaX;
                // D is chosen so that pt0 satisfies the equation, placing the plane through it.
                D = -A * pt0.X - B * pt0.Y - C * pt0.Z;
            }

            if (pt0.HasM)
            {
                E = delta01.DeltaY * delta02.DeltaM - delta01.DeltaM * delta02.DeltaY;
                F = delta01.DeltaM * delta02.DeltaX - delta01.DeltaX * delta02.DeltaM;
                G = delta01.DeltaX * delta02.DeltaY - delta01.DeltaY * delta02.DeltaX;
                H = -E * pt0.X - F * pt0.Y - G * pt0.M;
            }

        }

        /// <summary>
        /// Builds horizontal planes. With C = −1 and D = z, Z(x, y) = (0 − z)/(−1) = z for every x
        /// and y; M likewise returns m.
        /// </summary>
        public void SetForFlatBottom(double z, double m)
        {
            A = 0;
            B = 0;
            C = -1;
            D = z;

            E = 0;
            F = 0;
            G = -1;
            H = m;
        }

        public double Z(double X, double y)
        {
            // C is zero when the three points are collinear in plan; 0 is returned then instead of
            // dividing.
            if (C == 0.0) return 0.0;
            double zMiss = (0.0 - D - A * X - B * y) / (double)C;
            return zMiss;
        }
        public double M(double X, double y)
        {
            if (G == 0.0) return 0.0;
            double mMiss = (0.0 - H - E * X - F * y) / (double)G;
            return mMiss;
        }
        /// <summary>
        /// Compares all eight coefficients exactly, so a scaled copy of the same plane compares
        /// unequal.
        /// </summary>
        public bool Equal(Plane plane)
        {
            if (A != plane.A || B != plane.B || C != plane.C || D != plane.D)
            {
                return false;
            }

            if (E != plane.E || F != plane.F || G != plane.G || H != plane.H)
            {
                return false;
            }

            return true;
        }

    }
}
