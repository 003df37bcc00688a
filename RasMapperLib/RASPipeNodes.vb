''' <summary>
''' Stores pipe nodes as a point feature layer with user-editable attribute columns under one HDF5
''' group. Points, column definitions and column values each have their own dataset. Unlike the
''' pipe-link layer, failures while loading or saving propagate to the caller. Migrate copies the
''' group between files in the same way the pipe-link layer does.
''' </summary>
Public Class RASPipeNodes
    Inherits PointFeatureLayer
    Implements IGeometryLayer

    Public Const HDFGroupName As String = "Geometry/Pipe Nodes"
    Public Const PointDatasetName As String = HDFGroupName & "/Points"

    Private _Geometry As RASGeometry
    Private _ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property CanAddOrRemoveAttributeColumns As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Pipe Nodes", geometry.SourceFilename)
        _Geometry = geometry

    End Sub

    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get

    End Property

    ReadOnly Property IGeometryLayer_HDFGroupName() As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' Points and column definitions are read whenever the group exists. Values are read only if
    ''' the Attributes dataset is present, so a group without it loads features with empty
    ''' attributes.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) Then
            HDF5Storage.ReadPointFeatures(Me, hr, PointDatasetName)
            Const attDS As String = HDFGroupName & "/Attributes"
            ReadManagedColumnMetadata(hr, HDFGroupName & "/Managed Columns")
            If hr.ExistsAsDataset(attDS) Then ReadManagedColumns(hr, attDS)
        End If
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
        Else
            ' The Catch rethrows, so a failed write reaches the caller and is not recorded in
            ' ErrorMessage.
            Try
                hw.CreateGroup(HDFGroupName)
                HDF5Storage.WritePointFeatures(Me, hw, PointDatasetName)
                WriteManagedColumns(hw, HDFGroupName & "/Attributes")
                WriteManagedColumnMetadata(hw, HDFGroupName & "/Managed Columns")
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' If the target already has a pipe-node group, that group is deleted before the copy. The
    ''' method does nothing when the source lacks the group.
    ''' </summary>
    Public Shared Sub Migrate(h5r As H5Assist.VB.H5Reader, h5w As H5Assist.VB.H5Writer)
        If h5r.ExistsAsGroup(HDFGroupName) Then
            If h5w.ExistsAsGroup(HDFGroupName) Then
                h5w.Delete(HDFGroupName)
            End If
            h5r.CopyTo(h5w, HDFGroupName, HDFGroupName)
        End If
    End Sub
End Class
