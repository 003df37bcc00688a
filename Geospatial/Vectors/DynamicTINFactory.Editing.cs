using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors.MeshTopology;

namespace Geospatial.Vectors;

public partial class DynamicTINFactory<Tpred>
{
    /// <summary>
    /// True when the edge has a triangle on both sides, is not constrained, the point across from
    /// A lies inside A's circumcircle and the two triangles form a convex quad that can be flipped.
    /// </summary>
    public bool FlipNeeded(EdgeDefinition edge)
    {
        if (edge.IsNull() || edge.ATriangleIndex < 0 || edge.BTriangleIndex < 0) return false;
        if (IsConstrained(edge.APointIndex, edge.BPointIndex)) return false;

        Point a = _tin.Points[edge.APointIndex], b = _tin.Points[edge.BPointIndex];
        Point pa = _tin.Points[_tin.TriangleDefinition[edge.ATriangleIndex].ThirdPoint(edge.APointIndex, edge.BPointIndex)];
        Point pb = _tin.Points[_tin.TriangleDefinition[edge.BTriangleIndex].ThirdPoint(edge.APointIndex, edge.BPointIndex)];

        if (Tpred.InCircle(a, b, pa, pb) <= 0) return false;
        return Tpred.CounterClockwise(pa, pb, a) * Tpred.CounterClockwise(pa, pb, b) < 0;
    }

    /// <summary>
    /// Circumradius of triangle t. When the circumcentre lies beyond a constrained edge of t, it
    /// can't be inserted there, and half that edge's length is used when smaller.
    /// </summary>
    public double ConstrainedRadius(int t)
    {
        Triangle tri = _tin.Triangles[t];
        Point c = tri.CircumCircleCenter();
        TriangleDefinition td = _tin.TriangleDefinition[t];
        double r = c.DistanceTo(_tin.Points[td.p0]);

        tri.Contains(c, out var weights);
        for (int j = 0; j < 3; j++)
        {
            // Weight j is opposite point j, so edge j+1 faces it.
            int e = (j + 1) % 3;
            if (weights[j] < 0 && TriFaceIsConstrained(t, e))
            {
                td.EdgePoints(e, out int pA, out int pB);
                r = Math.Min(r, _tin.Points[pA].DistanceTo(_tin.Points[pB]) / 2);
            }
        }
        return r;
    }

    /// <summary>
    /// Removes point p from the triangulation: the triangles around it are replaced by a Delaunay
    /// triangulation of the ring of its neighbours. p must have no constrained edge and lie inside
    /// the TIN. With clearPoint the point's coordinates become NaN; its index stays taken.
    /// </summary>
    public void DynDeletePoint(int p, ref int t, TinEditLog log = null, bool clearPoint = true)
    {
        dynDeletedTriangles.Clear();
        dynCreatedTriangles.Clear();

        t = TriangleWithCorner(p, t);
        if (t < 0) throw new DynamicMeshException($"Point {p} is in no triangle.");

        List<int> fan = _tin.TrianglesAroundPointCCW(p, t);
        var ring = _tin.PointsAroundPointCCW(p, t).Select(n => n.point).ToList();
        if (ring.Count != fan.Count + 1 || ring[0] != ring[^1])
            throw new DynamicMeshException($"Point {p} lies on the hull and can't be deleted.");
        ring.RemoveAt(ring.Count - 1);
        foreach (int q in ring)
            if (IsConstrained(p, q)) throw new DynamicMeshException($"Point {p} has a constrained edge to {q}.");

        bool deleted = fan.All(ft => _tin.TriangleDefinition[ft].IsDeleted);
        var added = new List<(int, int, int, bool)>();
        while (ring.Count > 3)
        {
            int n = ring.Count;
            int ear = -1;
            for (int i = 0; i < n && ear < 0; i++)
            {
                Point a = _tin.Points[ring[(i + n - 1) % n]], b = _tin.Points[ring[i]], c = _tin.Points[ring[(i + 1) % n]];
                if (Tpred.CounterClockwise(a, b, c) <= 0) continue;
                bool empty = true;
                for (int k = 0; k < n - 3 && empty; k++)
                    empty = Tpred.InCircle(a, b, c, _tin.Points[ring[(i + 2 + k) % n]]) <= 0;
                if (empty) ear = i;
            }
            if (ear < 0) throw new DynamicMeshException($"The hole left by point {p} could not be triangulated.");
            added.Add((ring[(ear + n - 1) % n], ring[ear], ring[(ear + 1) % n], deleted));
            ring.RemoveAt(ear);
        }
        added.Add((ring[0], ring[1], ring[2], deleted));

        var created = ReplaceTriangles(fan, added, log);
        dynDeletedTriangles.AddRange(fan);
        dynCreatedTriangles.AddRange(created);
        if (clearPoint) _tin.Points[p] = new Point(double.NaN, double.NaN);
        t = created[0];
    }
}
