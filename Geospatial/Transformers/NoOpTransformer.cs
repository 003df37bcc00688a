/*
 * Identity spatial transform: both directions copy the input points unchanged into the output
 * buffer, through one shared instance.
 */
using System;
using Geospatial.Vectors;

namespace Geospatial.Transformers;

public class NoOpTransformer : ISpatialTransformer
{
    public static readonly NoOpTransformer Instance = new();
    public bool IsReversible => true;

    private NoOpTransformer()
    {
    }

    public void ReverseTransform(Memory<Point> points, Memory<Point> transformed)
    {
        // Memory.CopyTo throws if transformed is shorter than points.
        points.CopyTo(transformed);
    }

    public void Transform(Memory<Point> points, Memory<Point> transformed)
    {
        points.CopyTo(transformed);
    }
}
