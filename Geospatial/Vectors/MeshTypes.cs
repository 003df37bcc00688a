namespace Geospatial.Vectors
{
    /// <summary>
    /// Complete is the only success value; every other member names the check that stopped the
    /// mesh.
    /// </summary>
    public enum MeshStatus
    {
        Complete,
        FewerThanMinPerimeterPoints,
        PerimeterPolygonError,
        FewerThanMinNumCells,
        DuplicatePoints,
        PointsOutsidePerimeter,
        DisconnectedGraphs,
        FacePerimeterConnectionError,
        CellAreaTotalError,
        MaxFacesPerCellExceeded,
        MaxFacesPerFacePointExceeded,
        BreaklineError,
        UnknownError,
        MinFaceLenError,
        /// <summary>
        /// OldVersion means the mesh was built by an earlier version.
        /// </summary>
        OldVersion,
        /// <summary>
        /// TargetMissing means the file does not hold the mesh, or a part of it, that was asked for.
        /// </summary>
        TargetMissing,
        /// <summary>
        /// CompleteWithGeometry means the mesh was read back whole, geometry included.
        /// </summary>
        CompleteWithGeometry
    }

    /// <summary>
    /// CantRecomputeUseOldTables means the tables could not be rebuilt, so the previous ones stay
    /// in use.
    /// </summary>
    public enum TablesStatus
    {
        Good,
        OutOfDate,
        FatalError,
        CantRecomputeUseOldTables,
        NotApplicable
    }

    /// <summary>
    /// This is stored as a byte, so values must stay within 0 to 255.
    /// </summary>
    public enum HydraulicConnection : byte
    {
        None,
        Backfill,
        DownhillDeep,
        DownhillIntermediate,
        DownhillShallow,
        Levee
    }

    public struct FaceMidside
    {
        public Point Point;
        /// <summary>
        /// SegmentIndex is the index of the segment whose midside is Point.
        /// </summary>
        public int SegmentIndex;
    }

    public struct CellFlowPathStruct
    {
        public int DownstreamCell;
        public int DownstreamFace;
        /// <summary>
        /// SinkCell is the cell where the flow path ends.
        /// </summary>
        public int SinkCell;
    }
}
