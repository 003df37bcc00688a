''' <summary>
''' The constructor accepts a colour and a width but stores neither.
''' </summary>
Public Class Pen
    Public Sub New(clr As Color, width As Integer)
    End Sub
End Class
