/*
 * Tests topology editing on small hand-built topologies: splitting an arc at a cursor and undoing
 * it, refusing splits at arc ends, hit testing nodes, arc segments and control points, checking
 * node moves, and completing regions after a split. Split first hit-tests the arcs around the
 * query point and passes those hits to SplitArc. The node and split results that SplitArc returns
 * are then handed to UnsplitArcs to restore the topology, which the tests check by comparing arc
 * coordinates as strings.
 */
using Geospatial.Rasters;
using Geospatial.Rendering;
using Geospatial.Rendering.Editing;
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;

namespace RenderingTests;

// SplitArcOperation applies through SplitArc and undoes through UnsplitArcs; the operation itself
// needs a TopologyEditLayer, whose render layer holds WPF colours.
public class TopologyEditTests
{
    /// <summary>
    /// Node 0 sits at 0,0 and node 1 at 10,0, with interior vertices at 4,0 and 6,0. That gives
    /// three segments, and segment 1 spans 4..6.
    /// </summary>
    private static Topology OneArc()
    {
        var t = new Topology();
        t.AddNode(new Point(0, 0), out int a);
        t.AddNode(new Point(10, 0), out int b);
        t.AddArc(a, b, [new(4, 0), new(6, 0)]);
        return t;
    }

    // A window of 0.1 map units a pixel.
    private static HitTestArgs At(double x, double y) => new(new Point(x, y), new RasterDefinition(new Extent(0, 10, -5, 5), 0.1));

    /// <summary>
    /// Writes each arc in index order as space-separated x,y pairs with at most two decimals, so an
    /// entire topology compares as a string array.
    /// </summary>
    private static string[] Lines(Topology t) =>
        Enumerable.Range(0, t.Arcs.Count).Select(i => string.Join(" ", ((IEnumerable<Point>)t.GetArcPolyline(i)).Select(p => $"{p.X:0.##},{p.Y:0.##}"))).ToArray();

    private static bool Split(Topology t, HitTestArgs at, out int node, out Utility.DataStructures.CompactList<SplitArcOperation.SplitArcResult> splits)
    {
        t.HitTestArcs(at.QueryPoint, 0.3, 0.3, out _, out var hits, 5);
        return SplitArcOperation.SplitArc(t, at, hits, out node, out splits);
    }

    [Fact]
    public void SplittingAnArcAddsANodeBetweenTwoArcsAndUndoingRestoresIt()
    {
        var t = OneArc();
        var before = Lines(t);

        Assert.True(Split(t, At(5, 0.05), out int node, out var splits)); // slides onto the middle segment
        // Arc 0 now ends at the new node at 5,0, and the added arc runs from there to 10,0.
        Assert.Equal(["0,0 4,0 5,0", "5,0 6,0 10,0"], Lines(t));
        Assert.True(SplitArcOperation.UnsplitArcs(t, splits, node));
        Assert.Equal(before, Lines(t));

        Assert.True(Split(t, At(4.1, 0.05), out node, out splits)); // the node takes the place of the vertex beside it
        // The vertex at 4,0 is 0.1 from the cursor, so it is dropped rather than kept next to the
        // new node.
        Assert.Equal(["0,0 4.1,0", "4.1,0 6,0 10,0"], Lines(t));
        Assert.Equal(3, t.Nodes.Count);
        Assert.True(SplitArcOperation.UnsplitArcs(t, splits, node));
        Assert.Equal(before, Lines(t));
        // Undoing removes the added node as well as the arc.
        Assert.Equal(2, t.Nodes.Count);
    }

