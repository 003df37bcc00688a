Imports Geospatial.Rasters.Classifications

''' <summary>
''' What each land cover type adds to its layer: the parameter columns a file of that type holds
''' beside the class names, added as empty parameters when the file lacks them.
''' </summary>
Public Class LandCoverLayerHelper

    Public ReadOnly Property ExtraColumnDatasets As IReadOnlyList(Of String)

    Private Sub New(columns As IEnumerable(Of String))
        ExtraColumnDatasets = columns.ToList()
    End Sub

    Public Shared Function ManningsN() As LandCoverLayerHelper
        Return New LandCoverLayerHelper({LandCoverLayer.MANNINGS_HDF, LandCoverLayer.PERCENTIMPERV_HDF})
    End Function

    ''' <summary>
    ''' Soils carry only their class names.
    ''' </summary>
    Public Shared Function DefaultSoils() As LandCoverLayerHelper
        Return New LandCoverLayerHelper(Array.Empty(Of String)())
    End Function

    Public Shared Function InfiltrationDC() As LandCoverLayerHelper
        Return New LandCoverLayerHelper(ParameterNames.InfiltrationVariables.DeficitConstantLoss.AllVariables)
    End Function

    Public Shared Function InfiltrationSCS() As LandCoverLayerHelper
        Return New LandCoverLayerHelper(ParameterNames.InfiltrationVariables.SCSCurveNumber.AllVariables)
    End Function

    Public Shared Function InfiltrationGA() As LandCoverLayerHelper
        Return New LandCoverLayerHelper(ParameterNames.InfiltrationVariables.GreenAmpt.AllVariables)
    End Function
End Class
