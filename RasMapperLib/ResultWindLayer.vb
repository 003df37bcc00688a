''' <summary>
''' The wind layer of a plan that has been run: the wind comes with its results, so the
''' meteorology groups of the plan are not read.
''' </summary>
Public Class ResultWindLayer
    Inherits WindLayerNew

    Public ReadOnly Property Results As RASResults

    Public Sub New(res As RASResults)
        Results = res
    End Sub
End Class
