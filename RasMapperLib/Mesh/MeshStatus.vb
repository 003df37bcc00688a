' Outcome codes for mesh generation. Most values name a specific failure, Complete marks success,
' and a final value marks meshes that were never generated. The OldVersion value flags an outdated
' mesh.
Namespace Mesh

    Public Enum MeshStatus
        FewerThanMinPerimeterPoints
        PerimeterPolygonError
        FewerThanMinNumCells
        DuplicatePoints
        PointsOutsidePerimeter
        DisconnectedGraphs
        FacePerimeterConnectionError
        CellAreaTotalError
        MaxFacesPerCellExceeded
        MaxFacesPerFacepointExceeded
        BreaklineError
        UnknownError
        MinFaceLenError
        OldVersion
        Complete
        ''' <summary>
        ''' A mesh whose cells were never generated (not readable).
        ''' </summary>
        NoGenerationAttempted
    End Enum

End Namespace
