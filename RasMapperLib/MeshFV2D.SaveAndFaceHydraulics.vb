' Writes a completed 2D mesh into its own HDF group and derives terrain-based products from the
' same cell, face and face-point arrays. SaveMesh writes fixed-width datasets directly.
' Variable-length lists are stored as an info dataset of (start row, count) pairs that index into
' a flat values dataset, using the values writer's RowsWritten as each start. While saving, it
' sorts the faces around each face point by bearing and writes that order back into
' FacePoints(...).Faces, so code that reads those arrays afterwards sees the saved order.
' ComputeInitialElevations seeds cells from fixed points, interpolates along the edges of a TIN
' built from them, then repeatedly calls the wave-fill routine until no cell changes.
Imports Geospatial.GDALAssist
Imports RasMapperLib.Mesh
Imports RasMapperLib.TinHelpers
Imports RasMapperLib.Utilities
Imports Utility.Buffers
Imports Utility.Extensions
Imports Utility.Maybe

Partial Public Class MeshFV2D
    Inherits Feature


#Region "Save to HDF"

    ''' <summary>
    ''' Returns True only when the mesh group exists, its version attribute equals VERSION, and its
    ''' date attribute matches meshDate ignoring case; a missing date reads as "No Date", so it
    ''' matches only a meshDate with that text.
    ''' </summary>
    Public Shared Function ExistsAndIsCurrent(hr As H5Assist.VB.H5Reader, meshname As String, meshDate As String) As Boolean
        Dim sm As String = MakeMeshGroupName(meshname)
        If hr.ExistsAsGroup(sm) Then
            If Not hr.TryReadStringAttributeScalar(sm, sVersion, "") = VERSION Then Return False
            If Not String.Equals(hr.TryReadStringAttributeScalar(sm, sDataDate, "No Date"), meshDate, StringComparison.CurrentCultureIgnoreCase) Then Return False
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub SaveMesh(hw As H5Assist.VB.H5Writer, meshName As String, meshDate As String, Optional prog As Utility.Progress.ProgressReporter = Nothing)
        Dim timer = Stopwatch.StartNew
        If prog Is Nothing Then prog = Utility.Progress.ProgressReporter.None

        ' An incomplete mesh writes nothing and leaves any existing group in the file unchanged.
        If Not IsComplete() Then Exit Sub

        Dim sm As String = MakeMeshGroupName(meshName)
        ' The old group is deleted first so every dataset below is created fresh with the current
        ' counts.
        If hw.ExistsAsGroup(sm) Then hw.Delete(sm)
        hw.CreateGroup(sm)
        hw.WriteAttribute(sm, sVersion, VERSION)
        hw.WriteAttribute(sm, sDataDate, meshDate)

        hw.WriteAttribute(sm, "Extents", _extent.MinXMaxXMinYMaxY)
        hw.WriteAttribute(sm, "Cell Maximum Index", _cellMaximumAreaIndex)
        hw.WriteAttribute(sm, "Cell Maximum Size", _cellMaximumArea)
        hw.WriteAttribute(sm, "Cell Minimum Size", _cellMinimumArea)
        hw.WriteAttribute(sm, "Cell Average Size", _cellAverageArea)

        'Write perimeter
        Using w = New HDFBufferedWriter(Of Double)(hw, sm & "/Perimeter", _perimeter.Count, 2, "Points", {"X", "Y"})
            For n = 0 To _perimeter.Count - 1
                Dim p = _perimeter.PointM(n)
                w.AddRow(p.X, p.Y)
            Next
        End Using

        'save centers of cells
        Using w = New HDFBufferedWriter(Of Double)(hw, sm & "/Cells Center Coordinate", _cells.Count, 2, "Cell", {"X", "Y"})
            For Each c In _cells
                w.AddRow(c.Point.X, c.Point.Y)
            Next
        End Using
        prog.ReportProgress(5)

        'Write faces of cells.
        Using ptsWriter = New HDFBufferedWriter(Of Integer)(hw, sm & "/Cells Face and Orientation Info", _cells.Count, 2, "Cell", {"Starting Index", "Count"})
            Using valueWriter = New HDFBufferedWriter(Of Integer)(hw, sm & "/Cells Face and Orientation Values", 0, 2, "row", {"Face Index", "Orientation"})
                ' Each info row is (values rows already written, face count), so a cell's faces
                ' are the contiguous rows that start there; for example, if earlier cells wrote 40
                ' rows, a three-face cell gets (40, 3) and fills rows 40 to 42.
                For iCell = 0 To _cells.Count - 1
                    Dim cell = _cells(iCell)
                    If cell.Faces IsNot Nothing Then
                        ptsWriter.AddRow(valueWriter.RowsWritten, cell.Faces.Count)
                        For n = 0 To cell.Faces.Count - 1
                            Dim fidx = cell.Faces(n)
                            Dim face = Faces(fidx)
                            ' Orientation is 1 when this cell is the face's cellA and -1
                            ' otherwise; a cell with a single face always gets -1.
                            If cell.Faces.Count = 1 Then
                                valueWriter.AddRow(fidx, -1)
                            Else
                                If face.cellA = iCell Then
                                    valueWriter.AddRow(fidx, 1)
                                Else
                                    valueWriter.AddRow(fidx, -1)
                                End If
                            End If
                        Next
                    End If
                Next
            End Using
        End Using
        prog.ReportProgress(30)

        'Write face points of cells
        Dim maxFacesPerCell As Integer = 3
        ' The dataset width is the largest face count of any cell, and never less than 3; a cell
        ' with fewer entries leaves its remaining slots at -1.
        For Each cell As Mesh.Cell In _cells
            If cell.Faces IsNot Nothing AndAlso cell.Faces.Count > maxFacesPerCell Then
                maxFacesPerCell = cell.Faces.Count
            End If
        Next
        Using w = New HDFBufferedWriter(Of Integer)(hw, sm & "/Cells FacePoint Indexes", _cells.Count, maxFacesPerCell, "Cell", {"Face Point Indexes"})
            Dim FacePointIndexes(maxFacesPerCell - 1) As Integer
            For iCell = 0 To _cells.Count - 1
                Dim c = _cells(iCell)
                ArraySetAllVB(FacePointIndexes, -1)
                If c.Faces IsNot Nothing Then
                    ' A single-face cell stores both endpoints of that face; otherwise each face
                    ' contributes one point, the one GetFPPrev picks relative to this cell, so the
                    ' row lists one point per face in face order.
                    If c.Faces.Count = 1 Then
                        Dim fidx = c.Faces(0)
                        FacePointIndexes(0) = Faces(fidx).fpA
                        FacePointIndexes(1) = Faces(fidx).fpB
                    Else
                        For iface = 0 To c.Faces.Count - 1
                            Dim f = Faces(c.Faces(iface))
                            FacePointIndexes(iface) = f.GetFPPrev(iCell)
                        Next
                    End If
                End If
                w.AddRow(FacePointIndexes)
            Next
        End Using
        prog.ReportProgress(55)

        'Write faces
        Using fpw = New HDFBufferedWriter(Of Integer)(hw, sm & "/Faces FacePoint Indexes", Faces.Count, 2, "Face", {"Face Point A", "Face Point B"})
            Using cw = New HDFBufferedWriter(Of Integer)(hw, sm & "/Faces Cell Indexes", Faces.Count, 2, "Face", {"Cell 0", "Cell 1"})
                Using aw = New HDFBufferedWriter(Of Single)(hw, sm & "/Faces NormalUnitVector and Length", Faces.Count, 3, "Face", {"X Component", "Y Component", "Face Length"})
                    For n = 0 To Faces.Count - 1
                        Dim f = Faces(n)
                        fpw.AddRow(f.fpA, f.fpB)
                        cw.AddRow(f.cellA, f.cellB)
                        Dim segFace = FaceSegment(n)
                        Dim unitNormal = segFace.PerpendicularUnitVector()
                        ' The stored normal is the negation of the segment's
                        ' PerpendicularUnitVector, narrowed to Single along with the segment
                        ' length.
                        aw.AddRow(CSng(-unitNormal.X), CSng(-unitNormal.Y), CSng(segFace.Length))
                    Next
                End Using
            End Using
        End Using
        prog.ReportProgress(63)

        'Write perimeter points for faces
        Using w = New HDFBufferedWriter(Of Integer)(hw, sm & "/Faces Perimeter Info", Faces.Count, 2, "Face", {"Start Index", "Count"})
            Using vw = New HDFBufferedWriter(Of Double)(hw, sm & "/Faces Perimeter Values", 0, 2, "row", {"X", "Y"})
                For iface = 0 To Faces.Count - 1
                    Dim f = Faces(iface)

                    ' Faces without internal points still get an info row whose start is the
                    ' current row count and whose count is 0, so the starts stay in step with the
                    ' values dataset.
                    If f.InternalPoints Is Nothing OrElse f.InternalPoints.Count = 0 Then
                        w.AddRow(vw.RowsWritten, 0)
                    Else
                        w.AddRow(vw.RowsWritten, f.InternalPoints.Count)
                        For Idx = 0 To f.InternalPoints.Count - 1
                            vw.AddRow(f.InternalPoints(Idx).X, f.InternalPoints(Idx).Y)
                        Next
                    End If
                Next
            End Using
        End Using

        'write out FacePoints
        Using w = New HDFBufferedWriter(Of Double)(hw, sm & "/FacePoints Coordinate", FacePoints.Count, 2, "Face Point", {"X", "Y"})
            For Each fp In FacePoints
                w.AddRow(fp.Point.X, fp.Point.Y)
            Next
        End Using
        prog.ReportProgress(80)

        'have to do "FacePoints Cell Info"  and "FacePoints Cell Index Values", because "FPtoFCIndex" can vary in length
        Using w = New HDFBufferedWriter(Of Integer)(hw, sm & "/FacePoints Cell Info", FacePoints.Count, 2, "Face Point", {"Starting Index", "Count"})
            Using vw = New HDFBufferedWriter(Of Integer)(hw, sm & "/FacePoints Cell Index Values", 0, 1, "row", {"Cell Index"})
                For ifp = 0 To FacePoints.Count - 1
                    Dim fp = FacePoints(ifp)
                    Dim celllist = GetCellsAroundFacepoint(ifp)
                    ' The number of cells around a face point varies, so the same (start, count)
                    ' indexing into a flat list is used here.
                    w.AddRow(vw.RowsWritten, celllist.Count)
                    For n = 0 To celllist.Count - 1
                        vw.AddRow(celllist(n))
                    Next
                Next
            End Using
        End Using

        'Write perimeter info for FacePoints
        Using w = New HDFBufferedWriter(Of Integer)(hw, sm & "/FacePoints Is Perimeter", FacePoints.Count, 1, "Face Point", {"Is On Perimeter"})
            For ifp = 0 To FacePoints.Count - 1
                ' CInt of a Boolean in VB gives -1 for True and 0 for False, so perimeter face
                ' points are stored as -1.
                w.AddRow(CInt(FacePointIsPerimeter(ifp)))
            Next
        End Using

        'do the faces around facepoint info
        Dim faro(FacePoints.Count - 1) As List(Of Mesh.FaceAroundFacePoint)

        ' Each face is added to the lists of both of its endpoints. At fpA the forward segment's
        ' bearing is used, and at fpB the reversed segment's bearing, so both bearings are
        ' measured leaving that face point.
        For iface = 0 To Faces.Count - 1
            Dim f = Faces(iface)
            Dim iFpA = f.fpA
            Dim iFpB = f.fpB

            'if needs new list create new lists
            If (faro(iFpA) Is Nothing) Then
                faro(iFpA) = New List(Of Mesh.FaceAroundFacePoint)()
            End If
            If faro(iFpB) Is Nothing Then
                faro(iFpB) = New List(Of Mesh.FaceAroundFacePoint)()
            End If

            'actually add the stuff
            faro(iFpA).Add(New Mesh.FaceAroundFacePoint(iface, -1, FaceSegment(iface).Bearing(), FaceIsPerimeter(iface))) '-1 means face points away from FP
            faro(iFpB).Add(New Mesh.FaceAroundFacePoint(iface, 1, FaceSegmentReversed(iface).Bearing(), FaceIsPerimeter(iface))) '1 means face points toward FP
        Next

        'now sort each list in bearing order and move the perimeter faces to the ends of the list
        For ifp = 0 To FacePoints.Count - 1
            faro(ifp).Sort(AddressOf Mesh.FaceAroundFacePoint.CompareBearings)

            Dim iPerim = 0
            For Each far In faro(ifp)
                If far.isPerimeter Then
                    iPerim += 1
                End If
            Next

            ' Only face points with exactly two perimeter faces are reordered. A pair is swapped
            ' so the first entry matches FacePoints(ifp).Faces(0); longer lists are rotated until
            ' both ends are perimeter faces.
            If iPerim = 2 Then          'need to reorder so the first and last ones are the perimeter
                If faro(ifp).Count = 2 Then
                    Dim FirstFaceIndex As Integer = FacePoints(ifp).Faces(0)        ' this list has property of starting at greatest bearing value and going clockwise (i think)
                    If faro(ifp)(0).faceIndex <> FirstFaceIndex Then
                        Dim tmp = faro(ifp)(0)
                        faro(ifp)(0) = faro(ifp)(1)
                        faro(ifp)(1) = tmp
                    End If
                Else
                    Dim ifar = 0
                    Dim farCount = faro(ifp).Count
                    ' Rotation stops after Count moves even if no arrangement fits; for example,
                    ' [I, P, P, I] becomes [P, P, I, I] and then [P, I, I, P], which stops after
                    ' two moves.
                    Do Until (faro(ifp).First.isPerimeter AndAlso faro(ifp).Last.isPerimeter) Or ifar = farCount
                        faro(ifp).Add(faro(ifp).First)        'put one on the end
                        faro(ifp).RemoveAt(0)
                        ifar += 1
                    Loop
                End If
            End If
        Next


        'Finally, write out the faces around Facepoint data
        Using fw = New HDFBufferedWriter(Of Integer)(hw, sm & "/FacePoints Face and Orientation Info", FacePoints.Count, 2, "Face Point", {"Start Index", "Count"})
            Using vw = New HDFBufferedWriter(Of Integer)(hw, sm & "/FacePoints Face and Orientation Values", 0, 2, "row",
                                                        {"Face Index", "Orientation: '1' means face points toward this facepoint, '-1' means face points away from this facepoint"})
                For ifp = 0 To FacePoints.Count - 1
                    Dim fplist = faro(ifp)
                    Dim startRow As Integer = vw.RowsWritten

                    'need to get something w/ index of cell in GDAL order for the following code to work
                    Dim cellorder = GetCellsAroundFacepoint(ifp)

                    'NOTE!!!! this code implies that the fp.Faces codes are CCW!!!!  Though definitely assumed in code, might break?

                    For Each cell As Integer In cellorder
                        ' The loop stops at the first cell with no counter-clockwise face, so
                        ' the info row written after it counts the value rows actually added.
                        Dim faidx As Integer = FaceCCWOfCell(ifp, cell)  'found
                        If faidx = -1 Then Exit For
                        Dim sidx As Integer = fplist.FirstIndexOf(Function(x) x.faceIndex = faidx)
                        vw.AddRow(faidx, fplist(sidx).faceOrientation)
                    Next
                    ' The count is the number of rows actually added, which may be fewer than the
                    ' number of cells when the loop stops early.
                    fw.AddRow(startRow, vw.RowsWritten - startRow)

                    ' The face point's Faces array is replaced with one of the same length, filled
                    ' in the sorted and rotated order, and the element is assigned back into
                    ' FacePoints.
                    Dim fptmp = FacePoints(ifp)     'horrible hack to make sure FacePoints(idx).Faces is same as points to orientation
                    Dim v(fptmp.Faces.Count - 1) As Integer
                    fptmp.Faces = v
                    For idx = 0 To fplist.Count - 1
                        fptmp.Faces(idx) = fplist(idx).faceIndex
                    Next
                    FacePoints(ifp) = fptmp

                    fplist = Nothing
                Next
            End Using
        End Using
        prog.ReportProgress(100)
        timer.Stop()
    End Sub
#End Region

    ''' <summary>
    ''' Every mesh is stored under this fixed parent path, so saving and the currency check address
    ''' the same group.
    ''' </summary>
    Public Shared Function MakeMeshGroupName(meshname As String) As String
        Return "Geometry/2D Flow Areas/" & meshname
    End Function

    ''' <summary>
    ''' Builds a terrain TIN. Points are the non-virtual cell centers first, then all face points at
    ''' offset NonVirtualCellCount, with Z sampled from trLayer. Each cell becomes a fan of
    ''' triangles from its center to each consecutive pair of its face points, wrapping back to the
    ''' first. With offset 100 and face points [4, 7, 9], cell 0 gives (0,104,107), (0,107,109) and
    ''' (0,109,104).
    ''' </summary>
    Public Function ExportAsTIN(trLayer As TerrainLayer) As Tin
        Dim tinPts As New PointMs(NonVirtualCellCount + FacePointCount)
        For Idx = 0 To NonVirtualCellCount - 1
            Dim cellPt = Cell(Idx).Point
            tinPts.Add(New PointM(cellPt.X, cellPt.Y, 0))
        Next
        For Idx = 0 To FacePointCount - 1
            Dim cellPt = FacePoints(Idx).Point
            tinPts.Add(New PointM(cellPt.X, cellPt.Y, 0))
        Next

        Dim elevs = trLayer.ComputePointElevations(tinPts, True)
        For Idx = 0 To tinPts.Count - 1
            Dim pt = tinPts(Idx)
            pt.Z = elevs(Idx)
            tinPts(Idx) = pt
        Next

        Dim tins As New List(Of TriangleStruct)
        Dim iPoffset = NonVirtualCellCount

        For IdxCell As Integer = 0 To NonVirtualCellCount - 1
            Dim Cell0 = Cell(IdxCell)       'simplest tin would just be created using all the cell centers and facepoints as points
            Dim cellFPs = CellFacePoints(IdxCell)
            For idx = 0 To cellFPs.Count - 1
                Dim idx1 = cellFPs(idx)
                Dim idx2 As Integer
                If idx = cellFPs.Count - 1 Then
                    idx2 = cellFPs(0)
                Else
                    idx2 = cellFPs(idx + 1)
                End If
                Dim ts As New TriangleStruct
                ts.AssignPoints(IdxCell, iPoffset + idx1, iPoffset + idx2)
                tins.Add(ts)
            Next
        Next
        ' Edge and adjacency data are computed before returning, so callers get a TIN ready for
        ' traversal.
        Dim newtin = New Tin(tinPts, tins.ToArray)
        newtin.ComputeEdgesAndAdjacentTriangles()
        Return newtin
    End Function

    Public Function GetSingleFaceProfile(terrain As TerrainLayer, faceIdx As Integer, faceProfileFilterTol As Single) As Profile
        ' A single face goes through the general routine as a one-element index array, and the
        ' first profile is returned.
        Return ComputeFaceProfiles({faceIdx}, terrain, faceProfileFilterTol).First
    End Function
    Public Function ComputeFaceProfiles(terrain As TerrainLayer, faceProfileFilterTol As Single, Optional reporter As Utility.Progress.ProgressReporter = Nothing) As Profile()
        Return ComputeFaceProfiles(Enumerable.Range(0, Faces.Count).ToArray, terrain, faceProfileFilterTol, reporter)
    End Function
    ''' <summary>
    ''' This is NOT thread safe!
    ''' </summary>
    Public Function ComputeFaceProfiles(faceIndexes() As Integer,
            terrain As TerrainLayer, faceProfileFilterTol As Single,
            Optional reporter As Utility.Progress.ProgressReporter = Nothing) As Profile()
        ' Progress is split: building the face polylines reports into the first 20 percent, and
        ' terrain profiling into the remaining 80.
        If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None
        Dim rampFaces = reporter.WithProgressModifier(0, 0.2F)

        Dim FaceLines As New List(Of Polyline)(faceIndexes.Length)
        Dim mod20 = Utilities.Math.ProgressMod(faceIndexes.Count)
        For iFaceCnt = 0 To faceIndexes.Count - 1
            ' Progress is reported only every mod20-th face to limit reporting calls.
            If (iFaceCnt Mod mod20) = 0 Then
                rampFaces.ReportProgress(CInt(100 * iFaceCnt / faceIndexes.Count))
            End If

            Dim iface As Integer = faceIndexes(iFaceCnt)
            FaceLines.Add(Me.FacePolyline(iface))
        Next
        rampFaces.ReportProgress(100)

        Dim rampProfiles = reporter.WithProgressModifier(20, 0.8F)
        Return terrain.ComputeProfiles(FaceLines, faceProfileFilterTol, rampProfiles, True)
    End Function

    ''' <summary>
    ''' Returns DefaultMannN unless the group has a "Manning's n" attribute, in which case that
    ''' value is read instead.
    ''' </summary>
    Public Shared Function ManningsN(hr As H5Assist.VB.H5Reader, d2FlowNameGroup As String) As Single
        Dim n As Single = DefaultMannN
        Dim allAttributes As List(Of String) = hr.GetAttributeNames(d2FlowNameGroup)
        If allAttributes IsNot Nothing AndAlso allAttributes.Contains("Manning's n") Then
            hr.ReadAttributeScalar(d2FlowNameGroup, "Manning's n", n)
        End If
        Return n
    End Function

    ''' <summary>
    ''' The table's X values are areas and its Y values are elevations. The first row at or above ws
    ''' supplies the top width from InverseSlope, and area is the previous row's area plus that
    ''' width times the depth above the previous row.
    ''' </summary>
    Public Sub ComputeFaceAreaAndTopWidth(ws As Single, faceLength As Single, areaTable As Point2DCollection,
                                                     ByRef area As Single, ByRef topWidth As Single)
        For Idx = 1 To areaTable.Count - 1
            If areaTable(Idx).Y >= ws Then
                topWidth = areaTable.InverseSlope(Idx)
                area = areaTable(Idx - 1).X + topWidth * (ws - areaTable(Idx - 1).Y)
                Return
            End If
        Next

        ' Above the table, the face length becomes the top width and the area is extrapolated from
        ' the last row; for example, last row (50, 14), face length 30 and ws 15 give area 50 + 30
        ' × 1 = 80.
        topWidth = faceLength
        area = areaTable.Last.X + topWidth * (ws - areaTable.Last.Y)
    End Sub

    ''' <summary>
    ''' Linearly interpolates wetted perimeter (X) against elevation (Y); for example, rows (0, 10)
    ''' and (8, 12) with ws 11 give wgt 0.5 and a result of 4. Above the table, the last perimeter
    ''' is returned unchanged.
    ''' </summary>
    Public Function ComputeFacePerimeter(ws As Single, perimeterTable As Point2DCollection) As Single
        For Idx = 1 To perimeterTable.Count - 1
            If perimeterTable(Idx).Y >= ws Then
                Dim wgt As Single = (ws - perimeterTable(Idx - 1).Y) / (perimeterTable(Idx).Y - perimeterTable(Idx - 1).Y)
                Return perimeterTable(Idx - 1).X * (1 - wgt) + perimeterTable(Idx).X * wgt
            End If
        Next
        Return perimeterTable.Last.X
    End Function


    Public Function ComputeInitialElevations(geometry As RASGeometry, FixedPoints As List(Of PointCellElev)) As Single()
        Dim doneCellIdx(_cells.Count - 1) As Boolean 'indicates whether the idx'd cell has been set with an elevation
        Dim cellElevs(_cells.Count - 1) As Single
        ' Single.MaxValue marks a cell with no elevation yet; later steps fill only cells that
        ' still hold it.
        ArraySetAllVB(cellElevs, Single.MaxValue)

        'set known point elevs
        Dim fpts As New PointMs
        For Each pce In FixedPoints
            fpts.Add(pce.Point.X, pce.Point.Y, pce.Elevation)
            cellElevs(pce.CellIndex) = pce.Elevation
        Next

        'set up to make some faces unuseable because they have ineffective SA2DStructures attached.
        Dim FaceWithStructuresMinimum(Faces.Count - 1) As Single
        ' A neighbor's elevation can cross a face only when it is above that face's minimum. Faces
        ' along internal, non-bridge SA2D structures are raised to Single.MaxValue, so no value
        ' ever crosses them.
        For iface = 0 To Faces.Count - 1
            FaceWithStructuresMinimum(iface) = Faces(iface).MinimumElevation
        Next

        With geometry.SA2DStructures
            For Each psFid In .FilteredFIDS
                If .GetIsInternal(psFid) AndAlso Not .GetIsBridge(psFid) Then
                    Dim psGeometry = .GetPolyline(psFid)
                    Dim faceList As List(Of Tuple(Of Integer, Boolean)) = FacesAlongPolyline(psGeometry)
                    For Each tup In faceList
                        FaceWithStructuresMinimum(tup.Item1) = Single.MaxValue
                    Next
                End If
            Next
        End With

        'interpolate known elevation points to cells that are on a line between known points
        Dim snapTolerance = 0.000001
        ' A Delaunay TIN of the fixed points gives straight edges between known points, and cells
        ' lying on those edges are interpolated below.
        Dim sin = New DelaunayTINFactory(snapTolerance)
        Dim fixtin = sin.ComputeTIN(Nothing, Nothing, fpts, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, Double.NaN, False)

        'cells that already have an elevation are not replaced by this process
        For iTri = 0 To fixtin.Triangles.Count - 1
            ' Shared edges appear in two triangles; the ptA1 < ptB test visits each edge only
            ' once.
            For ptA0 = 0 To 2
                Dim ptA1 = fixtin.Triangles(iTri).AdjacentPointIdx(ptA0)
                Dim ptB = fixtin.TrianglePointAfterPoint(iTri, ptA1)
                If ptA1 < ptB Then
                    Dim s = fixtin.Edge(iTri, ptA0)
                    If s.HasZ Then
                        Dim sfpts As New PointMs(s)
                        Dim psGeometry = New Polyline(sfpts)
                        Dim cellList = CellsUnderPolyline(psGeometry, True)
                        ' More than two cells are needed so that at least one interior cell lies
                        ' between the end cells.
                        If cellList.Count > 2 Then
                            'get face between cells and make sure that face * is not * disabled by SA2D feature
                            Dim goodElevs As Boolean = True
                            Dim faceElevs(cellList.Count - 2) As Single
                            For i = 0 To cellList.Count - 2
                                Dim cellA = cellList(i).Cell
                                Dim cellB = cellList(i + 1).Cell
                                Dim iFace As Integer = GetFaceBetweenCells(cellA, cellB)
                                ' Consecutive cells with no shared face are accepted only when
                                ' they share a face point; otherwise the whole edge is rejected.
                                If iFace = -1 Then      'no face between the cells, which is ok only if they share a facepoint
                                    If GetCommonFacePoint(cellA, cellB) = -1 Then
                                        goodElevs = False
                                        Exit For
                                    End If
                                    Dim iFpFraction As Double
                                    ' The elevation recorded for step i is the edge's Z at the
                                    ' point nearest cell i's center, so each interior cell gets
                                    ' the value at its own projection onto the edge.
                                    s.NearestPoint(_cells(cellA).Point.ToPointM, iFpFraction)
                                    faceElevs(i) = s.ZAtFraction(iFpFraction)
                                Else
                                    Dim iFaceFraction As Double
                                    s.NearestPoint(_cells(cellA).Point.ToPointM, iFaceFraction)
                                    faceElevs(i) = s.ZAtFraction(iFaceFraction)
                                    ' One blocked face, or one whose interpolated elevation does
                                    ' not exceed its minimum, discards the whole edge.
                                    If faceElevs(i) <= FaceWithStructuresMinimum(iFace) Then
                                        goodElevs = False
                                        Exit For        'currently this will exit on first face that is not good
                                    End If
                                End If
                            Next
                            If goodElevs Then
                                'interpolate and set ordinate value
                                For i = 1 To cellList.Count - 2     'skip first and last one because those values are very valid and give single cell on pline i think.
                                    Dim iCell = cellList(i).Cell
                                    If cellElevs(iCell) = Single.MaxValue Then
                                        cellElevs(iCell) = faceElevs(i)
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next
        Next

        Dim anyChange As Integer
        Dim sCount As Integer = 0
        ' Each pass advances the filled region by about one ring of cells; passes stop when
        ' nothing changes or after one pass per cell.
        Do
            anyChange = ComputeInitialElevations_WaveFill(cellElevs, FaceWithStructuresMinimum, doneCellIdx)
            If anyChange = 0 Or sCount = _cells.Count Then Exit Do
            sCount += 1
        Loop

        'set all not-set cells, which indicate unreachable cells, to NaN
        For idx = 0 To _cells.Count - 1
            If cellElevs(idx) = Single.MaxValue Then
                cellElevs(idx) = Single.NaN
            End If
        Next

        Return cellElevs
    End Function

    ''' <summary>
    ''' Marks, then fills, cells without an elevation that have at least one set neighbor across a
    ''' face whose minimum that neighbor exceeds. Marking uses only values present before this call,
    ''' but the averages may also count neighbors filled earlier in the same loop. Returns the
    ''' number of cells filled.
    ''' </summary>
    Private Function ComputeInitialElevations_WaveFill(Elev() As Single, FaceWithStructuresMinimum() As Single, setCell As Boolean()) As Integer

        'only recompute on next wavefront ... find all cells with elevs from previous calculations that touch cells w/o, set flag....
        ArraySetAllVB(setCell, False)
        For idx = 0 To _cells.Count - 1
            If Elev(idx) = Single.MaxValue Then
                For Each fidx In _cells(idx).Faces       'just setting up toCalculate flags.  This will allow face to have bad elevation values
                    Dim jidx = Faces(fidx).OtherCell(idx)
                    If Elev(jidx) < Single.MaxValue Then
                        If Elev(jidx) > FaceWithStructuresMinimum(fidx) Then
                            setCell(idx) = True
                        End If
                    End If
                Next
            End If
        Next

        Dim numChanged As Integer = 0
        For idx = 0 To _cells.Count - 1
            If setCell(idx) Then
                'compute an interpolated value from legit neighbors. 
                Dim cellCount As Integer = 0
                Dim elevSum As Single = 0
                For Each fidx In _cells(idx).Faces
                    Dim jidx = Faces(fidx).OtherCell(idx)
                    If Elev(jidx) < Single.MaxValue Then
                        If Elev(jidx) > FaceWithStructuresMinimum(fidx) Then
                            cellCount += 1
                            elevSum += Elev(jidx)
                        End If
                    End If
                Next
                ' cellCount is at least 1 here, because the neighbor that caused the mark still
                ' qualifies; for example, neighbors at 10 and 12 average to 11.
                Elev(idx) = elevSum / cellCount
                numChanged += 1
            End If
        Next
        Return numChanged
    End Function

    ''' <summary>
    ''' Inverse face lengths are computed once from the face polylines and reused until
    ''' FaceInvLengths is cleared.
    ''' </summary>
    Public Sub EnsureFaceInvLengths()
        If FaceInvLengths Is Nothing Then
            FaceInvLengths = New Single(Faces.Count - 1) {}
            For Idx As Integer = 0 To Faces.Count - 1
                FaceInvLengths(Idx) = 1.0F / CSng(FacePolyline(Idx).Length)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds the normal of every face of the cell, then calls Complete before returning the
    ''' coefficient.
    ''' </summary>
    Private Function GetCellVelocityCoef(cidx As Integer) As FaceVelocityCoef
        Dim v As New FaceVelocityCoef()
        For Each fidx In _cells(cidx).Faces
            v.AddFaceNormal(FaceNormal(fidx))
        Next
        v.Complete()
        Return v
    End Function

    ''' <summary>
    ''' Readiness for velocity computation currently means only that the face velocity parameters
    ''' exist.
    ''' </summary>
    Public Sub EnsureVelocityComputesReady()
        EnsureFaceVelocityParameters()
    End Sub
End Class
