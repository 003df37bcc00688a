''' <summary>
''' Stores pipe links as a polyline feature layer whose attribute columns can be added or removed.
''' Column definitions are saved in a Managed Columns dataset next to the values under one HDF5
''' group. Loading reads the polylines, then the column definitions, then the values. Saving writes
''' the polylines and values, then the definitions, or deletes the group when there are no features.
''' Exceptions from loading or saving are caught and stored in ErrorMessage rather than rethrown.
''' Migrate copies the whole group from one file to another.
''' </summary>
Public Class RASPipeLinks
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer

    Public Const DefaultHDFGroupName As String = "Geometry/Pipe Links"
    Public Const PolylineDatasetName As String = "Geometry/Pipe Links/Polyline"

    Private _Geometry As RASGeometry
    Private _ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property CanAddOrRemoveAttributeColumns As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Pipe Links", geometry.SourceFilename, True, True)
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

    Public ReadOnly Property HDFGroupName() As String Implements IGeometryLayer.HDFGroupName
        Get
            Return DefaultHDFGroupName
        End Get
    End Property

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

        Try
            If Not hr.ExistsAsGroup(HDFGroupName) Then
                Return
            End If
            HDF5Storage.ReadPolyFeatures(Me, hr, PolylineDatasetName)
            Dim attDS As String = HDFGroupName & "/Attributes"
            ' Definitions are read before values so that columns added earlier exist when their
            ' values are filled in.
            ReadManagedColumnMetadata(hr, HDFGroupName & "/Managed Columns")
            ReadManagedColumns(hr, attDS)
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer removes its group so that no stale links stay in the file. This branch is
        ' outside the Try, so a failure here is not caught.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
        Else
            Try
                hw.CreateGroup(HDFGroupName)
                HDF5Storage.WritePolylineFeatures(Me, hw, PolylineDatasetName)
                WriteManagedColumns(hw, HDFGroupName & "/Attributes")
                WriteManagedColumnMetadata(hw, HDFGroupName & "/Managed Columns")
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Does nothing if the source has no pipe-link group. Otherwise, any group already in the
    ''' target is deleted before the copy, so the target ends up matching the source exactly.
    ''' </summary>
    Public Shared Sub Migrate(h5r As H5Assist.VB.H5Reader, h5w As H5Assist.VB.H5Writer)
        If h5r.ExistsAsGroup(DefaultHDFGroupName) Then
            If h5w.ExistsAsGroup(DefaultHDFGroupName) Then
                h5w.Delete(DefaultHDFGroupName)
            End If
            h5r.CopyTo(h5w, DefaultHDFGroupName, DefaultHDFGroupName)
        End If

    End Sub
End Class
