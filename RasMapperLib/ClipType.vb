''' <summary>
''' Names the four Boolean operations for combining clip and subject polygons.
''' </summary>
Public Enum ClipType
    ctUnion
    ctXor
    ctIntersection
    ctDifference
End Enum
