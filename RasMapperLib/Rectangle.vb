''' <summary>
''' Rectangle holds only integer Width and Height fields, with no position.
''' </summary>
Public Class Rectangle
    Public Width As Integer
    Public Height As Integer
End Class
