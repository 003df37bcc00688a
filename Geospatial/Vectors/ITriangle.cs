/*
 * Defines a triangle by three read-only corners of any point type.
 */
using System.Runtime.CompilerServices;

namespace Geospatial.Vectors
{
    public interface ITriangle<PT> where PT : IPoint
    {
        PT PointA { get; }
        PT PointB { get; }
        PT PointC { get; }
    }
}
