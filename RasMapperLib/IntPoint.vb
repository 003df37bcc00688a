''' <summary>
''' A point with Long coordinates, built from Integer, Long or Double pairs.
''' </summary>
Public Structure IntPoint
    Public X As Long
    Public Y As Long

    Public Sub New(xx As Integer, yy As Integer)
        X = xx
        Y = yy
    End Sub

    Public Sub New(xx As Long, yy As Long)
        X = xx
        Y = yy
    End Sub

    ''' <summary>
    ''' CLng rounds to nearest with halves to even, so 2.5 becomes 2.
    ''' </summary>
    Public Sub New(xx As Double, yy As Double)
        X = CLng(xx)
        Y = CLng(yy)
    End Sub
End Structure
