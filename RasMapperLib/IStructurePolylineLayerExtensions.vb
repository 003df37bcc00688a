Imports System.Runtime.CompilerServices
Imports H5Assist.Identifiers
Imports RasMapperLib.Structures

''' <summary>
''' What the polyline layers of structure elements (culvert barrels, gate openings, pumps, outlets)
''' share: the upstream and downstream cells under each element's ends, its width from its group,
''' and the connectivity tables written from those cells.
''' </summary>
Public Module IStructurePolylineLayerExtensions
    Private Const sUSCells As String = "Upstream Cells", sDSCells As String = "Downstream Cells"

    ''' <summary>
    ''' Adds the in-memory columns that hold each element's upstream and downstream cell ranges.
    ''' </summary>
    <Extension()>
    Public Sub InitializeCommonStructurePolylineColumns(lyr As FeatureLayer)
        lyr.AddAttributeColumn(sUSCells, GetType(List(Of MeshFV2D.ProfileCellRange)), Nothing, DataColumnViewState.Invisible)
        lyr.AddAttributeColumn(sDSCells, GetType(List(Of MeshFV2D.ProfileCellRange)), Nothing, DataColumnViewState.Invisible)
    End Sub

    <Extension()>
    Public Function GetUSCellList(lyr As FeatureLayer, fid As Integer) As List(Of MeshFV2D.ProfileCellRange)
        Return GetCellList(lyr, fid, sUSCells)
    End Function

    <Extension()>
    Public Function GetDSCellList(lyr As FeatureLayer, fid As Integer) As List(Of MeshFV2D.ProfileCellRange)
        Return GetCellList(lyr, fid, sDSCells)
    End Function

    <Extension()>
    Public Sub SetUSCellList(lyr As FeatureLayer, fid As Integer, cells As List(Of MeshFV2D.ProfileCellRange))
        lyr.FeatureRow(fid)(sUSCells) = If(cells, CObj(DBNull.Value))
    End Sub

    <Extension()>
    Public Sub SetDSCellList(lyr As FeatureLayer, fid As Integer, cells As List(Of MeshFV2D.ProfileCellRange))
        lyr.FeatureRow(fid)(sDSCells) = If(cells, CObj(DBNull.Value))
    End Sub

    Private Function GetCellList(lyr As FeatureLayer, fid As Integer, column As String) As List(Of MeshFV2D.ProfileCellRange)
        Dim v = lyr.FeatureRow(fid)(column)
        Return If(IsDBNull(v), Nothing, TryCast(v, List(Of MeshFV2D.ProfileCellRange)))
    End Function

    ''' <summary>
    ''' The segment across the element's upstream end: through the first point of its centerline,
    ''' square to the first segment, as long as the element is wide. A null segment when the line or
    ''' width is invalid.
    ''' </summary>
    <Extension()>
    Public Function GetUSSegment(Of T As {PolylineFeatureLayer, IStructurePolylineLayer})(lyr As T, fid As Integer) As SegmentM
        Dim line = lyr.Polyline(fid)
        If Not RasMapperLib.Polyline.IsValidPolyline(line) Then Return SegmentM.NullSegment()
        Dim pts = line.Points
        Return CrossSegment(pts(0), pts(1), lyr.GetWidth(fid))
    End Function

    ''' <summary>
    ''' The segment across the element's downstream end (see GetUSSegment).
    ''' </summary>
    <Extension()>
    Public Function GetDSSegment(Of T As {PolylineFeatureLayer, IStructurePolylineLayer})(lyr As T, fid As Integer) As SegmentM
        Dim line = lyr.Polyline(fid)
        If Not RasMapperLib.Polyline.IsValidPolyline(line) Then Return SegmentM.NullSegment()
        Dim pts = line.Points
        Dim n = pts.Count
        Return CrossSegment(pts(n - 1), pts(n - 2), lyr.GetWidth(fid))
    End Function

    Private Function CrossSegment(endPt As PointM, nextPt As PointM, width As Single) As SegmentM
        Dim dx = nextPt.X - endPt.X, dy = nextPt.Y - endPt.Y
        Dim len = Math.Sqrt(dx * dx + dy * dy)
        If len = 0 OrElse Single.IsNaN(width) OrElse width <= 0 Then Return SegmentM.NullSegment()
        Dim hx = -dy / len * width / 2, hy = dx / len * width / 2
        Return New SegmentM(New PointM(endPt.X - hx, endPt.Y - hy), New PointM(endPt.X + hx, endPt.Y + hy))
    End Function

    ''' <summary>
    ''' An opening's width is its group's width; NaN without a group.
    ''' </summary>
    <Extension()>
    Public Function GetWidthFromGroup(lyr As IOpeningLayer, fid As Integer) As Single
        Dim groupFid = lyr.TryGetGroupIndex(fid)
        Dim groups = lyr.GetAssociatedGroupLayer()
        If groupFid < 0 OrElse groups Is Nothing Then Return Single.NaN
        Return groups.GetWidth(groupFid)
    End Function

    ''' <summary>
    ''' The features of the layer that belong to the given structure.
    ''' </summary>
    <Extension()>
    Public Function FindElementsWithinStructure(Of T As {FeatureLayer, IStructureElementLayer})(lyr As T, structureIndex As Integer) As List(Of Integer)
        Return Enumerable.Range(0, lyr.FeatureCount).Where(Function(fid) lyr.TryGetStructureIndex(fid) = structureIndex).ToList()
    End Function

    ''' <summary>
    ''' The openings of the layer that belong to the given group.
    ''' </summary>
    <Extension()>
    Public Function FindElementsWithinGroup(Of T As {FeatureLayer, IOpeningLayer})(lyr As T, groupIndex As Integer) As List(Of Integer)
        Return Enumerable.Range(0, lyr.FeatureCount).Where(Function(fid) lyr.TryGetGroupIndex(fid) = groupIndex).ToList()
    End Function

    ''' <summary>
    ''' One row per cell range of every opening, tagged with its structure, group and opening IDs.
    ''' With no ranges the dataset is removed, so an old one does not outlive its connectivity.
    ''' </summary>
    <Extension()>
    Public Sub WriteCellsConnectivity(Of T As {FeatureLayer, IOpeningLayer})(lyr As T, hw As H5Assist.VB.H5Writer, datasetName As String,
                                      structureIdName As String, groupIdName As String, elementIdName As String,
                                      getCellList As Func(Of Integer, List(Of MeshFV2D.ProfileCellRange)))
        Dim rows As New List(Of Object())
        For fid = 0 To lyr.FeatureCount - 1
            Dim cells = getCellList(fid)
            If cells Is Nothing Then Continue For
            Dim sIdx = lyr.TryGetStructureIndex(fid), gIdx = lyr.TryGetGroupIndex(fid)
            For Each c In cells
                rows.Add({sIdx, gIdx, fid, c.Cell, CSng(c.StationStart), CSng(c.StationEnd)})
            Next
        Next
        If hw.ExistsAsDataset(datasetName) Then hw.Delete(datasetName)
        If rows.Count = 0 Then Return
        Dim def As New CompoundTypeDefinition
        def.AddField(Of Integer)(structureIdName)
        def.AddField(Of Integer)(groupIdName)
        def.AddField(Of Integer)(elementIdName)
        def.AddField(Of Integer)("Cell Index")
        def.AddField(Of Single)("Station Start")
        def.AddField(Of Single)("Station End")
        hw.Create1DCompoundDataset(datasetName, rows.Count, def)
        For Each r In rows
            hw.AddCompoundElement(datasetName, r)
        Next
    End Sub
End Module
