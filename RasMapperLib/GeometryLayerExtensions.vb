' Helps layers whose features are stored in an HDF5 group. It finds the terrain of the layer's
' geometry and decides from the file whether the layer has any features. One HasFeatures checks
' the first dimension of the group's Attributes dataset. The other reads a scalar feature count
' attribute for virtual layers. VirtualGeometryWrapper forwards each member to one object
' implementing both interfaces, so that object can be passed where a type satisfying both
' constraints is required.
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports H5Assist.VB
Imports Utility

Friend Module GeometryLayerExtensions

    ''' <summary>
    ''' Returns the TerrainLayer associated with this layer's Geometry (Geometry.Terrain).
    ''' </summary>
    ''' <returns>A TerrainLayer, or Nothing.</returns>
    <Extension()>
    Public Function GetAssociatedTerrainLayer(lyr As IGeometryLayer) As TerrainLayer
        Dim g = lyr.Geometry
        ' A layer without a geometry yields Nothing instead of throwing.
        Return If(g Is Nothing, Nothing, g.Terrain)
    End Function

    ''' <summary>
    ''' Determines if this GeometryLayer has any features.
    ''' </summary>
    ''' <returns></returns>
    <Extension()>
    Public Function HasFeatures(lyr As IGeometryLayer, h5r As H5Reader) As Boolean
        ' With no group name the file is not consulted and the layer counts as having features.
        If Not String.IsNullOrEmpty(lyr.HDFGroupName) Then
            If Not h5r.ExistsAsGroup(lyr.HDFGroupName) Then
                Return False
            End If

            Dim pathAttributeData = lyr.HDFGroupName & "/Attributes"
            ' If the group exists but has no Attributes dataset, control falls through to True.
            If h5r.ExistsAsDataset(pathAttributeData) Then
                Dim [dim] = h5r.GetDatasetDimensions(pathAttributeData)
                ' The first dimension is the row count, so dimensions {0, 5} give False and {12,
                ' 5} give True.
                Return [dim].Count > 0 AndAlso [dim](0) > 0
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Determines if this GeometryLayer has any features.
    ''' </summary>
    ''' <returns></returns>
    <Extension()>
    Public Function HasFeatures(Of T As {IGeometryLayer, IVirtualFeatureLayer})(lyr As T, attributeName As String, h5r As H5Reader) As Boolean
        If Not String.IsNullOrEmpty(lyr.HDFGroupName) Then
            If Not h5r.ExistsAsGroup(lyr.HDFGroupName) Then
                Return False
            End If

            ' A missing count attribute gives False here, whereas a missing dataset in the other
            ' overload gives True.
            If h5r.ExistsAsAttribute(lyr.HDFGroupName, attributeName) Then
                Dim ftrCount As Integer
                ' The count is returned through the ByRef argument.
                h5r.ReadAttributeScalar(lyr.HDFGroupName, attributeName, ftrCount)
                Return ftrCount > 0
            Else
                Return False
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Holds the same object under two interface references and forwards every member to the
    ''' matching one.
    ''' </summary>
    Public Class VirtualGeometryWrapper
        Implements IGeometryLayer
        Implements IVirtualFeatureLayer

        Dim _geometryLayerInstance As IGeometryLayer
        Dim _virtualFeatureLayerInstance As IVirtualFeatureLayer

        Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
            Get
                Return _geometryLayerInstance.Geometry
            End Get
        End Property

        Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
            Get
                Return _geometryLayerInstance.HDFGroupName
            End Get
        End Property

        Public ReadOnly Property Layer As FeatureLayer
            Get
                ' TryCast yields Nothing when the wrapped object is not a FeatureLayer.
                Return TryCast(_virtualFeatureLayerInstance, FeatureLayer)
            End Get
        End Property

        Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
            Get
                Return _virtualFeatureLayerInstance.SourceLayer
            End Get
        End Property

        Public ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
            Get
                Return _virtualFeatureLayerInstance.CountAttributeName
            End Get
        End Property

        Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
            _geometryLayerInstance.HDFLoadFeatureTable(hr)
        End Sub

        Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
            _geometryLayerInstance.HDFSaveFeatureTable(hw)
        End Sub

        ''' <summary>
        ''' The object must implement both interfaces, because these conversions from Object are
        ''' checked only at run time.
        ''' </summary>
        Public Sub New(obj As Object)
            _geometryLayerInstance = obj
            _virtualFeatureLayerInstance = obj
        End Sub
    End Class
End Module
