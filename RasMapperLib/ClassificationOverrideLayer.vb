' Keeps a set of polygons, each tagged with a land-cover classification name, that override a land
' cover layer, and stores them under a group of the geometry's HDF file. Loading and saving go
' through that group: polygons in "Polygon" and the attribute table in "Attributes".
' MergedClassification combines the land cover layer's classifications with the valid names typed
' on the polygons. It caches the result until NotifyDataChanged clears it, so callers that edit
' classifications must call NotifyDataChanged before reading it again.
Option Strict On


Imports System.ComponentModel
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports Geospatial.Vectors
Imports H5Assist.VB
Imports Utility.Extensions

Public Class ClassificationOverrideLayer
    Inherits PolygonFeatureLayer
    Implements IGeometryLayer

    Public Const sClassification As String = "Classification"

    Private _HDFGroupName As String
    Private ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return _HDFGroupName
        End Get
    End Property

    Private _CanRename As Boolean = False

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    ''' <summary>
    ''' Delegate invoked on every access, so the current land cover layer is fetched each time; it
    ''' may return Nothing, which MergedClassification handles.
    ''' </summary>
    Private _getLC As Func(Of LandCoverLayer)
    Public ReadOnly Property LandCover As LandCoverLayer
        Get
            Return _getLC()
        End Get
    End Property

    ''' <summary>
    ''' Nothing means the merge must be rebuilt; only NotifyDataChanged resets it, so edits to
    ''' polygons or land cover are not seen until then.
    ''' </summary>
    Private _mergedClassification As Classification
    Public ReadOnly Property MergedClassification As Classification
        Get
            If _mergedClassification IsNot Nothing Then
                Return CType(_mergedClassification, Classification)
            End If

            ' Only names that pass LandCoverLayer's validity check are merged, and the HashSet has
            ' already removed duplicate names across polygons.
            Dim myIDs = GetValidClassificationNames().ToList()

            Dim baseLC As LandCoverLayer = _getLC()

            ' Without a land cover layer the merge starts empty and holds only the override names.
            If baseLC Is Nothing Then
                _mergedClassification = New Classification()
            Else
                _mergedClassification = New Classification(baseLC.Classification.GetAllClassifications())
            End If

            ' Override names are added after the base classifications, so base entries come first
            ' in the merged set.
            Classification.AddRangeAsAvailableIDs(_mergedClassification, myIDs)
            Return _mergedClassification
        End Get
    End Property

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property


    Public Sub New(geo As RASGeometry, lyrName As String, geoSubFolder As String, getLC As Func(Of LandCoverLayer))
        MyBase.New(lyrName, geo.SourceFilename)
        _Geometry = geo
        _getLC = getLC
        ' Example: geoSubFolder "Overrides" gives "Geometry/Overrides", the parent of both the
        ' Polygon and Attributes paths.
        _HDFGroupName = "Geometry/" & geoSubFolder
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddManagedAttributeColumn(sClassification, sClassification, GetType(String), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' A geometry file without this group has no saved overrides, so the layer is left
        ' unchanged.
        If hr.ExistsAsGroup(HDFGroupName) = False Then Exit Sub

        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polygon", False, False)
        ' Orientation is normalised right after reading, before attributes are attached to the
        ' features.
        Me.EnsurePositivePolygonOrientations()
        Dim attrPath = HDFGroupName & "/Attributes"
        ' The attribute table is optional; without it the polygons load with no classification
        ' values.
        If hr.ExistsAsDataset(attrPath) = True Then Me.ReadManagedColumns(hr, attrPath)
    End Sub


    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer deletes its group, so no stale overrides stay in the file after all
        ' polygons are removed.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If

        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName & "/Polygon")

        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub


    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
    End Sub

    Public Sub NotifyDataChanged()
        _mergedClassification = Nothing
    End Sub

    Private Function GetValidClassificationNames() As HashSet(Of String)
        Dim cNames As New HashSet(Of String)
        For i = 0 To Me.FeatureCount - 1
            Dim sName As String = GetClassification(i)
            If LandCoverLayer.IsValidClassificationName(sName) = True Then
                cNames.Add(sName)
            End If
        Next

        Return cNames
    End Function

    Public Sub SetClassification(fid As Integer, value As String)
        ' Stored trimmed, which matches the trim GetClassification applies on read.
        Me.FeatureRow(fid).Item(sClassification) = value.Trim()
    End Sub

    Public Function GetClassification(fid As Integer) As String
        ' A missing value reads as an empty string, which the validity check then decides on.
        Return Me.FeatureTable.GetString(fid, ClassificationOverrideLayer.sClassification, "").Trim()
    End Function
End Class
