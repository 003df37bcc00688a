''' <summary>
''' StringFormat has only an empty parameterless constructor and no state.
''' </summary>
Public Class StringFormat

    Public Sub New()
    End Sub

End Class
