using System;
using System.Numerics;

namespace Geospatial.Transformers;

/// <summary>
/// Scales the point based on where it is away from an origin.
/// Basically if you know Vector math, the transformed points
/// will have their Vector defined by the origin to the point,
/// stretched/compressed/sheared according to a non-uniform
/// scale which is then added back to the origin.
/// </summary>
public class ScaleTransformer : ISpatialTransformer
{
    /// <summary>
    /// The point is shifted so the origin is at zero, each axis is scaled, and the origin is added
    /// back. For example, with origin (10,0), hz 2 and vert 1, the point (13,5) becomes (16,5).
    /// </summary>
    private readonly Vectors.Point _origin;
    private readonly double _vert;
    private readonly double _hz;
    public bool IsReversible => true;

    public ScaleTransformer(Vectors.Point origin, double vert, double hz)
    {
        // _hz scales X and _vert scales Y. Both must be non-zero for ReverseTransform to recover
        // the points, because double division by zero gives infinity or NaN.
        _vert = vert;
        _hz = hz;
        _origin = origin;
    }

    public void Transform(Memory<Vectors.Point> points, Memory<Vectors.Point> transformed)
    {
        var pSpan = points.Span;
        var xSpan = transformed.Span;
        // transformed must be at least as long as points. Each index is read before it is written,
        // so both may be the same memory.
        for (int i = 0; i < pSpan.Length; i++)
        {
            var pt = pSpan[i];
            var vec = pt - _origin;
            var vec2 = new Vectors.Vector(vec.DeltaX * _hz, vec.DeltaY * _vert);
            xSpan[i] = _origin + vec2;
        }
    }

    public void ReverseTransform(Memory<Vectors.Point> points, Memory<Vectors.Point> transformed)
    {
        var pSpan = points.Span;
        var xSpan = transformed.Span;
        for (int i = 0; i < pSpan.Length; i++)
        {
            var pt = pSpan[i];
            var vec = pt - _origin;
            var vec2 = new Vectors.Vector(vec.DeltaX / _hz, vec.DeltaY / _vert);
            xSpan[i] = _origin + vec2;
        }
    }
}
