Imports H5Assist.Identifiers
Imports Utility.Progress

''' <summary>
''' Reference lines of a geometry: named lines across 2D flow areas where flow and water surface are
''' reported. Kept in the geometry file under Geometry/Reference Lines; ComputeConnectivity adds the
''' cells under each line ("Cells": line ID, cell index and the stations the cell covers).
''' </summary>
Public Class RasReferenceLines
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer

    Public Const HDFGroupName As String = "Geometry/Reference Lines"
    Public Const sSA2D As String = "SA-2D"
    Private Const CellsDataset As String = HDFGroupName & "/Cells"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Private ReadOnly _cells As New Dictionary(Of Integer, List(Of MeshFV2D.ProfileCellRange))

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Reference Lines", geometry.SourceFilename)
        Me.Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sSA2D, sSA2D, GetType(String), Nothing, DataColumnViewState.GrayedOut, False)
    End Sub

    Public Function GetSA2DName(fid As Integer) As String
        Return FeatureTable.GetString(fid, sSA2D, "")
    End Function

    ''' <summary>
    ''' The cell ranges under the line from the last ComputeConnectivity, or Nothing.
    ''' </summary>
    Public Function GetCellList(fid As Integer) As List(Of MeshFV2D.ProfileCellRange)
        Dim cells As List(Of MeshFV2D.ProfileCellRange) = Nothing
        _cells.TryGetValue(fid, cells)
        Return cells
    End Function

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If Not hr.ExistsAsGroup(HDFGroupName) Then Return
        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polyline", False, False)
        If hr.ExistsAsDataset(HDFGroupName & "/Attributes") Then ReadManagedColumns(hr, HDFGroupName & "/Attributes")
    End Sub

    ''' <summary>
    ''' An empty layer removes the group, so deleted lines do not come back on reload.
    ''' </summary>
    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If FeatureCount() = 0 Then
            If hw.ExistsAsGroup(HDFGroupName) Then hw.Delete(HDFGroupName)
            Return
        End If
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Polyline")
        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub

    ''' <summary>
    ''' Finds the 2D flow area of every line (the one named in SA-2D, else the one whose perimeter
    ''' holds the line) and the cells under it, and writes them to the geometry file. A line in no
    ''' 2D flow area, or whose cells do not cover it, is reported and makes the result False. Result
    ''' files are left as they are.
    ''' </summary>
    Public Function ComputeConnectivity(Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None
        If FeatureCount() = 0 OrElse Geometry.IsResultFile Then Return True
        Dim d2 = Geometry.D2FlowArea
        Dim allValid = True
        _cells.Clear()
        For fid = 0 To FeatureCount() - 1
            Dim id = "Reference Line " & GetFeatureName(fid).InSingleQuotes
            Dim line = GetPolyline(fid)
            If Not RasMapperLib.Polyline.IsValidPolyline(line) Then
                prog.ReportError(id & " is not a valid Polyline.") : allValid = False : Continue For
            End If
            Dim meshFid = If(d2 Is Nothing, -1, d2.GetFeatureByName(GetSA2DName(fid)))
            If meshFid = -1 AndAlso d2 IsNot Nothing Then
                For i = 0 To d2.FeatureCount() - 1
                    Dim m = d2.Mesh(i)
                    If m IsNot Nothing AndAlso m.Perimeter IsNot Nothing AndAlso m.Perimeter.Contains(line) Then meshFid = i : Exit For
                Next
            End If
            Dim mesh = If(meshFid = -1, Nothing, d2.Mesh(meshFid))
            If mesh Is Nothing Then
                prog.ReportError(id & " does not lie within a 2D Flow Area.") : allValid = False : Continue For
            End If
            FeatureRow(fid)(sSA2D) = d2.GetFeatureName(meshFid)
            Dim cells As New List(Of MeshFV2D.ProfileCellRange)
            Dim offset = 0.0
            For s = 0 To line.SegmentCount() - 1
                Dim seg = line.Segment(s)
                For Each c In mesh.CellsUnderSegment(seg)
                    cells.Add(New MeshFV2D.ProfileCellRange(c.Cell, c.StationStart + offset, c.StationEnd + offset))
                Next
                offset += seg.Length
            Next
            If Math.Abs(cells.Sum(Function(c) c.StationEnd - c.StationStart) - line.Length) > 0.001 Then
                prog.ReportError(id & " does not entirely intersect 2D Flow Area " & d2.GetFeatureName(meshFid).InSingleQuotes) : allValid = False
            End If
            _cells(fid) = cells
        Next
        Using frs As New FeatureTableReloadSuppressor(Me)
            Using hw As New H5Assist.VB.H5Writer(SourceFilename)
                HDFSaveFeatureTable(hw)
                WriteCellsConnectivity(hw)
            End Using
        End Using
        Return allValid
    End Function

    Private Sub WriteCellsConnectivity(hw As H5Assist.VB.H5Writer)
        If hw.ExistsAsDataset(CellsDataset) Then hw.Delete(CellsDataset)
        Dim rows = (From kv In _cells From c In kv.Value Select kv.Key, c).ToList()
        If rows.Count = 0 Then Return
        Dim def As New CompoundTypeDefinition
        def.AddField(Of Integer)("Reference Line ID")
        def.AddField(Of Integer)("Cell Index")
        def.AddField(Of Single)("Station Start")
        def.AddField(Of Single)("Station End")
        hw.Create1DCompoundDataset(CellsDataset, rows.Count, def)
        For Each r In rows
            hw.AddCompoundElement(CellsDataset, r.Key, r.c.Cell, CSng(r.c.StationStart), CSng(r.c.StationEnd))
        Next
    End Sub
End Class
