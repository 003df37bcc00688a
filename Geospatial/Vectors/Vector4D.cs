/*
 * A 4D displacement holding Z and a measure M, all reported as present through the vector
 * interfaces. The point constructor subtracts component-wise, M included, giving pB minus pA.
 */
namespace Geospatial.Vectors
{
    public struct Vector4D : IVector, IVector3D, IVector4D
    {
        public double DeltaX;
        public double DeltaY;
        public double DeltaZ;
        public double DeltaM;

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
            get { return true; }
        }

        double IVector4D.DeltaM
        {
            get { return DeltaM; }
        }
        
        public Vector4D(double dx, double dy, double dz, double dm)
        {
            DeltaX = dx;
            DeltaY = dy;
            DeltaZ = dz;
            DeltaM = dm;
        }

        /// <summary>
        /// M is differenced like the spatial axes, so DeltaM is pB.M minus pA.M.
        /// </summary>
        public Vector4D(Point4D pA, Point4D pB)
        {
            DeltaX = (pB.X - pA.X);
            DeltaY = (pB.Y - pA.Y);
            DeltaZ = (pB.Z - pA.Z);
            DeltaM = (pB.M - pA.M);
        }      
    }
}
