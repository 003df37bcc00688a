/*
 * A 3D displacement with Z. Through the interfaces it reports HasZ true and HasM false, and
 * reading DeltaM throws NotSupportedException. The point constructor gives pB minus pA on each
 * axis.
 */
using System;

namespace Geospatial.Vectors
{
    public struct Vector3D : IVector, IVector3D, IVector4D
    {
        public double DeltaX;
        public double DeltaY;
        public double DeltaZ;

        double IVector.DeltaX
        {
            get { return DeltaX; }
        }

        double IVector.DeltaY
        {
            get { return DeltaY; }
        }

        bool IVector3D.HasZ
        {
            get { return true; }
        }

        double IVector3D.DeltaZ
        {
            get { return DeltaZ; }
        }

        bool IVector4D.HasM
        {
            get { return false; }
        }

        double IVector4D.DeltaM
        {
            get { throw new NotSupportedException(); }
        }

        public Vector3D(double dx, double dy, double dz)
        {
            DeltaX = dx;
            DeltaY = dy;
            DeltaZ = dz;
        }


        /// <summary>
        /// Points from pA to pB on all three axes; no M value takes part.
        /// </summary>
        public Vector3D(Point3D pA, Point3D pB)
        {
            DeltaX = (pB.X - pA.X);
            DeltaY = (pB.Y - pA.Y);
            DeltaZ = (pB.Z - pA.Z);
        }
    }
}