    [Fact]
    public void AnArcIsNotSplitAtItsEndsAndItsEndNodesAreNoVerticesToSnapTo()
    {
        var t = OneArc();
        // The point -0.1,0 lies past the end node at 0,0. Nothing changes: node comes back -1 and
        // the counts stay at 2 nodes and 1 arc.
        Assert.False(Split(t, At(-0.1, 0), out int node, out _));
        Assert.Equal((-1, 2, 1), (node, t.Nodes.Count, t.Arcs.Count));

        // Node 0 is only about 0.11 away, yet a new node is still cut in at 0.1,0.
        Assert.True(Split(t, At(0.1, 0.05), out _, out _));
        Assert.Equal(["0,0 0.1,0", "0.1,0 4,0 6,0 10,0"], Lines(t));
    }

    [Fact]
    public void HitTestPrefersANodeWithinItsWiderRadiusOverTheArc()
    {
        var t = OneArc();
        // Node 0 is about 0.45 from 0.4,0.2 and wins over arc 0, which lies only 0.2 away.
        Assert.True(TopologyRenderLayer.HitTest(t, At(0.4, 0.2), out var element, out int index, out _));
        Assert.Equal((TopologyElementType.Node, 0), (element, index));
        // At 5,0.2 the cursor is over segment 1 of arc 0, the part between 4 and 6.
        Assert.True(TopologyRenderLayer.HitTest(t, At(5, 0.2), out element, out index, out int segment));
        Assert.Equal((TopologyElementType.ArcSegment, 0, 1), (element, index, segment));
        Assert.False(TopologyRenderLayer.HitTest(t, At(5, 2), out _, out _, out _));
    }

    [Fact]
    public void HitTestControlPointFindsAControlPointWithinTheNodeRadius()
    {
        var t = OneArc();
        // From 5.4,0.2 the control point at 5,0 is about 0.45 away and is found. From 5,1 it is a
        // full unit away, and the out index is set to -1.
        t.AddRegionControlPoint(new Point(5, 0), out int cp);
        Assert.True(TopologyRenderLayer.HitTestControlPoint(t, At(5.4, 0.2), out var element, out int index));
        Assert.Equal((TopologyElementType.ControlPoint, cp), (element, index));
        Assert.False(TopologyRenderLayer.HitTestControlPoint(t, At(5, 1), out _, out index));
        Assert.Equal(-1, index);
    }

    [Fact]
    public void ANodeMayNotMoveOntoTheVertexBesideIt()
    {
        var t = OneArc();
        // Each of these shifts would move the node exactly onto its neighbouring vertex, within
        // tolerance 0.1. Raising both nodes by 1 keeps them clear of the vertices.
        Assert.False(EditableTopology.CanMoveNodes(t, new Vector(4, 0), [0], 0.1)); // onto 4,0
        Assert.False(EditableTopology.CanMoveNodes(t, new Vector(-4, 0), [1], 0.1)); // onto 6,0
        Assert.True(EditableTopology.CanMoveNodes(t, new Vector(0, 1), [0, 1], 0.1));

        t.AddNode(new Point(0, 5), out int a);
        t.AddNode(new Point(10, 5), out int b);
        // A shift of 5 moves either node of this arc onto its only vertex.
        t.AddArc(a, b, [new(5, 5)]); // one vertex, beside both nodes
        Assert.False(EditableTopology.CanMoveNodes(t, new Vector(5, 0), [a], 0.1));
        Assert.False(EditableTopology.CanMoveNodes(t, new Vector(-5, 0), [b], 0.1));
    }

    [Fact]
    public void ASquareWithASplitSideCompletesIntoOneRegion()
    {
        var t = new Topology();
        t.AddNode(new Point(0, 0), out int a);
        t.AddNode(new Point(10, 0), out int b);
        t.AddNode(new Point(10, 10), out int c);
        t.AddNode(new Point(0, 10), out int d);
        t.AddArc(a, b); t.AddArc(b, c); t.AddArc(c, d); t.AddArc(d, a);
        // Splitting the bottom side gives 5 arcs that enclose the same square, and completion
        // finds one region.
        Assert.True(Split(t, At(5, 0.05), out _, out _));

        Assert.True(t.Complete().Result);
        Assert.Equal((5, 1), (t.Arcs.Count, t.CompletedRegions.Count));
    }
}
