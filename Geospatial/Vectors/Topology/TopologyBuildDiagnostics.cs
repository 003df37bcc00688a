namespace Geospatial.Vectors.Topology;
using Geospatial.Extensions;
using Utility;
using Geospatial.Voronoi;
using Geospatial.Delaunay;

/// <summary>
/// Diagnostic information after building a topology.
/// </summary>
public class TopologyBuildDiagnostics
{
    /// <summary>
    /// Contains the completed TIN object.
    /// </summary>
    public Tin? CompletedTin;

    /// <summary>
    /// If done via a Delaunay factory, this is the factory object.
    /// </summary>
    public DelaunayTinFactory? TinFactory;

    /// <summary>
    /// Constains the completed triangles in each region.  The indexes to
    /// this List correspond with the indexes used in this Topology object.
    /// </summary>
    public List<HashSet<int>>? RegionTriangles;
}
