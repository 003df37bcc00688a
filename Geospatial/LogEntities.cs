/*
 * Constant keys for log entries; nameof makes each value equal its own identifier, so ArcIndex
 * holds "ArcIndex".
 */
namespace Geospatial {
    public static class LogEntities
    {
        public const string TopologyName = nameof(TopologyName);
        public const string ArcIndex = nameof(ArcIndex);
        public const string NodeIndex = nameof(NodeIndex);
        public const string RegionIndex = nameof(RegionIndex);
        public const string ElementIndex = nameof(ElementIndex);
        public const string MeshCellIndex = nameof(MeshCellIndex);
    }
}
