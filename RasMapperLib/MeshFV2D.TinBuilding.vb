' Builds and checks the triangulated and polygon forms of a 2D finite-volume mesh: a consistency
' check over the cell, face and facepoint cross-references, a lazy cache of which cells are
' axis-aligned squares, reading of per-cell minimum elevations from HDF, and Delaunay TIN
' construction around the cell centers. Both TIN paths triangulate the centers inside an enlarged
' extent, collect the duplicate-point indexes the factory reports, and validate them. The second
' path also gives each triangle to the cell whose center it touches (TrianglePass). It then hands
' unowned triangles to the nearest bordering cell without crossing breakline edges
' (NeutralizeRecursive, NeutralizeTriangles, Floodfill), and merges each cell's triangles into a
' boundary ring. These steps share blocked edges as a per-triangle bitmask where 1, 2 and 4 block
' the edges toward neighbors at0, at1 and at2.
Imports System.Collections.Generic
Imports H5Assist.VB
Imports RasMapperLib.TinHelpers
Imports System.Collections
Imports System.Drawing
Imports Utility
Imports RasMapperLib.HDF

Partial Public Class MeshFV2D
    Inherits Feature

    ''' <summary>
    ''' Returns False at the first broken cross-reference and True only if every check passes; it
    ''' does not say which check failed. A cellA or cellB of -1 means there is no cell on that side
    ''' of the face, and that side is skipped.
    ''' </summary>
    Public Function SanityCheck() As Boolean

        ' Forward direction: each face listed by a cell must name that cell as one of its two
        ' sides.
        For cidx As Integer = 0 To _cells.Count - 1
            Dim c = _cells(cidx)
            For Each f In c.Faces
                Dim fa = Faces(f)
                If fa.cellA <> cidx AndAlso
                        fa.cellB <> cidx Then Return False
            Next
        Next

        ' Reverse direction: each face's cells and both of its facepoints must list that face
        ' back.
        For i As Integer = 0 To Faces.Count - 1
            Dim fa = Faces(i)
            If fa.cellA <> -1 Then
                Dim ca = _cells(fa.cellA)
                Dim found As Boolean = False
                For Each f In ca.Faces
                    If f = i Then found = True
                Next
                If Not found Then Return False
            End If
            If fa.cellB <> -1 Then
                Dim cb = _cells(fa.cellB)
                Dim found As Boolean = False
                For Each f In cb.Faces
                    If f = i Then found = True
                Next
                If Not found Then Return False
            End If

            'fpA and fpB cannot be -1. right???

            Dim fpA = FacePoints(fa.fpA)
            Dim fpB = FacePoints(fa.fpB)

            Dim fpAHasFace As Boolean = False
            For Each fp In fpA.Faces
                If fp = i Then fpAHasFace = True
            Next
            If Not fpAHasFace Then Return False

            Dim fpBHasFace As Boolean = False
            For Each fp In fpB.Faces
                If fp = i Then fpBHasFace = True
            Next
            If Not fpBHasFace Then Return False

        Next

        'Validate that facepoints only have a given facepoint once.
        For ifp As Integer = 0 To FacePoints.Count - 1
            Dim fp = FacePoints(ifp)
            ' Distinct compares face indexes, so a facepoint that lists face 7 twice among three
            ' entries gives 3 against 2 and fails.
            Dim distinctFaceCount = fp.Faces.Distinct.Count
            If fp.Faces.Count <> distinctFaceCount Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Hands the three shared collections to the renderer's mesh math in the order cells,
    ''' facepoints, faces.
    ''' </summary>
    Public Sub LoadTo(meshMath As Render.MeshMath)
        meshMath.SetCells(_cells)
        meshMath.SetFacepoints(FacePoints)
        meshMath.SetFaces(Faces)
    End Sub

    ''' <summary>
    ''' This override adds only the cell center points and the perimeter to the hash, so faces and
    ''' facepoints do not enter it here.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As Utilities.Hash)
        hash.Add(_cells.Select(Function(cell) cell.Point).ToArray)
        Perimeter.MD5HashAppend(hash)
    End Sub

    ''' <summary>
    ''' Builds the dataset path for per-cell minimum elevations under the mesh group path;
    ''' GetCellMinimum uses it both to test that the dataset exists and to open it.
    ''' </summary>
    Public Shared Function CellMinimumDatset(meshgroup As String) As String
        Return meshgroup & "/Cells Minimum Elevation"
    End Function

    ''' <summary>
    ''' returns true of cellMinimum passed in was read in successfully.
    ''' </summary>
    Public Shared Function GetCellMinimum(hr As H5Reader, meshgroup As String, ByRef cellMinimum() As Single) As Boolean
        ' The caller must size cellMinimum beforehand, one entry per cell. A Nothing array returns
        ' False without touching the file, and a missing dataset also returns False.
        If cellMinimum Is Nothing Then Return False
        Dim success As Boolean = False
        If hr.ExistsAsDataset(CellMinimumDatset(meshgroup)) Then
            'Use buffered reader here:
            Using hbr As New HDFBufferedReader(Of Single)(hr, CellMinimumDatset(meshgroup))
                ' Entries 0 to Count - 1 are filled one row at a time from the leading rows. If
                ' the row-count test fails, nothing is read and the array keeps its incoming
                ' values.
                If hbr.Rows > cellMinimum.Count Then
                    For i = 0 To cellMinimum.Count - 1
                        hbr.ReadRow(cellMinimum(i))
                    Next
                    success = True
                Else
                    success = False
                End If
            End Using
        End If
        Return success
    End Function

    ''' <summary>
    ''' The cache is built only while SquareCells is Nothing, so cells changed afterwards are not
    ''' reflected until SquareCells is cleared.
    ''' </summary>
    Public Sub EnsureSquareCellsCached()
        If SquareCells Is Nothing Then
            SquareCells = New BitArray(_cells.Count)
            For cidx = 0 To _cells.Count - 1
                SquareCells(cidx) = IsCellSquare(cidx)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Cells with any face count other than four return False at once; the four corners are taken
    ''' from CellFacePoints in their listed order.
    ''' </summary>
    Private Function IsCellSquare(cidx As Integer) As Boolean
        If _cells(cidx).Faces.Count <> 4 Then Return False

        Dim cfp = CellFacePoints(cidx)
        Dim fpA = FacePoints(cfp(0))
        Dim fpB = FacePoints(cfp(1))
        Dim fpC = FacePoints(cfp(2))
        Dim fpD = FacePoints(cfp(3))

        Dim maxx As Double, maxy As Double, minx As Double, miny As Double
        Utilities.Math.ArrayMaxMin({fpA.Point.X, fpB.Point.X, fpC.Point.X, fpD.Point.X}, maxx, minx)
        Utilities.Math.ArrayMaxMin({fpA.Point.Y, fpB.Point.Y, fpC.Point.Y, fpD.Point.Y}, maxy, miny)

        ' The minimum is subtracted in Double before converting to Single, so small local offsets
        ' stay precise even for large world coordinates.
        Dim Ax As Single = CSng(fpA.Point.X - minx)
        Dim Bx As Single = CSng(fpB.Point.X - minx)
        Dim Cx As Single = CSng(fpC.Point.X - minx)
        Dim Dx As Single = CSng(fpD.Point.X - minx)
        Dim Ay As Single = CSng(fpA.Point.Y - miny)
        Dim By As Single = CSng(fpB.Point.Y - miny)
        Dim Cy As Single = CSng(fpC.Point.Y - miny)
        Dim Dy As Single = CSng(fpD.Point.Y - miny)

        Dim Xsum As Single = Ax + Bx + Cx + Dx
        Dim Ysum As Single = Ay + By + Cy + Dy
        Dim Xavg As Single = Xsum / 4
        Dim Yavg As Single = Ysum / 4

        ' dist is taken from corner A's X offset, and every corner must lie dist from the average
        ' in both X and Y, within 0.001. Corners (0,0),(2,0),(2,2),(0,2) give average (1,1) and
        ' dist 1, so all pass. A 4 by 2 rectangle fails on Y (1 against 2). The diamond
        ' (1,0),(2,1),(1,2),(0,1) gives dist 0 and fails at B.
        Dim dist = Math.Abs(Ax - Xavg)

        'I don't think the centoid is the point checked. Shouldn't it be that Ax is at a distance from xavg is X and
        'then Ay is a distance of X from Yavg? Check distance between origional Ax and the local distance
        If Math.Abs(Math.Abs(Ax - Xavg) - dist) > 0.001F OrElse Math.Abs(Math.Abs(Ay - Yavg) - dist) > 0.001F Then Return False
        If Math.Abs(Math.Abs(Bx - Xavg) - dist) > 0.001F OrElse Math.Abs(Math.Abs(By - Yavg) - dist) > 0.001F Then Return False
        If Math.Abs(Math.Abs(Cx - Xavg) - dist) > 0.001F OrElse Math.Abs(Math.Abs(Cy - Yavg) - dist) > 0.001F Then Return False
        If Math.Abs(Math.Abs(Dx - Xavg) - dist) > 0.001F OrElse Math.Abs(Math.Abs(Dy - Yavg) - dist) > 0.001F Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Builds an unconstrained Delaunay TIN of the centers and times it. Indexes the factory
    ''' reports as duplicates go through the callback into dupePointIndexes, and
    ''' ValidateDuplicatePoints decides the result. meshTin is set even when validation fails.
    ''' </summary>
    Private Function GetValidateMeshTIN(cellCenters As IPoints, ByRef meshTin As DevelopmentTin, MBR As Extent, reporter As ProgressReporter) As Boolean
        Dim dupePointIndexes As New List(Of Integer)
        Dim reportDupePointIndexes = Sub(i As Integer) dupePointIndexes.Add(i)

        ' MBR is passed ByVal, so the enlarged extent stays local to this call.
        MBR = RatioMBR(cellCenters, MBR)

        Dim tinStopWatch As Stopwatch = Stopwatch.StartNew
        Dim dtf As New DelaunayTINFactory(_filterToleranceTIN)
        meshTin = dtf.ComputeTIN(Nothing, Nothing, cellCenters, Nothing, False, Double.NaN, reporter, reportDupePointIndexes, MBR)
        tinStopWatch.Stop()
        ' The timing message goes to the instance _progressReporter, while the reporter argument
        ' is the one handed to the factory.
        _progressReporter.ReportMessage("Mesh TIN computed in " & tinStopWatch.ElapsedMilliseconds.ToString & " ms.")

        Return ValidateDuplicatePoints(meshTin, cellCenters, dupePointIndexes)

    End Function

    ''' <summary>
    ''' A base TIN of the centers yields circumcenter segments, and a fully enforced TIN uses those
    ''' plus the breakline as constraints. Its triangles are assigned to cells, neutral ones are
    ''' filled, and each cell's triangles are merged into a polygon. The TIN returned is computed
    ''' separately at the end.
    ''' </summary>
    Private Function GetValidateMeshTIN_NEW(cellCenters As IPoints, breakline As Polyline, perim As Polygon, ByRef meshTin As DevelopmentTin, MBR As Extent, reporter As ProgressReporter) As Boolean

        Dim dupePointIndexes As New List(Of Integer)
        Dim reportDupePointIndexes = Sub(i As Integer) dupePointIndexes.Add(i)

        ' The other four flags copy this one, so setting it to False turns every export below off.
        Dim printReconstructedBreaklines As Boolean = True
        Dim printBaseTIN As Boolean = printReconstructedBreaklines
        Dim printFullTIN As Boolean = printReconstructedBreaklines
        Dim printBlockedEndges As Boolean = printReconstructedBreaklines
        Dim printPolys As Boolean = printReconstructedBreaklines

        ' Read before any TIN work; it is the cell count that TrianglePass sizes cellTris with and
        ' checks owner indexes against.
        Dim inputPointCount As Integer = cellCenters.PointMCount
        MBR = RatioMBR(cellCenters, MBR)

        Dim dtf As New DelaunayTINFactory(_filterToleranceTIN)
        ' A Nothing breakline becomes an empty polyline, so segment counts, the spatial index and
        ' the constraint lists below still have an object to use.
        If breakline Is Nothing Then breakline = New Polyline(New PointMs)
        breakline = breakline.FilterXY_PRESERVEPARTS(_filterToleranceTIN)
        ' The base TIN has no constraints and no progress reporter, but its duplicate reports
        ' already go into dupePointIndexes; only its circumcenters are used afterwards.
        Dim baseTin As DevelopmentTin = dtf.ComputeTIN(Nothing, Nothing, cellCenters, Nothing, False, Double.NaN, Nothing, reportDupePointIndexes, MBR)
        If printBaseTIN Then RMExport("Base TIN", baseTin)

        Dim aFaceSegs As PointMs = Nothing
        Dim aFacePlineStarts As List(Of Integer) = Nothing
        ' Produces one segment between the circumcenters of each pair of adjacent base triangles,
        ' which traces approximate boundaries between neighboring centers.
        GetNaiiveFaceSegments(baseTin, aFaceSegs, aFacePlineStarts)
        Dim FaceReconstruction As New Polyline(aFaceSegs, aFacePlineStarts)

        If printReconstructedBreaklines Then
            Dim allSegs As New List(Of Polyline)
            ' Each breakline segment is exported as its own two-point polyline so segments can be
            ' inspected one by one.
            For i = 0 To breakline.SegmentCount - 1
                Dim aSeg = breakline.Segment(i)
                allSegs.Add(New Polyline(New PointMs({aSeg.A, aSeg.B})))
            Next
            RMExport("Breakline Reconstruction", allSegs)
        End If

        ' Constraining by the perimeter, the breakline and the circumcenter segments makes
        ' triangle edges follow both the breaklines and the approximate cell boundaries.
        Dim fullyEnforcedTin As DevelopmentTin = dtf.ComputeTIN(perim, {breakline, FaceReconstruction}.ToList, cellCenters, Nothing, False, Double.NaN, Nothing, Nothing, MBR)
        If printFullTIN Then RMExport("Fully Enforced TIN", fullyEnforcedTin)

        ' Offset of the first input center in this TIN's point list. Subtracting it from a point
        ' index gives the cell index, as TrianglePass does; adding it to a cell index gives that
        ' cell's center, as NeutralizeTriangles does.
        Dim MassPointInsertionsStartAt As Integer = dtf.MassPointInsertionsStartHere

        'Find triangles around each cell center but do not cross a breakline.
        Dim cellTris() As List(Of Integer) = Nothing
        Dim triOwner() As Integer = Nothing 'contains index of cell owner for each triangle. -1 if not owned.
        Dim triangleEdgeBlockageTypes As New Dictionary(Of Integer, Byte)
        Dim triOwnersParents2(fullyEnforcedTin.Triangles.Count - 1) As Integer
        Dim blockedSegs As New Dictionary(Of Integer, Byte)
        Dim blockedSegsVisual As List(Of Polyline) = Nothing
        ' Afterwards triOwner maps each triangle to a cell or -1, cellTris lists each cell's
        ' triangles, and the bitmask dictionary marks triangle edges lying on a breakline.
        TrianglePass(fullyEnforcedTin, inputPointCount, MassPointInsertionsStartAt, breakline, cellTris, triOwner, triangleEdgeBlockageTypes, blockedSegsVisual)
        If printBlockedEndges Then RMExport("Blocked Edges", blockedSegsVisual)

        Dim neutralTris As List(Of Integer) = GetNeutralTriangles(fullyEnforcedTin, triOwner)

        Dim buckets As New List(Of Polygon)
        ' Fills unowned triangles in place, keeping triOwner and cellTris in step; one polygon per
        ' neutral group is collected into buckets.
        NeutralizeRecursive(fullyEnforcedTin, MassPointInsertionsStartAt, triOwner, cellTris, triangleEdgeBlockageTypes, buckets)
        Dim aTinCells As New List(Of Mesh.Cell)(cellTris.Count - 1)
        Dim cellPolys As New List(Of Polygon)(cellTris.Count - 1)
        ' Each cell's triangles are traced into one ring; a cell with no triangles would make
        ' MergeTrianglesToPolygon throw on Last.
        For i = 0 To cellTris.Count - 1
            Dim aPoly As Polygon = MergeTrianglesToPolygon(fullyEnforcedTin, cellTris(i))
            cellPolys.Add(aPoly)
        Next
        If printPolys Then RMExport("Cell Polygons", cellPolys, Color.AliceBlue, , 60)

        ' The returned TIN is constrained by the perimeter and filtered breakline only. Its
        ' duplicate reports are added to those already collected from the base TIN before
        ' validation.
        meshTin = dtf.ComputeTIN(perim, {breakline}.ToList, cellCenters, Nothing, False, Double.NaN, reporter, reportDupePointIndexes, MBR)

        Return ValidateDuplicatePoints(meshTin, cellCenters, dupePointIndexes)

    End Function

    ''' <summary>
    ''' Small point sets get proportionally larger extents. 500 centers take the second branch and
    ''' Ratio(2); 10000 or more leave the extent unchanged.
    ''' </summary>
    Private Function RatioMBR(cellCenters As IPoints, mbr As Extent) As Extent
        If cellCenters.PointMCount < 100 Then
            mbr = mbr.Ratio(3)
        ElseIf cellCenters.PointMCount < 1000 Then
            mbr = mbr.Ratio(2)
        ElseIf cellCenters.PointMCount < 10000 Then
            mbr = mbr.Ratio(1.1)
        End If
        Return mbr
    End Function

    ''' <summary>
    ''' Breadth-first fill over triangle adjacency, returning every triangle reached, the start
    ''' included. Passing a target index ends the fill as soon as that triangle is added; -1 fills
    ''' the whole region.
    ''' </summary>
    Private Function Floodfill(devTin As DevelopmentTin,
                                  startFromTri As Integer,
                                  triangleValues() As Integer,
                                  triangleEdgesBlocked As Dictionary(Of Integer, Byte),
                                  Optional stopIfTriangleIndexFound As Integer = -1) As List(Of Integer)
        ' A neighbor is entered only if it exists, has the same value as the start, is not
        ' deleted, is not behind a blocked edge, and is not already filled.
        Dim startVal As Integer = triangleValues(startFromTri)
        Dim filled As New HashSet(Of Integer)
        filled.Add(startFromTri)
        Dim floodExpand As New List(Of Integer)
        floodExpand.Add(startFromTri)
        Dim floodnext As List(Of Integer) = Nothing
        While floodExpand.Count > 0
            floodnext = New List(Of Integer)
            For Each triIndex In floodExpand
                Dim aTri = devTin.Triangles(triIndex)
                Dim aTri_ad0 = aTri.at0
                Dim aTri_ad1 = aTri.at1
                Dim aTri_ad2 = aTri.at2

                Dim antiTri0Val As Byte = 0
                ' The blocked bits come from the current triangle's own mask; a triangle with no
                ' entry reads 0 and blocks nothing.
                triangleEdgesBlocked.TryGetValue(triIndex, antiTri0Val)

                Dim blockEdge_Antitri0 As Boolean = False
                Dim blockEdge_Antitri1 As Boolean = False
                Dim blockEdge_Antitri2 As Boolean = False
                If (antiTri0Val And 1) > 0 Then blockEdge_Antitri0 = True
                If (antiTri0Val And 2) > 0 Then blockEdge_Antitri1 = True
                ' A mask of 5 (1 + 4) blocks crossing toward at0 and at2 but leaves at1 open.
                If (antiTri0Val And 4) > 0 Then blockEdge_Antitri2 = True

                If aTri_ad0 <> -1 AndAlso
                            triangleValues(aTri_ad0) = startVal AndAlso
                            Not devTin.Triangles(aTri_ad0).IsDeleted AndAlso
                            Not blockEdge_Antitri0 AndAlso
                            Not filled.Contains(aTri_ad0) Then

                    filled.Add(aTri_ad0)
                    floodnext.Add(aTri_ad0)

                    ' Leaving as soon as the target is added means filled holds it, which is what
                    ' the caller in NeutralizeTriangles checks for.
                    If aTri_ad0 = stopIfTriangleIndexFound Then
                        Exit While
                    End If
                End If

                If aTri_ad1 <> -1 AndAlso
                            triangleValues(aTri_ad1) = startVal AndAlso
                            Not devTin.Triangles(aTri_ad1).IsDeleted AndAlso
                            Not blockEdge_Antitri1 AndAlso
                            Not filled.Contains(aTri_ad1) Then

                    filled.Add(aTri_ad1)
                    floodnext.Add(aTri_ad1)

                    If aTri_ad1 = stopIfTriangleIndexFound Then
                        Exit While
                    End If
                End If

                If aTri_ad2 <> -1 AndAlso
                            triangleValues(aTri_ad2) = startVal AndAlso
                            Not devTin.Triangles(aTri_ad2).IsDeleted AndAlso
                            Not blockEdge_Antitri2 AndAlso
                            Not filled.Contains(aTri_ad2) Then
                    filled.Add(aTri_ad2)
                    floodnext.Add(aTri_ad2)

                    If aTri_ad2 = stopIfTriangleIndexFound Then
                        Exit While
                    End If
                End If
            Next
            floodExpand = floodnext
        End While
        Return filled.ToList
    End Function

    ''' <summary>
    ''' Repeats NeutralizeTriangles until no neutral triangles remain, or until a pass leaves their
    ''' count unchanged. A group with no reachable bordering cell, or triangles reset as holes every
    ''' time, keeps the count steady and ends the loop.
    ''' </summary>
    Private Sub NeutralizeRecursive(devTin As DevelopmentTin,
                                ptIndexStartFrom As Integer,
                                triOwner() As Integer,
                                cellTris() As List(Of Integer),
                                triangleEdgesBlocked As Dictionary(Of Integer, Byte),
                                Optional bucketPolys As List(Of Polygon) = Nothing)
        Dim lastCt As Integer = -1
        Dim count0 As Integer = -1
        While True
            Dim neutralTriangles As List(Of Integer) = GetNeutralTriangles(devTin, triOwner)
            count0 = neutralTriangles.Count
            If count0 = lastCt Then
                Dim groupCenters As New PointMs
                For Each nt In neutralTriangles
                    groupCenters.Add(devTin.TriangleCentroid(nt))
                Next
                Dim mpCenters As New MultiPoint(groupCenters)
                Exit While
            End If
            lastCt = count0
            If neutralTriangles.Count = 0 Then
                Exit While
            Else
                NeutralizeTriangles(devTin, ptIndexStartFrom, triOwner, cellTris, triangleEdgesBlocked, neutralTriangles, bucketPolys)
            End If
        End While
    End Sub

    ''' <summary>
    ''' One pass over the current neutral triangles. Each connected neutral group is split among the
    ''' cells bordering it by nearest center. Triangles left detached from their new cell's region
    ''' are then reset to neutral.
    ''' </summary>
    Private Sub NeutralizeTriangles(devTin As DevelopmentTin,
                                ptIndexStartFrom As Integer,
                                triOwner() As Integer,
                                cellTris() As List(Of Integer),
                                triangleEdgesBlocked As Dictionary(Of Integer, Byte),
                                neutralTriangles As List(Of Integer),
                                Optional bucketPolys As List(Of Polygon) = Nothing)

        'Initialize set of neutral triangles.
        Dim removeTris As New BitArray(neutralTriangles.Count)

        'Loop through neutral triangles.
        For ntIndex = 0 To neutralTriangles.Count - 1
            ' Triangles already taken in by an earlier group are skipped, so each connected group
            ' is handled once per pass.
            If removeTris(ntIndex) Then
            Else

                'Flood fill through contiguous group of neutral triangles. (it must be bounded by user tris/cells)
                Dim neutralTri = neutralTriangles(ntIndex)
                ' Every neutral triangle has owner -1, so filling by owner value gathers one
                ' connected neutral group, bounded by owned triangles and breakline edges.
                Dim triComponent As List(Of Integer) = Floodfill(devTin, neutralTri, triOwner, triangleEdgesBlocked, -1)
                If Not bucketPolys Is Nothing Then
                    bucketPolys.Add(MergeTrianglesToPolygon(devTin, triComponent))
                End If

                'Construct list of all neighboring user triangles.
                Dim rimSet As New Dictionary(Of Integer, PointM)
                For Each tri In triComponent
                    ' IndexOf searches the neutral list linearly, so marking a group costs its
                    ' size times the list length.
                    removeTris(neutralTriangles.IndexOf(tri)) = True
                    Dim aTri = devTin.Triangles(tri)
                    Dim aDevTin_ad0 = aTri.at0
                    Dim aDevTin_ad1 = aTri.at1
                    Dim aDevTin_ad2 = aTri.at2
                    ' A missing neighbor (-1) or a neutral neighbor gives -1 and contributes no
                    ' rim cell.
                    Dim tri0 As Integer = If(aDevTin_ad0 = -1, -1, triOwner(aTri.at0))
                    Dim tri1 As Integer = If(aDevTin_ad1 = -1, -1, triOwner(aTri.at1))
                    Dim tri2 As Integer = If(aDevTin_ad2 = -1, -1, triOwner(aTri.at2))

                    Dim antiTri0Val As Byte = 0
                    triangleEdgesBlocked.TryGetValue(tri, antiTri0Val)

                    Dim blockEdge_Antitri0 As Boolean = False
                    Dim blockEdge_Antitri1 As Boolean = False
                    Dim blockEdge_Antitri2 As Boolean = False
                    If (antiTri0Val And 1) > 0 Then blockEdge_Antitri0 = True
                    If (antiTri0Val And 2) > 0 Then blockEdge_Antitri1 = True
                    If (antiTri0Val And 4) > 0 Then blockEdge_Antitri2 = True

                    ' Keys are cell indexes, each stored with its center point at ptIndexStartFrom
                    ' + cell; a neighbor across a blocked edge is not added.
                    If tri0 <> -1 AndAlso
                    Not blockEdge_Antitri0 AndAlso
                    Not rimSet.ContainsKey(tri0) Then rimSet.Add(tri0, devTin.Points(ptIndexStartFrom + tri0))

                    If tri1 <> -1 AndAlso
                    Not blockEdge_Antitri1 AndAlso
                    Not rimSet.ContainsKey(tri1) Then rimSet.Add(tri1, devTin.Points(ptIndexStartFrom + tri1))

                    If tri2 <> -1 AndAlso
                    Not blockEdge_Antitri2 AndAlso
                    Not rimSet.ContainsKey(tri2) Then rimSet.Add(tri2, devTin.Points(ptIndexStartFrom + tri2))
                Next
                ' With an empty rim the group stays neutral, which keeps the count steady for
                ' NeutralizeRecursive.
                If rimSet.Count = 0 Then
                    'No neighboring cells to assign this group to.
                ElseIf rimSet.Count = 0 Then
                    Throw New Exception("Disconnected group of triangles")
                Else
                    For Each ca In triComponent

                        'Find closest neighboring usertri and assign centroid's owner to that cell.
                        Dim cpin As PointM = devTin.TriangleCentroid(ca)
                        ' Picks the rim cell whose center is closest to the triangle centroid. A
                        ' centroid at (0,0) with rim centers (3,4) and (1,1) picks the second,
                        ' about 1.41 against 5.
                        Dim closestTri = (From pair In rimSet Order By cpin.DistanceTo(pair.Value) Ascending).First
                        Dim closestTriIndex As Integer = closestTri.Key
                        triOwner(ca) = closestTriIndex
                        cellTris(closestTriIndex).Add(ca)
                    Next

                    ' A triangle that cannot reach its owner's first triangle through same-owner,
                    ' unblocked neighbors is a detached piece of that cell. It goes back to
                    ' neutral and is retried on the next pass.
                    For Each ca In triComponent

                        'Check if this triangle is entirely bounded by its own cell type.
                        Dim ownerIdx As Integer = triOwner(ca)
                        ' For cells seeded by TrianglePass, the first listed triangle is one that
                        ' touches the cell's center point.
                        Dim triOwnerseedTriangle As Integer = cellTris(ownerIdx).First
                        Dim seedTriangleFill As List(Of Integer) = Floodfill(devTin, ca, triOwner, triangleEdgesBlocked, triOwnerseedTriangle)
                        If seedTriangleFill.Last <> triOwnerseedTriangle Then
                            'It was a hole.
                            triOwner(ca) = -1
                            cellTris(ownerIdx).Remove(ca)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deleted triangles never count as neutral, even when their owner is -1.
    ''' </summary>
    Private Function GetNeutralTriangles(devTin As DevelopmentTin,
                                             triOwner() As Integer) As List(Of Integer)
        Dim neutralTris As New List(Of Integer)
        For i = 0 To triOwner.Count - 1
            If triOwner(i) = -1 AndAlso Not devTin.Triangles(i).IsDeleted Then
                neutralTris.Add(i)
            End If
        Next
        Return neutralTris
    End Function

    Private Sub TrianglePass(devTin As DevelopmentTin,
                                 cellCt As Integer,
                                 ptIndexStartFrom As Integer,
                                 breakline As Polyline,
                                 ByRef cellTris() As List(Of Integer),
                                 ByRef triOwner() As Integer,
                                 ByRef triangleEdgesBlocked As Dictionary(Of Integer, Byte),
                                 Optional ByRef blockedSegs As List(Of Polyline) = Nothing)

        ' ReDim replaces any arrays passed in, and every triangle below gets either an owner or
        ' -1.
        ReDim triOwner(devTin.Triangles.Count - 1)
        ReDim cellTris(cellCt - 1)
        For cidx As Integer = 0 To cellCt - 1
            cellTris(cidx) = New List(Of Integer)(8)
        Next
        blockedSegs = New List(Of Polyline)
        triangleEdgesBlocked = New Dictionary(Of Integer, Byte)

        ' The segment index lets each triangle test only breakline segments near its bounding box,
        ' padded by the filter tolerance on all sides.
        Dim segSpatialIndex As SpatialIndex(Of Integer) = SpatialIndex.GetSegmentSpatialIndex(breakline)

        Dim maxX, minX, maxY, minY As Double
        For itri = 0 To devTin.Triangles.Count - 1
            Dim aTri = devTin.Triangles(itri)
            Dim aTri_ad0 = aTri.at0
            Dim aTri_ad1 = aTri.at1
            Dim aTri_ad2 = aTri.at2
            Dim aTri_p0 = aTri.p0
            Dim aTri_p1 = aTri.p1
            Dim aTri_p2 = aTri.p2

            Dim a = devTin.Points(aTri_p0)
            Dim b = devTin.Points(aTri_p1)
            Dim c = devTin.Points(aTri_p2)

            Utilities.Math.MaxMin3(a.X, b.X, c.X, maxX, minX)
            Utilities.Math.MaxMin3(a.Y, b.Y, c.Y, maxY, minY)
            Dim proximalBreaklineSegNumbers As List(Of Integer) = segSpatialIndex.GetElements(minX - _filterToleranceTIN, maxX + _filterToleranceTIN, minY - _filterToleranceTIN, maxY + _filterToleranceTIN, True)

            Dim antiTriBlockEdges As Byte = 0
            For Each bsIdx In proximalBreaklineSegNumbers
                Dim bs = breakline.Segment(bsIdx)
                ' A segment close to two vertices of the triangle marks the edge between them as
                ' blocked. Bits 1, 2 and 4 for AB, BC and CA match neighbors at0, at1 and at2, as
                ' Floodfill and NeutralizeTriangles read them.
                Dim bsAcloseToA As Boolean = bs.CloseTo(a, _filterToleranceTIN)
                Dim bsAcloseToB As Boolean = bs.CloseTo(b, _filterToleranceTIN)
                Dim bsAcloseToC As Boolean = bs.CloseTo(c, _filterToleranceTIN)

                Dim isA_B As Boolean = False
                Dim isB_C As Boolean = False
                Dim isC_A As Boolean = False

                If bsAcloseToA AndAlso bsAcloseToB Then
                    'AB
                    isA_B = True
                End If
                If bsAcloseToB AndAlso bsAcloseToC Then
                    'BC
                    isB_C = True
                End If
                If bsAcloseToC AndAlso bsAcloseToA Then
                    'CA
                    isC_A = True
                End If

                If isA_B Then
                    antiTriBlockEdges = CByte(antiTriBlockEdges Or 1)
                    blockedSegs.Add(New Polyline(New PointMs({a, b})))
                End If
                If isB_C Then
                    antiTriBlockEdges = CByte(antiTriBlockEdges Or 2)
                    blockedSegs.Add(New Polyline(New PointMs({b, c})))
                End If
                If isC_A Then
                    antiTriBlockEdges = CByte(antiTriBlockEdges Or 4)
                    blockedSegs.Add(New Polyline(New PointMs({a, c})))
                End If
            Next
            If antiTriBlockEdges <> 0 Then
                ' Only triangles with at least one blocked edge get an entry; readers treat a
                ' missing key as 0.
                triangleEdgesBlocked.Add(itri, antiTriBlockEdges)
            End If

            ' The owner is the first of p0, p1, p2 whose index minus the offset falls in 0 to
            ' cellCt - 1, meaning an input center. With offset 4 and cellCt 10, p0 = 2 and p1 = 7
            ' give owner 3. A triangle touching two centers goes to the earlier vertex only.
            Dim ownerA As Integer = aTri_p0 - ptIndexStartFrom
            If (ownerA >= 0) AndAlso (ownerA < cellCt) Then
                cellTris(ownerA).Add(itri)
                triOwner(itri) = ownerA
            Else
                Dim ownerB As Integer = aTri_p1 - ptIndexStartFrom
                If (ownerB >= 0) AndAlso (ownerB < cellCt) Then
                    cellTris(ownerB).Add(itri)
                    triOwner(itri) = ownerB
                Else
                    Dim ownerC As Integer = aTri_p2 - ptIndexStartFrom
                    If (ownerC >= 0) AndAlso (ownerC < cellCt) Then
                        cellTris(ownerC).Add(itri)
                        triOwner(itri) = ownerC
                    Else
                        triOwner(itri) = -1
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Output segments join circumcenters of adjacent triangles, which are the Voronoi edges of the
    ''' center set. faceSegs holds their endpoints in order, and facePlineStarts holds where each
    ''' part begins.
    ''' </summary>
    Private Sub GetNaiiveFaceSegments(baseTin As DevelopmentTin, ByRef faceSegs As PointMs, ByRef facePlineStarts As List(Of Integer))
        Dim triCircumcenters As New List(Of PointM)(baseTin.Triangles.Count)
        For itri = 0 To baseTin.Triangles.Count - 1
            triCircumcenters.Add(baseTin.TriangleCircumcircle(itri))
        Next
        ' Marks visited triangles. An edge toward a visited neighbor was already emitted from that
        ' neighbor's side, so each shared edge yields one segment.
        Dim triCircumenterFilled As New BitArray(baseTin.Triangles.Count)

        faceSegs = New PointMs(CInt(baseTin.Points.Count / 2)) 'Guess how many edges.
        facePlineStarts = New List(Of Integer)

        Dim startInd As Integer = 0
        ' The check "index > SUPER_POINT_COUNT - 1" admits only point indexes of at least
        ' SUPER_POINT_COUNT, so edges touching the factory's leading points are skipped.
        Dim SUPERPOINTCOUNT As Integer = DelaunayTINFactory.SUPER_POINT_COUNT - 1
        For i = 0 To baseTin.Triangles.Count - 1
            Dim aTri = baseTin.Triangles(i)
            Dim aTri_ad0 = aTri.at0
            Dim aTri_ad1 = aTri.at1
            Dim aTri_ad2 = aTri.at2
            Dim aTri_p0 = aTri.p0
            Dim aTri_p1 = aTri.p1
            Dim aTri_p2 = aTri.p2

            'Is inner face if all the common tris that would form a face seg between two it has not been filled.
            Dim circumA As PointM = triCircumcenters(i)
            ' The edge shared with at0 is p0-p1, with at1 is p1-p2, and with at2 is p2-p0; each
            ' test below checks that pair's endpoints.
            If aTri_ad0 <> -1 AndAlso Not triCircumenterFilled(aTri_ad0) Then

                If aTri_p0 > SUPERPOINTCOUNT AndAlso aTri_p1 > SUPERPOINTCOUNT Then
                    faceSegs.Add(New SegmentM(circumA, triCircumcenters(aTri_ad0)))
                    ' startInd advances by two per added segment, so part starts run 0, 2, 4, and
                    ' so on.
                    facePlineStarts.Add(startInd)
                    startInd += 2
                End If
            End If
            If aTri_ad1 <> -1 AndAlso Not triCircumenterFilled(aTri_ad1) Then
                If aTri_p2 > SUPERPOINTCOUNT AndAlso aTri_p1 > SUPERPOINTCOUNT Then
                    faceSegs.Add(New SegmentM(circumA, triCircumcenters(aTri_ad1)))
                    facePlineStarts.Add(startInd)
                    startInd += 2
                End If
            End If
            If aTri_ad2 <> -1 AndAlso Not triCircumenterFilled(aTri_ad2) Then
                If aTri_p0 > SUPERPOINTCOUNT AndAlso aTri_p2 > SUPERPOINTCOUNT Then
                    faceSegs.Add(New SegmentM(circumA, triCircumcenters(aTri_ad2)))
                    facePlineStarts.Add(startInd)
                    startInd += 2
                End If
            End If

            triCircumenterFilled(i) = True
        Next

    End Sub

    ''' <summary>
    ''' The polygon returned is guaranteed to be clockwise (exterior in fulcrum) with no repeated vertices. 
    ''' </summary>
    Private Function MergeTrianglesToPolygon(devTin As DevelopmentTin, tris As List(Of Integer)) As Polygon
        ' A boundary edge is one whose neighbor across is outside the set, including -1 at the TIN
        ' edge. Edges are stored in the triangle's vertex order, so consecutive boundary edges
        ' link head to tail.
        Dim oldOutLines = New HashSet(Of Integer)(tris)
        Dim toProcess = New List(Of Tuple(Of Integer, Integer))
        Dim ptIndex0 As Integer
        For Each ma In oldOutLines
            Dim aTri = devTin.Triangles(ma)
            Dim aTri_ad0 = aTri.at0
            Dim aTri_ad1 = aTri.at1
            Dim aTri_ad2 = aTri.at2
            Dim aTri_p0 = aTri.p0
            Dim aTri_p1 = aTri.p1
            Dim aTri_p2 = aTri.p2

            If Not oldOutLines.Contains(aTri_ad0) Then toProcess.Add(New Tuple(Of Integer, Integer)(aTri_p0, aTri_p1))
            If Not oldOutLines.Contains(aTri_ad1) Then toProcess.Add(New Tuple(Of Integer, Integer)(aTri_p1, aTri_p2))
            If Not oldOutLines.Contains(aTri_ad2) Then toProcess.Add(New Tuple(Of Integer, Integer)(aTri_p2, aTri_p0))
        Next

        Dim polyPoints As New PointMs(8)
        Dim last As Tuple(Of Integer, Integer) = toProcess.Last
        ' The walk starts at the end point of the last boundary edge and removes that edge. It
        ' then follows edges head to tail until it reaches that edge's first point. The removed edge
        ' closes the ring, so no vertex is repeated. An empty tris list makes Last throw.
        ptIndex0 = last.Item2
        Dim EndPoint As Integer = last.Item1
        polyPoints.Add(devTin.Points(ptIndex0))
        toProcess.RemoveAt(toProcess.Count - 1)
        While True
            If toProcess.Count = 0 Then
                Throw New NotImplementedException() 'Managed to walk off the set of edges; should never happen.
            End If
            ' FirstOrDefault takes the first listed match, so where rings touch at a vertex the
            ' walk follows whichever edge came first; edges of any other ring, such as one around
            ' a hole, stay unused.
            Dim nextEdge = toProcess.FirstOrDefault(Function(ed) ed.Item1 = ptIndex0)
            If nextEdge Is Nothing Then
                Throw New NotImplementedException() 'There is an edge suddenly not joined
            End If
            toProcess.Remove(nextEdge)
            If nextEdge.Item1 = ptIndex0 Then
                ptIndex0 = nextEdge.Item2
                polyPoints.Add(devTin.Points(ptIndex0))
                If ptIndex0 = EndPoint Then Exit While
            Else
                ptIndex0 = nextEdge.Item1
                polyPoints.Add(devTin.Points(ptIndex0))
                If ptIndex0 = EndPoint Then Exit While
            End If
        End While
        Dim outPoly As New Polygon(polyPoints)
        ' A positive area is reversed, so the ring returned never has positive area.
        If outPoly.Area > 0 Then outPoly = outPoly.Reverse
        Return outPoly
    End Function

End Class
