using System;
using Geospatial.Vectors;

namespace Geospatial.Transformers;

public static class ISpatialTransformerExtensions
{
    /// <summary>
    /// Each single-point call allocates two one-element arrays. Use the Memory overloads for many
    /// points.
    /// </summary>
    public static Point Transform(this ISpatialTransformer xf, Point pt)
    {
        Point[] ptIn = [pt];
        Point[] ptOut = new Point[1];
        xf.Transform(ptIn, ptOut);
        return ptOut[0];
    }

    public static Point ReverseTransform(this ISpatialTransformer xf, Point pt)
    {
        Point[] ptIn = [pt];
        Point[] ptOut = new Point[1];
        xf.ReverseTransform(ptIn, ptOut);
        return ptOut[0];
    }

    /// <summary>
    /// The output array always has the same length as the input.
    /// </summary>
    public static Point[] Transform(this ISpatialTransformer xf, Memory<Point> points)
    {
        Point[] ptOut = new Point[points.Length];
        xf.Transform(points, ptOut);
        return ptOut;
    }

    public static Point[] ReverseTransform(this ISpatialTransformer xf, Memory<Point> points)
    {
        Point[] ptOut = new Point[points.Length];
        xf.ReverseTransform(points, ptOut);
        return ptOut;
    }

    /// <summary>
    /// Transforms an extent by sampling a (divisions + 1) x (divisions + 1) lattice over the whole
    /// extent, not only its perimeter, so a transform whose extremes fall inside the box (a
    /// rotation about an interior point, a projection bending across a pole) is still covered.
    /// Samples that transform to a non-finite point are skipped; with none left the result is
    /// an invalid extent (check IsFinite).
    /// </summary>
    public static Extent TransformExtentRasterized(this ISpatialTransformer xf, Extent ext, int divisions = 16)
    {
        if (divisions < 1) divisions = 1;
        int n = divisions + 1;
        var pts = new Point[n * n];
        for (int r = 0; r < n; r++)
        {
            double y = ext.MinY + (ext.MaxY - ext.MinY) * r / divisions;
            for (int c = 0; c < n; c++)
            {
                double x = ext.MinX + (ext.MaxX - ext.MinX) * c / divisions;
                pts[r * n + c] = new Point(x, y);
            }
        }
        var outPts = new Point[pts.Length];
        xf.Transform(pts, outPts);
        double minX = double.PositiveInfinity, minY = double.PositiveInfinity;
        double maxX = double.NegativeInfinity, maxY = double.NegativeInfinity;
        foreach (var p in outPts)
        {
            if (!double.IsFinite(p.X) || !double.IsFinite(p.Y)) continue;
            if (p.X < minX) minX = p.X;
            if (p.X > maxX) maxX = p.X;
            if (p.Y < minY) minY = p.Y;
            if (p.Y > maxY) maxY = p.Y;
        }
        return new Extent(minX, maxX, minY, maxY);
    }
}
