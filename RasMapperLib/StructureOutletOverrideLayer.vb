' Defines an abstract polyline layer of outlet centerlines that belong to the structures of a
' RASGeometry; each feature row points back to its parent structure through the Structure ID
' column. Centerlines and managed attribute columns are read from and written to the HDF group
' named by HDFGroupName, under /Centerline and /Attributes. EnsureConnectivity asks the geometry's
' structure layer to compute mesh-cell connectivity for these outlets. It then writes upstream and
' downstream cell tables into the same group as compound datasets. TimeSeriesOutlet is the
' concrete layer for outlet time series and fixes its name and group path.
Imports RasMapperLib.Interfaces
Imports RasMapperLib.Structures
Imports System.Runtime.CompilerServices
Imports System.ComponentModel

Public MustInherit Class StructureOutletOverrideLayer
    Inherits PolylineFeatureLayer
    Implements Structures.IStructurePolylineLayer
    Implements IGeometryLayer
    Public MustOverride ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName

    ''' <summary>
    ''' Each constant serves as both the key and the display name of a managed attribute column.
    ''' </summary>
    Public Class Cols
        ''' <summary>
        ''' Unique Key to the parent structure on each row
        ''' </summary>
        Public Const StructID As String = "Structure ID"
        Public Const Name As String = "Name"
        Public Const Width As String = "Width"
        Public Const Station As String = "Station"
        Public Const IsDefaultCenterline As String = "Default Centerline"
    End Class

    Public MustOverride Function AddNewElement(parentIndex As Integer, Optional elementName As String = "") As Integer Implements IStructurePolylineLayer.AddNewElement
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True

    Public Sub New(geom As RASGeometry, name As String)
        ' Uses the geometry's source filename, so this layer reads and writes inside the
        ' geometry's HDF file.
        MyBase.New(name, geom.SourceFilename, True)
        _Geometry = geom
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        Me.AddManagedAttributeColumn(Cols.StructID, Cols.StructID, GetType(Integer))
        Me.AddManagedAttributeColumn(Cols.Name, Cols.Name, GetType(String))
        Me.AddManagedAttributeColumn(Cols.Station, Cols.Station, GetType(Single))
        Me.AddManagedAttributeColumn(Cols.Width, Cols.Width, GetType(Single))

        ' The shared structure-polyline columns are inserted between Width and the hidden Default
        ' Centerline column, which fixes the column order.
        Me.InitializeCommonStructurePolylineColumns()

        Me.AddManagedAttributeColumn(Cols.IsDefaultCenterline, Cols.IsDefaultCenterline, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    End Sub

    Protected Overridable Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' Both the group and its Attributes dataset must exist; otherwise the layer stays empty.
        If hr.ExistsAsGroup(HDFGroupName) AndAlso hr.ExistsAsDataset(HDFGroupName & "/Attributes") Then
            HDF5Storage.ReadPolyFeatures(Me, hr, Me.HDFGroupName & "/Centerline")
            Me.ReadManagedColumns(hr, HDFGroupName & "/Attributes")
        Else
            Return
        End If
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' With no features, the whole group is deleted, including the Upstream Cells and
        ' Downstream Cells datasets that EnsureConnectivity writes inside it.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If

        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, Me.HDFGroupName & "/Centerline")
        Me.WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim list As List(Of PlotOption) = MyBase.GetStaticPlotOptions()

        list.Add(New PlotOption("Plot Width", "", False))

        Return list
    End Function

    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements IStructurePolylineLayer.TryGetStructureIndex
        ' Returns -1 when the row has no structure ID.
        Return Me.FeatureTable.GetInteger(fid, Cols.StructID, -1)
    End Function

    Public Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean Implements IStructurePolylineLayer.ShouldProcessGeospatialHwTwConnectivity
        ' A default centerline that has not been turned into a PolylineEditable is skipped; edited
        ' lines and non-default lines are processed.
        Return TypeOf Me.Feature(fID) Is PolylineEditable OrElse Not Me.GetIsDefaultCenterline(fID)
    End Function

    Public Sub SetStructure(fid As Integer, structureFid As Integer)
        Me.FeatureRow(fid)(Cols.StructID) = structureFid
    End Sub

    Public Function GetWidth(fID As Integer) As Single Implements IStructurePolylineLayer.GetWidth
        Return Me.FeatureTable.GetSingle(fID, Cols.Width, Single.NaN)
    End Function

    Public Sub UpdateAssociations(fromStructureFID As Integer, toStructureFID As Integer)
        ' Moves every outlet of one structure to another by rewriting its Structure ID column.
        For Each fid As Integer In Me.FindElementsWithinStructure(fromStructureFID)
            Me.SetStructure(fid, toStructureFID)
        Next
    End Sub

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements IStructurePolylineLayer.GetAssociatedStructureLayer
        Return Geometry.Structures
    End Function

    Public Function EnsureConnectivity(Optional prog As Utility.Progress.ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then
            prog = Utility.Progress.ProgressReporter.None
        End If

        ' Opens its own writer on the layer's file and disposes it once connectivity has been
        ' written.
        Using hw As New H5Assist.VB.H5Writer(SourceFilename)
            Return EnsureConnectivity(hw, prog)
        End Using
    End Function

    Public Function EnsureConnectivity(hw As H5Assist.VB.H5Writer, Optional prog As Utility.Progress.ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then
            prog = Utility.Progress.ProgressReporter.None
        End If

        ' Keeps the feature table from reloading while connectivity is computed and both datasets
        ' are written.
        Using New FeatureTableReloadSuppressor(Me)
            ' On failure it returns False before either dataset is touched, so any earlier
            ' connectivity datasets stay as they were.
            If Not Me.Geometry.Structures.ComputeSetConnectivity(Me, prog) Then
                Return False
            End If

            WriteCellsConnectivity(hw, HDFGroupName & "/Upstream Cells", Function(fID As Integer) Me.GetUSCellList(fID))
            WriteCellsConnectivity(hw, HDFGroupName & "/Downstream Cells", Function(fID As Integer) Me.GetDSCellList(fID))
        End Using

        Return True
    End Function

    Private Sub WriteCellsConnectivity(hw As H5Assist.VB.H5Writer, datasetname As String, getCellList As Func(Of Integer, List(Of MeshFV2D.ProfileCellRange)))
        ' First pass only counts ranges to size the arrays; the second pass fills them.
        ' getCellList is called twice per feature and must give the same list both times.
        Dim numCells As Integer = 0
        For fID As Integer = 0 To Me.FeatureCount - 1
            Dim rngs As List(Of MeshFV2D.ProfileCellRange) = getCellList(fID)
            If rngs IsNot Nothing Then
                numCells += rngs.Count
            End If
        Next

        ' When there are no cells, the old dataset is removed rather than left stale or written
        ' empty.
        If numCells = 0 Then
            If hw.ExistsAsDataset(datasetname) Then
                hw.Delete(datasetname)
            End If
        Else
            ' One row per cell range: outlet 0 with 2 ranges and outlet 1 with 3 gives 5 rows,
            ' with rows 0–1 carrying Outlet ID 0 and rows 2–4 carrying Outlet ID 1.
            Dim structID_DSdata(numCells - 1) As Integer
            Dim outletID_DSdata(numCells - 1) As Integer
            Dim cellIndex_DSdata(numCells - 1) As Integer
            Dim stationStart_DSdata(numCells - 1) As Single
            Dim stationEnd_DSdata(numCells - 1) As Single

            Dim dataIndex As Integer = 0
            For fID As Integer = 0 To Me.FeatureCount - 1
                ' Outlets without a parent structure are written with Structure ID -1.
                Dim structIndex As Integer = Me.TryGetStructureIndex(fID)
                Dim cells As List(Of MeshFV2D.ProfileCellRange) = getCellList(fID)
                If cells IsNot Nothing Then
                    For Each i_cell As MeshFV2D.ProfileCellRange In cells
                        structID_DSdata(dataIndex) = structIndex
                        outletID_DSdata(dataIndex) = fID
                        cellIndex_DSdata(dataIndex) = i_cell.Cell
                        ' Stations are narrowed to Single to match the dataset's field type.
                        stationStart_DSdata(dataIndex) = CSng(i_cell.StationStart)
                        stationEnd_DSdata(dataIndex) = CSng(i_cell.StationEnd)
                        dataIndex += 1
                    Next
                End If
            Next

            ' Field order must match the column indices 0–4 passed to WriteColumn below.
            Dim dsType As New H5Assist.Identifiers.CompoundTypeDefinition
            dsType.AddField(Of Integer)("Structure ID")
            dsType.AddField(Of Integer)("Outlet ID")
            dsType.AddField(Of Integer)("Cell Index")
            dsType.AddField(Of Single)("Station Start")
            dsType.AddField(Of Single)("Station End")

            hw.Create1DCompoundDataset(datasetname, numCells, dsType)
            Using compWr As New H5Assist.VB.CompoundWriter(hw, datasetname, numCells)
                compWr.WriteColumn(0, structID_DSdata)
                compWr.WriteColumn(1, outletID_DSdata)
                compWr.WriteColumn(2, cellIndex_DSdata)
                compWr.WriteColumn(3, stationStart_DSdata)
                compWr.WriteColumn(4, stationEnd_DSdata)
            End Using
        End If
    End Sub

    Public Function GetIsDefaultCenterline(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, Cols.IsDefaultCenterline)
    End Function

    Public Sub SetIsDefaultCenterline(fid As Integer, value As Boolean)
        Me.FeatureRow(fid)(Cols.IsDefaultCenterline) = value
    End Sub

    Public Function GetStation(fid As Integer) As Single
        ' Returns NaN when no station is stored.
        Return Me.FeatureTable.GetSingle(fid, Cols.Station, Single.NaN)
    End Function

    Public Sub SetStation(fid As Integer, value As Single)
        Me.FeatureRow(fid)(Cols.Station) = value
    End Sub
End Class

Public Class TimeSeriesOutlet
    Inherits StructureOutletOverrideLayer

    Public Const sLayerName As String = "Outlet Time Series"

    Public Overrides Property SimpleFeatureTypeName As String = sLayerName
    ''' <summary>
    ''' Resolves to "Geometry/Structures/Outlet Time Series".
    ''' </summary>
    Public Overrides ReadOnly Property HDFGroupName As String = "Geometry/Structures/" & sLayerName
    Public Overrides ReadOnly Property CanEdit As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Sub New(geom As RASGeometry)
        MyBase.New(geom, sLayerName)
    End Sub

    Public Overrides Function AddNewElement(parentIndex As Integer, Optional elementName As String = "") As Integer
        Throw New NotImplementedException
    End Function
End Class
