''' <summary>
''' Small option sets for fill rule, join, end style and polygon role.
''' </summary>
Public Enum PolyFillType
    pftNonZero
End Enum
Public Enum JoinType
    jtSquare
End Enum
Public Enum EndType
    etOpenSquare
    etOpenButt
    etClosedPolygon
End Enum
Public Enum PolyType
    ptClip
    ptSubject
End Enum
