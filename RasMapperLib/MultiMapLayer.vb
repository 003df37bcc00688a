''' <summary>
''' Interpolated layer holding the two RASResultsMap references given at construction.
''' </summary>
Public Class MultiMapLayer
    Inherits InterpolatedLayer

    Public Map1 As RASResultsMap
    Public Map2 As RASResultsMap

    Public Sub New(m1 As RASResultsMap, m2 As RASResultsMap)
        Map1 = m1
        Map2 = m2
    End Sub

End Class
