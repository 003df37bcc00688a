/*
 * Maps index-space points onto a Coons patch bounded by CoonsBase's four polylines. Forward adds
 * the blends between opposite edges and subtracts the bilinear corner blend. Transform writes
 * Forward of each point to the same index, and the reverse mapping is unavailable.
 */
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology;

public class CoonsPatch : CoonsBase, ISpatialTransformer
{
    //  X/Y is in index space
    public bool IsReversible => false;

    public CoonsPatch(Polyline south, Polyline east, Polyline north, Polyline west)
    : base(south, east, north, west)
    { }

    Point CoordToPoint(Polyline p, double coord)
    {
        // Clamping keeps idx a valid segment: on 3 segments, coord 2.5 is the midpoint of segment
        // 2 and coord 3 is segment 2 at fraction 1.
        int idx = Math.Max(0, Math.Min((int)coord, p.Segments.Count - 1));
        double frac = coord - idx;
        return p.Segments[idx].PointAtFraction(frac);
    }

    public Point Forward(Point point)
    {
        double xIdx = point.X;
        // Example: with 5 points on c0, X index 2 gives xFrac 0.5.
        double xFrac = xIdx / (c0.Count - 1);
        double yIdx = point.Y;
        double yFrac = yIdx / (d0.Count - 1);

        Point c0p = CoordToPoint(c0, xIdx);
        Point c1p = CoordToPoint(c1, xIdx);
        Point d0p = CoordToPoint(d0, yIdx);
        Point d1p = CoordToPoint(d1, yIdx);
        Point cornerp = (1 - xFrac) * (1 - yFrac) * c0.FirstPointOnPolyline().Point
            + xFrac * (1 - yFrac) * c0.LastPointOnPolyline().Point
            + (1 - xFrac) * yFrac * c1.FirstPointOnPolyline().Point
            + xFrac * yFrac * c1.LastPointOnPolyline().Point;

        // The corner term removes the corners that the two edge blends count twice.
        return (1 - yFrac) * c0p + yFrac * c1p + (1 - xFrac) * d0p + xFrac * d1p + (-1) * cornerp;
    }

    public void Transform(Memory<Point> points, Memory<Point> transformed)
    {
        Span<Point> pointsSpan = points.Span;
        Span<Point> transSpan = transformed.Span;
        for (int i = 0; i < pointsSpan.Length; i++)
        {
            transSpan[i] = Forward(pointsSpan[i]);
        }
    }

    public void ReverseTransform(Memory<Point> points, Memory<Point> transformed) => throw new NotImplementedException();
}
