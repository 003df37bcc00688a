''' <summary>
''' One land cover class of a classification scheme: its raster value (ID), display colour and
''' name.
''' </summary>
Public Class LandCoverCategory
    Public ReadOnly Property ID As Integer
    Public ReadOnly Property Color As Color
    Public ReadOnly Property Name As String

    Public Sub New(id As Integer, color As Color, name As String)
        Me.ID = id
        Me.Color = color
        Me.Name = name
    End Sub

    Public Overrides Function ToString() As String
        Return $"{ID}: {Name}"
    End Function
End Class
