' Wraps a geometry layer as a virtual feature layer. It passes the source to VirtualFeatureLayer
' and answers every IGeometryLayer member by casting SourceLayer back to IGeometryLayer and
' forwarding the call. Loading and saving therefore act on the source's own feature table.
Imports H5Assist.VB
Imports Geospatial.IO
Imports Geospatial.Core
Imports System.Data

Public Class VirtualGeometryFeatureLayer
    Inherits VirtualFeatureLayer
    Implements IGeometryLayer

    Public Sub New(sourceLayer As IGeometryLayer, countAttributeName As String, Optional featureRowFilter As Predicate(Of DataRow) = Nothing)
        ' The base constructor takes a FeatureLayer, so the source passed here must also be one.
        ' That is why the DirectCasts below back to IGeometryLayer hold.
        MyBase.New(sourceLayer, countAttributeName, featureRowFilter)
    End Sub

    ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return DirectCast(SourceLayer, IGeometryLayer).Geometry
        End Get
    End Property

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        DirectCast(SourceLayer, IGeometryLayer).HDFLoadFeatureTable(hr)
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        DirectCast(SourceLayer, IGeometryLayer).HDFSaveFeatureTable(hw)
    End Sub

    ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return DirectCast(SourceLayer, IGeometryLayer).HDFGroupName
        End Get
    End Property
End Class
