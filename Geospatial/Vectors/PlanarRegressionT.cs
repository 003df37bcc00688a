/*
 * Declares an empty generic class constrained to unmanaged IEEE 754 floating-point types.
 */
using System.Numerics;
using Geospatial.Measurements;

namespace Geospatial.Vectors;

public class PlanarRegressionT<T> where T:unmanaged, IBinaryFloatingPointIeee754<T>
{
    public PlanarRegressionT()
    {
        
    }
}
