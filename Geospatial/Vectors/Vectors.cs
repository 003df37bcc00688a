/*
 * Chains vector interfaces from 2D to 4D, each level adding a delta and a presence flag; these are
 * the return types of the IPoint family's To methods.
 */
namespace Geospatial.Vectors
{
    public interface IVector
    {
        double DeltaX { get; }
        double DeltaY { get; }
    }

    public interface IVector3D : IVector
    {
        bool HasZ { get; }
        double DeltaZ { get; }
    }

    public interface IVector4D : IVector3D
    {
        bool HasM { get; }
        double DeltaM { get; }
    }
}
