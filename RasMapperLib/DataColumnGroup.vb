''' <summary>
''' A named group of attribute-table columns (shown together, and hidden or shown together).
''' Identity is by reference; GetCopy gives a separate group with the same name and visibility.
''' </summary>
Public Class DataColumnGroup
    Public Property DisplayName As String
    Public Property IsVisible As Boolean

    Public Sub New(displayName As String, isVisible As Boolean)
        Me.DisplayName = displayName
        Me.IsVisible = isVisible
    End Sub

    Public Function GetCopy() As DataColumnGroup
        Return New DataColumnGroup(DisplayName, IsVisible)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
