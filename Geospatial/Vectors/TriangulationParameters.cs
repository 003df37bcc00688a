namespace Geospatial.Vectors
{
    public class TriangulationParameters
    {
        public const double DefaultNearPointTolerance = 0.001;
        /// <summary>
        /// Tolerance starts at 0.001. The other two settings stay null unless set.
        /// </summary>
        public double Tolerance { get; set; } = DefaultNearPointTolerance;
        public Vector? NormalizedOffset { get; set; }
        public Extent? EnforcedMBR { get; set; }
        /// <summary>
        /// Which input's index an edge keeps when two inputs constrain it.
        /// </summary>
        public ConstrainedEdgeMode ConstrainedEdgeMode { get; set; } = ConstrainedEdgeMode.UseLastConstraining;
    }
}
