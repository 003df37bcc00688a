/*
 * Topology element kinds: a detailed set with arc segments and internal points, and a principal
 * set that adds Global.
 */
namespace Geospatial.Vectors.Topology {
    public enum TopologyElementType {
        Node,
        ArcSegment,
        ArcInternalPoint,
        ControlPoint,
        Region
    }
    public enum TopologyPrincipleElementType {
        Node,
        Arc,
        ControlPoint,
        Region,
        Global
    }
}
