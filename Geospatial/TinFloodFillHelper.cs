/*
 * Specialises the from/to flood fill to triangles of a Tin, where a triangle's neighbours are the
 * three at values of its TriangleDefinition entry.
 */
using Geospatial.Vectors;

namespace Geospatial;

public class TinFloodFillHelper : FloodFillHelper
{
    public TinFloodFillHelper(Tin tin, Func<int, int, bool> fromToIncludeTest)
        : base(GetTinNeighbors(tin), fromToIncludeTest) {}

    public static TinFloodFillHelper CheckConstraints(DelaunayTinFactory tf)
    {
        var tin = tf.Tin;
        // The fill may step from one triangle to the next only when the neighbour is not -1 and
        // the edge picked by GetEdge012, taken by its end points, is not constrained in the
        // factory.
        return new TinFloodFillHelper(tin, (tFrom, tTo) =>
        {
            if (tTo == -1)
            {
                return false;
            }
            var triFrom = tin.TriangleDefinition[tFrom];
            var triTo = tin.TriangleDefinition[tTo];
            int edgeNumber = triFrom.GetEdge012(tTo);
            triFrom.EdgePoints(edgeNumber, out var p0, out var p1);
            if (tf.IsConstrained(p0, p1, out var _, out var _))
            {
                return false;
            }
            return true;
        });
    }

    private static Func<int, Memory<int>> GetTinNeighbors(Tin tin)
    {
        // One three-slot buffer is reused by every call, so the returned memory is overwritten on
        // the next call; the fill loops finish each neighbour span before asking again.
        Memory<int> triAts = new int[3];
        return tIdx =>
        {
            var tri = tin.TriangleDefinition[tIdx];
            triAts.Span[0] = tri.at0;
            triAts.Span[1] = tri.at1;
            triAts.Span[2] = tri.at2;
            return triAts;
        };
    }
}
