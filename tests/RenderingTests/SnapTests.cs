/*
 * Tests SnapHelpers.TrySnap against three fixed polylines. Snap sends a cursor point on a 10 by 10
 * map, together with the whole of each chosen line, and checks which of three outcomes it gets
 * back: a single crossing of the given lines, a vertex, or the closest point on a line.
 * FeatureSegmentSubset numbers run from 0 to SegmentCount - 1, and the lookup passed in maps each
 * fid to its polyline.
 */
using Geospatial.Rasters;
using Geospatial.Rendering;
using Geospatial.Rendering.Editing;
using Geospatial.Vectors;

namespace RenderingTests;

public class SnapTests
{
    private static readonly Polyline[] Lines =
    [
        new([new Point(0, 0), new Point(5, 5), new Point(10, 10)]),
        new([new Point(0, 10), new Point(10, 0)]),
        new([new Point(0, 2), new Point(10, 2)]),
    ];

    // A window of 0.1 map units a pixel: vertices within half a map unit are snapped to.
    private static SnapResult Snap(double x, double y, params int[] fids) =>
        SnapHelpers.TrySnap(new HitTestArgs(new Point(x, y), new RasterDefinition(new Extent(0, 10, 0, 10), 0.1)),
            fids.Select(f => new FeatureSegmentSubset(0, Lines[f].SegmentCount - 1) { Fid = f }).ToList(), f => Lines[f]);

    [Fact]
    public void CursorSnapsToTheOneCrossingOfItsLinesElseSlidesOntoTheNearestLine()
    {
        var crossing = Snap(5.3, 5, 0, 1); // at a vertex of line 0, met through both its segments
        Assert.Equal(SnapMode.LineIntersection, crossing.Result);
        Assert.Equal((5, 5), (Math.Round(crossing.SnapPoint.X, 9), Math.Round(crossing.SnapPoint.Y, 9)));
        Assert.Equal([0, 1], crossing.SplitLines.Select(s => s.FID));

        // Point 2,3 is too far from every vertex, so it projects onto y = x at ((2+3)/2, (2+3)/2)
        // = 2.5,2.5.
        var slide = Snap(2, 3, 0);
        Assert.Equal(SnapMode.ToLine, slide.Result);
        Assert.Equal((2.5, 2.5), (Math.Round(slide.SnapPoint.X, 9), Math.Round(slide.SnapPoint.Y, 9)));

        // 5.1,5.3 lies about 0.32 from vertex 5,5, which is within half a unit. SnappedVertices
        // reports index 1, the middle vertex.
        var vertex = Snap(5.1, 5.3, 0);
        Assert.Equal(SnapMode.ToLinePoint, vertex.Result);
        Assert.Equal([1], vertex.SplitLines[0].SnappedVertices);
        Assert.Equal(SnapMode.ToLine, Snap(9.8, 9.9, 0).Result); // a line's end is no vertex to snap to
    }

    [Fact]
    public void SeveralCrossingsAreAmbiguousSoTheCursorSlidesOntoTheNearestLine()
    {
        var snap = Snap(3, 2.2, 0, 1, 2);
        Assert.Equal(SnapMode.ToLine, snap.Result);
        Assert.Equal(2, snap.SplitLines[0].FID);
        Assert.Equal((3, 2), (Math.Round(snap.SnapPoint.X, 9), Math.Round(snap.SnapPoint.Y, 9)));
    }
}
