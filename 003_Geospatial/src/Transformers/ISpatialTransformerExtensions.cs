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
}
