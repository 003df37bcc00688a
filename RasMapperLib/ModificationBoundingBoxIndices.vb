''' <summary>
''' Handle positions around a modification bounding box, plus a rotation handle.
''' </summary>
Public Enum ModificationBoundingBoxIndices
    UpperLeftOne
    UpperMidside
    UpperRight
    RightMidside
    LowerRight
    LowerMidside
    LowerLeft
    LeftMidside
    UpperLeftTwo
    Rotation
End Enum
