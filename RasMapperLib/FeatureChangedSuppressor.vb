''' <summary>
''' Keeps FeatureChanged suppressed on the layer from construction until Dispose. Create it in a
''' Using block so suppression is lifted even when an exception escapes.
''' </summary>
Public Class FeatureChangedSuppressor
    Implements IDisposable

    Private _ftl As FeatureLayer
    Private disposedValue As Boolean

    Public Sub New(ftl As FeatureLayer)
        _ftl = ftl
        _ftl.SuppressFeatureChanged(True)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue turns a second Dispose into a no-op, so suppression is switched off once
        ' only.
        If Not Me.disposedValue Then
            If disposing Then
                _ftl.SuppressFeatureChanged(False)
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class

''' <summary>
''' Same pattern as FeatureChangedSuppressor, but for table reloads.
''' </summary>
Public Class FeatureTableReloadSuppressor
    Implements IDisposable

    Private _ftl As FeatureLayer
    Private disposedValue As Boolean

    Public Sub New(ftl As FeatureLayer)
        _ftl = ftl
        _ftl.SuppressTableReload(True)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _ftl.SuppressTableReload(False)
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class

''' <summary>
''' Keeps a reference to the caller's list rather than a copy. Layers added to or removed from that
''' list before Dispose change which layers get reloads re-enabled.
''' </summary>
Public Class MultiLayerReloadSuppressor
    Implements IDisposable

    Private _ftls As List(Of FeatureLayer)
    Private disposedValue As Boolean

    Public Sub New(ftls As List(Of FeatureLayer))
        _ftls = ftls
        For Each ftl In _ftls
            ftl.SuppressTableReload(True)
        Next
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                For Each ftl In _ftls
                    ftl.SuppressTableReload(False)
                Next
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
