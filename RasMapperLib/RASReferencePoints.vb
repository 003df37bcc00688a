''' <summary>
''' Reference points of a geometry: named points where results are reported, kept in the
''' geometry file under Geometry/Reference Points.
''' </summary>
Public Class RASReferencePoints
    Inherits PointFeatureLayer
    Implements IGeometryLayer
    ''' <summary>
    ''' Exposes the group name through the interface, so code holding only an IGeometryLayer can
    ''' find where this layer is stored.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

    Public Const HDFGroupName As String = "Geometry/Reference Points"
    ''' <summary>
    ''' The points dataset sits inside the group, so deleting the group on an empty save removes it
    ''' as well.
    ''' </summary>
    Public Const PointDatasetName As String = HDFGroupName & "/Points"

    Private ReadOnly _Geometry As RASGeometry

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Reference Points", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' A file without the group leaves the layer unchanged; with the group, the managed column
        ' metadata is always read, while the attributes dataset is optional.
        If hr.ExistsAsGroup(HDFGroupName) Then
            HDF5Storage.ReadPointFeatures(Me, hr, PointDatasetName)
            ReadManagedColumnMetadata(hr, HDFGroupName & "/Managed Columns")
            If hr.ExistsAsDataset(HDFGroupName & "/Attributes") Then ReadManagedColumns(hr, HDFGroupName & "/Attributes")
        End If
    End Sub

    ''' <summary>
    ''' An empty layer removes the group, so deleted points do not come back on reload.
    ''' </summary>
    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If FeatureCount() = 0 Then
            ' Deleting only when the group exists means saving an empty layer to a file that never
            ' had one writes nothing.
            If hw.ExistsAsGroup(HDFGroupName) Then hw.Delete(HDFGroupName)
        Else
            ' The group is created before the datasets written inside it.
            hw.CreateGroup(HDFGroupName)
            HDF5Storage.WritePointFeatures(Me, hw, PointDatasetName)
            ' These paths must match those read back in HDFLoadFeatureTable.
            WriteManagedColumns(hw, HDFGroupName & "/Attributes")
            WriteManagedColumnMetadata(hw, HDFGroupName & "/Managed Columns")
        End If
    End Sub
End Class
