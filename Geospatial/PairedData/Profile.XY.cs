/*
 * Pairs X and Y coordinate arrays; FromBuffers stores the given arrays by reference, and
 * PointCount is X's length.
 */
namespace Geospatial.PairedData;

public class Profile
{
    public double[] X;
    public double[] Y;

    public int PointCount => X.Length;
    public Profile() { }
    public static Profile FromBuffers(double[] x, double[] y)
    {
        var breakLine = new Profile();
        breakLine.X = x;
        breakLine.Y = y;
        return breakLine;
    }
}
