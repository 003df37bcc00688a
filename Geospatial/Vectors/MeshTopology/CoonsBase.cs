/*
 * Keeps four patch boundary polylines, reversing clones of north and west so c0 and c1 both run
 * along X and d0 and d1 along Y.
 */
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology;


public class CoonsBase
{
    public Polyline c0;  // South edge
    public Polyline c1;  // north edge (reversed)
    public Polyline d0;  // West reversed
    public Polyline d1; // East

    public CoonsBase(Polyline south, Polyline east, Polyline north, Polyline west)
    {
        c0 = south;
        d1 = east;
        c1 = north.Clone();
        c1.Reverse();
        d0 = west.Clone();
        d0.Reverse();
    }

}
