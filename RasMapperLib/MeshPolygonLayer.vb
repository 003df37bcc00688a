' Base for 2D mesh polygon layers such as perimeters, storing per-polygon cell spacing, cell
' shift, a hexagon option and a hidden default-name flag as attribute columns. Subclasses supply
' the HDF group name. Polygons and managed columns are read from and written to "<group>/Polygon"
' and "<group>/Attributes". An empty layer deletes its group when saved.
Imports System.Collections.Concurrent

Public MustInherit Class MeshPolygonLayer : Inherits PolygonFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Set only by the protected constructor; the public name-only constructor leaves it Nothing.
    ''' </summary>
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public MustOverride ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName


    Protected Sub New(lyrName As String, geometry As RASGeometry)
        MyBase.New(lyrName, geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Managed columns are the ones the save path writes to the Attributes dataset; the hexagon
        ' and default-name columns are added as plain attribute columns.
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)

        ' The spacing, shift and hexagon columns share this group so they appear together.
        Dim dg As New DataColumnGroup("Cell Spacing", True)
        AddManagedAttributeColumn(sCellSizeX, "Spacing dx", GetType(Single), dg, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sCellSizeY, "Spacing dy", GetType(Single), dg, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sCellShiftX, "Shift dx", GetType(Single), dg, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sCellShiftY, "Shift dy", GetType(Single), dg, DataColumnViewState.FreeRange, False)
        AddAttributeColumn(sGenerateHexagon, GetType(Boolean), dg, DataColumnViewState.FreeRange)
        AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    End Sub

    Public Overridable Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' A missing group leaves the layer untouched rather than failing.
        If hr.ExistsAsGroup(HDFGroupName) Then
            HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName + "/Polygon", False, False)
            ' Orientation is normalised right after reading, before any attributes are attached.
            EnsurePositivePolygonOrientations()
            Dim attr As String = HDFGroupName + "/Attributes"
            If hr.ExistsAsDataset(attr) Then
                ReadManagedColumns(hr, attr)
            End If
            ' After loading, every feature is marked as not default-named and not hexagonal,
            ' whatever the file held.
            For i As Integer = 0 To FeatureCount() - 1
                SetIsDefaultName(i, False)
                SetGenerateAsHexagon(i, False)
            Next
        End If
    End Sub

    Public Overridable Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer deletes its group so no earlier polygons remain in the file.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
        Else
            hw.CreateGroup(HDFGroupName)
            HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName + "/Polygon")
            WriteManagedColumns(hw, HDFGroupName + "/Attributes")
        End If
    End Sub
    ''' <summary>
    ''' Same as HDFSaveFeatureTable but writes polygons only, without the Attributes dataset.
    ''' </summary>
    Public Sub HDFSaveFeatureTable_503(hw As H5Assist.VB.H5Writer)
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
        Else
            hw.CreateGroup(HDFGroupName)
            HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName + "/Polygon")
        End If
    End Sub


    Public Const sCellSizeX As String = "Cell Size X"
    Public Const sCellSizeY As String = "Cell Size Y"
    Public Const sCellShiftX As String = "Cell Shift DX"
    Public Const sCellShiftY As String = "Cell Shift DY"
    Const sGenerateHexagon As String = "Generate as Hexagon"

    ''' <summary>
    ''' Returns only the X spacing; a missing value comes back as NaN.
    ''' </summary>
    Public Function GetCellSize(fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, sCellSizeX, Single.NaN)
    End Function
    ''' <summary>
    ''' Sets X and Y to the same value, giving square cells; SetCellSize(2, 50) followed by
    ''' GetCellSize2D(2) returns (50, 50).
    ''' </summary>
    Public Sub SetCellSize(fid As Integer, cellSize As Single)
        FeatureRow(fid).Item(sCellSizeX) = cellSize
        FeatureRow(fid).Item(sCellSizeY) = cellSize
    End Sub

    ''' <summary>
    ''' Each component defaults to NaN independently, so one axis can be set while the other is
    ''' missing.
    ''' </summary>
    Public Function GetCellSize2D(fid As Integer) As Point2D
        Return New Point2D(FeatureTable().GetSingle(fid, sCellSizeX, Single.NaN),
            FeatureTable().GetSingle(fid, sCellSizeY, Single.NaN))
    End Function
    Public Sub SetCellSize2D(fid As Integer, cellSizeX As Single, cellSizeY As Single)
        FeatureRow(fid).Item(sCellSizeX) = cellSizeX
        FeatureRow(fid).Item(sCellSizeY) = cellSizeY
    End Sub


    ''' <summary>
    ''' Reads the flag through the feature table; HDFLoadFeatureTable sets it to False for every
    ''' loaded feature.
    ''' </summary>
    Public Function GetGenerateAsHexagon(fid As Integer) As Boolean
        Return FeatureTable().GetBoolean(fid, sGenerateHexagon)
    End Function
    Public Sub SetGenerateAsHexagon(fid As Integer, value As Boolean)
        FeatureRow(fid).Item(sGenerateHexagon) = value
    End Sub

    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True
    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return FeatureTable().GetBoolean(fid, sIsDefaultName)
    End Function

    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        FeatureRow(fid).Item(sIsDefaultName) = value
    End Sub

End Class
