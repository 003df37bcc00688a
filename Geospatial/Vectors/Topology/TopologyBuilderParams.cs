namespace Geospatial.Vectors.Topology;

using Geospatial;

/// <summary>
/// Specifies how we should handle certain rules for determining building a topology.
/// </summary>
public class TopologyBuilderParams
{
    /// <summary>
    /// Every flag starts false, so this rejects floating arcs and nodes, extra or missing control
    /// points and same-node arcs, yet does not require enclosure.
    /// </summary>
    public TopologyBuilderParams()
    { }

    /// <summary>
    /// True if we allow arcs that do not connect on either end to any other arcs.
    /// </summary>
    public bool AllowFloatingArcs { get; set; }

    /// <summary>
    /// True if we allow nodes that do not terminate any arcs.
    /// </summary>
    public bool AllowFloatingNodes { get; set; }

    /// <summary>
    /// True if we allow multiple indicated nodes to occur in one region.
    /// </summary>
    public bool AllowMultipleControlPointsPerRegion { get; set; }

    /// <summary>
    /// True if we allow regions to contain zero indicated nodes.  When
    /// doing a factory build, these kinds of regions are identiefied as
    /// edge regions.
    /// </summary>
    public bool AllowZeroControlPointsInRegion { get; set; }

    /// <summary>
    /// True if we allow an arc to exist where both end points are the
    /// same node.  If this is allowed, we assume the arc connects to
    /// the left region and the right region.
    /// </summary>
    public bool AllowArcToStartAndEndOnSameNode { get; set; }

    /// <summary>
    /// If true, this instructs the builder that we want an enclosed topology.
    /// Thus, if some region can reach the outside of the region, that is an error.
    /// </summary>
    public bool MustBeEnclosed { get; set; }

    /// <summary>
    /// A new instance is built on each call, so callers may change it freely. Compared with the
    /// constructor, this allows floating arcs, zero-point regions and same-node arcs, and it
    /// requires enclosure.
    /// </summary>
    public static TopologyBuilderParams Default()
    {
        var prm = new TopologyBuilderParams()
        {
            AllowFloatingArcs = true,
            AllowFloatingNodes = false,
            AllowMultipleControlPointsPerRegion = false,
            AllowZeroControlPointsInRegion = true,
            AllowArcToStartAndEndOnSameNode = true,
            MustBeEnclosed = true
        };
        return prm;
    }
}
