''' <summary>
''' A two-coordinate point stored in single precision.
''' </summary>
Public Structure PointF
    Public X As Single
    Public Y As Single
End Structure
