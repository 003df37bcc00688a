''' <summary>
''' Holds a RASMapper given at construction and follows the IDisposable pattern, where a flag makes
''' repeated Dispose calls skip the disposing branch.
''' </summary>
Public Class PlotLayerConsolidator : Implements IDisposable

    Private _rasMapper As RASMapper

    Public Sub New(rasMapper As RASMapper)
        _rasMapper = rasMapper
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim mainMapper As RASMapper = _rasMapper
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
