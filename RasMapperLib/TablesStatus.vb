''' <summary> Current status of the tables. </summary>
Public Enum TablesStatus
    ''' <summary> No problems. </summary>
    Good
    ''' <summary> Geometry was edited without recomputing tables. </summary>
    OutOfDate
    ''' <summary> There was a fatal error processing the tables. </summary>
    FatalError
    ''' <summary> Used when the tables were not recomputed after edits because it would be
    ''' too slow. </summary>
    CantRecomputeUseOldTables
    ''' <summary> Used when the status of the tables is not relevant. </summary>
    NotApplicable
End Enum
