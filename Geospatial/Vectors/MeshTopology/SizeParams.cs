/*
 * Holds a target size and a stretch rate; the constructor stores bias as stretchRate.
 */
namespace Geospatial.Vectors.MeshTopology;

public struct SizeParams
{
    public double target;
    public double stretchRate;
    public SizeParams(double target, double bias)
    {
        this.target = target;
        this.stretchRate = bias;
    }
}
