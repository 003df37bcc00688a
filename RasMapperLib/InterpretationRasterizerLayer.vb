Imports Geospatial.Rasters.Classifications

''' <summary>
''' The final values of an interpretation: the land cover classes turned into parameter values by
''' the resampler that the geometry builds (base values and calibration regions). The resampler is
''' fetched anew after NotifyDataChanged.
''' </summary>
Public Class InterpretationRasterizerLayer
    Inherits Layer

    Private ReadOnly _getResampler As Func(Of ParameterResampler)
    Private _resampler As ParameterResampler

    Public Event DataChanged As EventHandler

    ''' <summary>The calibration regions the values come from, or Nothing.</summary>
    Public ReadOnly Property OverrideLayer As InterpretationOverrideLayer
    ''' <summary>The parameter shown, or Nothing for the first of the resampler.</summary>
    Public ReadOnly Property ParameterName As String

    Public Sub New(name As String, getResampler As Func(Of ParameterResampler), overrideLayer As InterpretationOverrideLayer, parameterName As String)
        MyBase.New(name)
        _getResampler = getResampler
        Me.OverrideLayer = overrideLayer
        Me.ParameterName = parameterName
    End Sub

    Public ReadOnly Property Resampler As ParameterResampler
        Get
            If _resampler Is Nothing Then _resampler = _getResampler?.Invoke()
            Return _resampler
        End Get
    End Property

    Public Overrides Function LayerHasData(Optional hr As H5Assist.VB.H5Reader = Nothing) As Boolean
        Return Resampler IsNot Nothing
    End Function

    Public Overrides ReadOnly Property Extent As Extent
        Get
            Dim lc = OverrideLayer?.ClassificationLayer
            Return If(lc IsNot Nothing, lc.Extent, MyBase.Extent)
        End Get
    End Property

    Public Sub NotifyDataChanged()
        _resampler = Nothing
        RaiseEvent DataChanged(Me, EventArgs.Empty)
    End Sub
End Class
