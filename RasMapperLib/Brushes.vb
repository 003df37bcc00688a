''' <summary>
''' SolidBrush derives from the empty Brush, and its constructor ignores the colour.
''' </summary>
Public Class SolidBrush: Inherits Brush
    Public Sub New(clr As Color)
    End Sub
End Class
Public Class Brush
End Class
