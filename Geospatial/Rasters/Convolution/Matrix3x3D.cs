/*
 * Stores a 3x3 double-precision matrix and supports translation and scaling about a fixed centre,
 * composition by multiplication, inversion through the determinant, and mapping of points.
 * Transform divides by the third coordinate only when it differs from 1, so matrices whose bottom
 * row is 0, 0, 1 map points without division. Equality compares all nine elements exactly, with no
 * tolerance.
 */
using System;
using Geospatial.Vectors;

namespace Geospatial.Rasters.Convolution;

/// <summary>
/// A 3x3 affine transform in double precision, used on column vectors: (x', y', 1) = M * (x, y, 1),
/// so the translation sits in M13 and M23. A * B applies B first, then A.
/// </summary>
public struct Matrix3x3D : IEquatable<Matrix3x3D>
{
    /// <summary>
    /// Row-major: Mrc is row r, column c.
    /// </summary>
    public double M11, M12, M13;
    public double M21, M22, M23;
    public double M31, M32, M33;

    /// <summary>
    /// default(Matrix3x3D) is all zeros, which maps every point onto the origin, so start from this
    /// value instead.
    /// </summary>
    public static readonly Matrix3x3D Identity = new Matrix3x3D(1, 0, 0, 0, 1, 0, 0, 0, 1);

    public Matrix3x3D(double m11, double m12, double m13,
                      double m21, double m22, double m23,
                      double m31, double m32, double m33)
    {
        M11 = m11; M12 = m12; M13 = m13;
        M21 = m21; M22 = m22; M23 = m23;
        M31 = m31; M32 = m32; M33 = m33;
    }

    public static Matrix3x3D Translation(double dx, double dy)
    {
        return new Matrix3x3D(1, 0, dx, 0, 1, dy, 0, 0, 1);
    }

    /// <summary>Scales by (sx, sy) about the point (centerX, centerY), which stays fixed.</summary>
    public static Matrix3x3D Scale(double sx, double sy, double centerX, double centerY)
    {
        // With sx 2 about (1, 1), M13 is 1 - 2 = -1, so x = 1 maps to 2 * 1 - 1 = 1 and the centre
        // stays put.
        return new Matrix3x3D(sx, 0, centerX - sx * centerX, 0, sy, centerY - sy * centerY, 0, 0, 1);
    }

    public double Determinant =>
        M11 * (M22 * M33 - M23 * M32) - M12 * (M21 * M33 - M23 * M31) + M13 * (M21 * M32 - M22 * M31);

    /// <summary>The inverse transform; a singular matrix gives NaN elements.</summary>
    public Matrix3x3D Invert()
    {
        double det = Determinant;
        double inv = 1.0 / det;
        // Each element is a cofactor of the transposed matrix over the determinant. For
        // Translation(2, 3), det is 1 and M13 becomes 0 * 3 - 2 * 1 = -2, which undoes the shift.
        return new Matrix3x3D(
            (M22 * M33 - M23 * M32) * inv, (M13 * M32 - M12 * M33) * inv, (M12 * M23 - M13 * M22) * inv,
            (M23 * M31 - M21 * M33) * inv, (M11 * M33 - M13 * M31) * inv, (M13 * M21 - M11 * M23) * inv,
            (M21 * M32 - M22 * M31) * inv, (M12 * M31 - M11 * M32) * inv, (M11 * M22 - M12 * M21) * inv);
    }

    public Point Transform(Point pt)
    {
        double x = M11 * pt.X + M12 * pt.Y + M13;
        double y = M21 * pt.X + M22 * pt.Y + M23;
        double w = M31 * pt.X + M32 * pt.Y + M33;
        // A zero w gives infinite or NaN coordinates.
        return w == 1.0 ? new Point(x, y) : new Point(x / w, y / w);
    }

    public static Matrix3x3D operator *(Matrix3x3D a, Matrix3x3D b)
    {
        // Row times column: Translation(1, 0) * Scale(2, 2, 0, 0) sends (1, 0) to (2, 0) and then
        // to (3, 0).
        return new Matrix3x3D(
            a.M11 * b.M11 + a.M12 * b.M21 + a.M13 * b.M31,
            a.M11 * b.M12 + a.M12 * b.M22 + a.M13 * b.M32,
            a.M11 * b.M13 + a.M12 * b.M23 + a.M13 * b.M33,
            a.M21 * b.M11 + a.M22 * b.M21 + a.M23 * b.M31,
            a.M21 * b.M12 + a.M22 * b.M22 + a.M23 * b.M32,
            a.M21 * b.M13 + a.M22 * b.M23 + a.M23 * b.M33,
            a.M31 * b.M11 + a.M32 * b.M21 + a.M33 * b.M31,
            a.M31 * b.M12 + a.M32 * b.M22 + a.M33 * b.M32,
            a.M31 * b.M13 + a.M32 * b.M23 + a.M33 * b.M33);
    }

    public bool Equals(Matrix3x3D o) =>
        M11 == o.M11 && M12 == o.M12 && M13 == o.M13 &&
        M21 == o.M21 && M22 == o.M22 && M23 == o.M23 &&
        M31 == o.M31 && M32 == o.M32 && M33 == o.M33;

    public override bool Equals(object obj) => obj is Matrix3x3D m && Equals(m);
    /// <summary>
    /// Only the top two rows are hashed, which still agrees with Equals, since equal matrices share
    /// those rows.
    /// </summary>
    public override int GetHashCode() => HashCode.Combine(M11, M12, M13, M21, M22, M23);
    public static bool operator ==(Matrix3x3D a, Matrix3x3D b) => a.Equals(b);
    public static bool operator !=(Matrix3x3D a, Matrix3x3D b) => !a.Equals(b);
}
