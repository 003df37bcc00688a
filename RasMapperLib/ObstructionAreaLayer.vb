' Defines a shared polygon layer for obstruction areas that belongs to a RAS geometry, with
' subclasses supplying the HDF group path. Features are stored as a shapefile or in an HDF5 file,
' chosen by the extension of the source file. Each feature carries managed Name, Elevation and
' hidden Auto Update columns. Features added during editing are flagged for auto update, while
' features loaded from storage are cleared after a successful load.
Imports Geospatial.GDALAssist
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports System.IO
Public MustInherit Class ObstructionAreaLayer : Inherits PolygonFeatureLayer : Implements IGeometryLayer

    Public Const sElevation = "Elevation"

    Private _Geometry As RASGeometry

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Sub New(name As String, geom As RASGeometry)
        MyBase.New(name, geom.SourceFilename)
        _Geometry = geom
    End Sub

    Public MustOverride ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName

    ''' <summary>
    ''' The hr argument is not used. The method opens its own reader on SourceFilename, and any
    ''' exception ends the load quietly.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

        If String.IsNullOrEmpty(SourceFilename) OrElse Not SourceFileExists Then
            Return
        End If
        Try
            Dim ext = Path.GetExtension(SourceFilename).ToLowerInvariant
            If ext = ".shp" Then
                ShapefileStorage.LoadFeatureTable(SourceFilename, Me)
            Else
                Using hr2 = New H5Reader(SourceFilename)
                    ' The early returns exit before the Auto Update reset loop runs, so that loop
                    ' only runs when the polygons and the attributes were both read, or after a
                    ' shapefile load.
                    If Not hr2.ExistsAsGroup(HDFGroupName) Then
                        Return
                    End If
                    HDF5Storage.ReadPolyFeatures(Me, hr2, HDFGroupName & "/Polygon", False, False)
                    Dim s = HDFGroupName & "/Attributes"
                    If Not hr2.ExistsAsDataset(s) Then
                        Return
                    End If
                    ReadManagedColumns(hr2, s)
                End Using
            End If
            ' Loaded features are marked as not auto-updating, which overrides the True that
            ' OnFeatureChanged sets for added features.
            For fid = 0 To FeatureCount() - 1
                SetAutoUpdate(fid, False)
            Next
        Catch ex As Exception
            ' Eat the exception.  All good things come in time.
        End Try
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

        ' AndAlso binds tighter than OrElse, so the method returns when the table is not loaded,
        ' when there is no file name, or when the layer is empty and the file does not exist.
        If Not IsFeatureTableLoaded() OrElse String.IsNullOrEmpty(SourceFilename) OrElse FeatureCount() < 1 AndAlso Not SourceFileExists Then
            Return
        End If
        Dim ext = Path.GetExtension(SourceFilename).ToLowerInvariant
        Using SuppressFTELoad = New FeatureTableReloadSuppressor(Me)
            ' Extensions other than .shp, .h5 and .hdf cause nothing to be written.
            If ext = ".shp" Then
                ShapefileStorage.WriteShapefile(Me, SourceFilename, "")
            ElseIf ext = ".h5" OrElse ext = ".hdf" Then
                Using hw2 = New H5Writer(SourceFilename)
                    ' An empty layer deletes its whole HDF group, so a later load finds no group
                    ' and leaves the layer empty.
                    If FeatureCount() = 0 Then
                        hw2.Delete(HDFGroupName)
                    Else
                        Dim s = HDFGroupName & "/Attributes"
                        WriteManagedColumns(hw2, s)
                        HDF5Storage.WritePolygonFeatures(Me, hw2, HDFGroupName & "/Polygon")
                    End If
                End Using
            End If
        End Using
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sElevation, sElevation, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Auto Update", "AutoUpdate", GetType(Boolean), Nothing, DataColumnViewState.Invisible, False)
    End Sub

    ''' <summary>
    ''' Writes the feature count and then each polygon in fid order; a reader must read them back in
    ''' the same order.
    ''' </summary>
    Public Sub Stream(bw As BinaryWriter)
        bw.Write(FeatureCount())
        For fid = 0 To FeatureCount() - 1
            Polygon(fid).Stream(bw)
        Next
    End Sub

    ''' <summary>
    ''' True only for a geometry that is not a result file, has cross sections, and has no
    ''' obstruction features yet.
    ''' </summary>
    Protected Function NeedToRecompute() As Boolean
        With Geometry
            If .IsResultFile Then Return False
            If .XS.FeatureCount = 0 Then Return False
            Return FeatureCount() = 0
        End With
    End Function

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each fid In args.FeatureIndicesChanged
                SetAutoUpdate(fid, True)
            Next
        End If
    End Sub

    Public Function GetElevation(fid As Integer) As Single
        ' A feature with no stored elevation returns NaN.
        Return FeatureTable.GetSingle(fid, sElevation, Single.NaN)
    End Function

    Public Sub SetElevation(fid As Integer, value As Single)
        FeatureRow(fid)(sElevation) = value
    End Sub

    Public Function GetAutoUpdate(fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, "Auto Update")
    End Function

    Public Sub SetAutoUpdate(fid As Integer, value As Boolean)
        FeatureRow(fid)("Auto Update") = value
    End Sub

    Public Function GetName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Name", "")
    End Function

    Public Sub SetName(fid As Integer, value As String)
        FeatureRow(fid)("Name") = value
    End Sub

End Class
