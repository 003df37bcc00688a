using System.Runtime.InteropServices;

namespace Geospatial.Vectors.Meshes;

/// <summary>
/// A double value on each side of a face: ValueA on the side of cellA, ValueB on the side of cellB.
/// Laid out as two doubles (A then B), so an interleaved double array can be viewed as FaceAB.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
public struct FaceAB
{
    public double ValueA;
    public double ValueB;

    public FaceAB(double valueA, double valueB)
    {
        ValueA = valueA;
        ValueB = valueB;
    }

    public override string ToString() => $"A={ValueA}, B={ValueB}";
}

/// <summary>
/// Velocity components (U, V) on each side of a face: UA/VA on the side of cellA, UB/VB on the side
/// of cellB. Laid out as four doubles in that order.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
public struct FaceUVAB
{
    public double UA;
    public double VA;
    public double UB;
    public double VB;

    public FaceUVAB(double ua, double va, double ub, double vb)
    {
        UA = ua; VA = va; UB = ub; VB = vb;
    }

    public override string ToString() => $"A=({UA}, {VA}), B=({UB}, {VB})";
}
