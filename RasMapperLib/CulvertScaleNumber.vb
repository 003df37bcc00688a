''' <summary>
''' One inlet choice of a culvert chart: its description and its number within its group. Choices
''' are told apart by instance (see CulvertScaleNumbers).
''' </summary>
Public Class CulvertScaleNumber
    Public ReadOnly Property Description As String
    Public ReadOnly Property Number As Integer

    Public Sub New(description As String, number As Integer)
        Me.Description = description
        Me.Number = number
    End Sub

    Public Overrides Function ToString() As String
        Return Description
    End Function
End Class
