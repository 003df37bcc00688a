/*
 * Chains point interfaces from 2D to 3D to 4D; each higher level adds one coordinate with a
 * presence flag and a To method returning the matching vector type.
 */
using Utility;
using Geospatial.Rasters;
using Utility.DataStructures;

namespace Geospatial.Vectors
{
    #region Interfaces
    public interface IPoint
    {
        double X { get; set; }
        double Y { get; set; }
        IVector To(IPoint pt);
    }

    public interface IPoint3D : IPoint
    {
        bool HasZ { get; }
        double Z { get; set; }
        IVector3D To(IPoint3D pt);
    }

    public interface IPoint4D : IPoint3D
    {
        bool HasM { get; }
        double M { get; set; }
        IVector4D To(IPoint4D pt);
    }
    #endregion
}
