' Answers geometric queries on a two-dimensional finite-volume mesh and builds debug map layers
' from it. It finds the perimeter faces along a line, the cells crossed by a polyline, and the
' cell that contains a point, using shared spatial indexes for faces and cells. It also moves
' values between cells, faces and facepoints with a planar regression or an average, treating
' -9999 as a value to skip. The face-normal array is filled lazily, so EnsureFaceNormals must run
' before FaceNormal is read. The export methods turn cells, faces, facepoints, the perimeter and
' triangulations into feature layers, and DebugExportAll adds them to the map.
Imports System.Runtime.InteropServices
Imports Geospatial.Core
Imports Geospatial.Core.Algorithms
Imports Geospatial.Meshing

Partial Public Class MeshFV2D
    Inherits Feature

#Region " Members "

    '' vector field

#End Region

    ''' <summary>
    ''' Access faces along a provided polyline.  Returns collection of face indexes and start and end offsets along the provided polyline.
    ''' </summary>
    ''' <param name="pline">Template Polyline.  Faces along this polyline will be identified.</param>
    ''' <param name="magnetizedPline">Polyline that is derived from the template line, matching the start and endpoints of the template line to the mesh perimeter, thus removing any small gaps between polyline and surrounding mesh.</param>
    ''' <returns>Data structure that returns all faces along provided polyline, and start and end stations (measured from the beginning of the polyline)</returns>
    Public Function PerimeterFacesAlongPolyline(pline As Polyline, ByRef magnetizedPline As Polyline) As List(Of ProfileFaceRange)
        ' The first, middle and last points are each snapped to the perimeter, and the nearest
        ' perimeter face is found for each; the middle point is what decides which way round the
        ' perimeter to walk.
        Dim firstPointM As PointM = pline.FirstPointM()
        Dim firstPtOnPerim As PointOnPolyline = Nothing
        Dim firstFaceIdx As Integer = NearestPerimeterFace(firstPointM, firstPtOnPerim)

        Dim middlePointM As PointM = pline.Midpoint().PointM
        Dim middlePtOnPerim As PointOnPolyline = Nothing
        Dim middleFaceIdx As Integer = NearestPerimeterFace(middlePointM, middlePtOnPerim)

        Dim lastPointM As PointM = pline.LastPointM()
        Dim lastPtOnPerim As PointOnPolyline = Nothing
        Dim lastFaceIdx As Integer = NearestPerimeterFace(lastPointM, lastPtOnPerim)

        ' If the middle snap point does not lie counterclockwise between the first and last, the
        ' profile runs clockwise, and every face is then walked from fpB to fpA.
        Dim reverse As Boolean = Not Perimeter.IsPointBetweenCCW(firstPtOnPerim, middlePtOnPerim, lastPtOnPerim)

        If reverse Then
            ' The subsection is always taken counterclockwise, so in the clockwise case it runs
            ' last-to-first and is reversed to start at the first snap point.
            magnetizedPline = Perimeter.PolylineSubsection(lastPtOnPerim, firstPtOnPerim).Reverse()
        Else
            magnetizedPline = Perimeter.PolylineSubsection(firstPtOnPerim, lastPtOnPerim)
        End If

        Dim profileFaces As New List(Of ProfileFaceRange)

        Dim nextFaceIdx As Integer, firstFPIdx As Integer, secondFPIdx As Integer
        ' Forward walking leaves each face through fpB and takes the first face listed at that
        ' facepoint; reverse walking leaves through fpA and takes the last one.
        Dim firstFace As Mesh.Face = Faces(firstFaceIdx)
        If reverse Then
            firstFPIdx = firstFace.fpB
            secondFPIdx = firstFace.fpA
            nextFaceIdx = FacePoints(secondFPIdx).Faces.Last()
        Else
            firstFPIdx = firstFace.fpA
            secondFPIdx = firstFace.fpB
            nextFaceIdx = FacePoints(secondFPIdx).Faces.First()
        End If

        ' The one-face case applies only when all three snap points land on the same face.
        If firstFaceIdx = lastFaceIdx AndAlso firstFaceIdx = middleFaceIdx Then
            'special one-face case.
            Dim facePline As Polyline = FacePolyline(firstFaceIdx)
            If reverse Then
                facePline = facePline.Reverse()
            End If
            Dim firstPointOnPline As PointOnPolyline = facePline.NearestPointOnPolyline(magnetizedPline.FirstPointM())
            ' The station is negative because the magnetized start lies partway along the face;
            ' for example, a face of length 10 with the start 3 along it gives stations -3 to 7.
            Dim stationStart As Double = -1.0 * facePline.DistanceAlong(firstPointOnPline)
            Dim stationEnd As Double = facePline.Length + stationStart
            profileFaces.Add(New ProfileFaceRange(firstFaceIdx, firstFPIdx, secondFPIdx, stationStart, stationEnd))
            Return profileFaces
        End If

        'for each face along the profile line, add a profileFaceRange entry to a list and return it
        Dim firstFPonPline As PointOnPolyline = magnetizedPline.NearestPointOnPolyline(FacePoints(secondFPIdx).PointM())
        ' The first face's end station is where its exit facepoint projects onto the magnetized
        ' line; its start is that station minus the full face length, so it can fall below zero.
        Dim firstFacePolyStation As Double = magnetizedPline.DistanceAlong(firstFPonPline)
        Dim firstFaceStartStation As Double = firstFacePolyStation - FacePolylineLength(firstFaceIdx)
        profileFaces.Add(New ProfileFaceRange(firstFaceIdx, firstFPIdx, secondFPIdx, firstFaceStartStation, firstFacePolyStation))

        Dim currentFaceIdx As Integer = nextFaceIdx
        Dim foundLast As Boolean = False
        Dim ctr As Integer = 0
        ' The walk is capped at FaceCount + 1 steps, so a chain that never reaches the last face
        ' stops instead of looping forever.
        Do
            Dim currentFace As Mesh.Face = Faces(currentFaceIdx)
            Dim followingFaceIdx As Integer = -1
            If reverse Then
                firstFPIdx = currentFace.fpB
                secondFPIdx = currentFace.fpA
                followingFaceIdx = FacePoints(secondFPIdx).Faces.Last()
            Else
                firstFPIdx = currentFace.fpA
                secondFPIdx = currentFace.fpB
                followingFaceIdx = FacePoints(secondFPIdx).Faces.First()
            End If
            Dim faceStartFP As PointOnPolyline = magnetizedPline.NearestPointOnPolyline(FacePoints(firstFPIdx).PointM())
            Dim faceEndFP As PointOnPolyline = magnetizedPline.NearestPointOnPolyline(FacePoints(secondFPIdx).PointM())
            ' Interior faces get both stations by projecting their two facepoints onto the
            ' magnetized line.
            profileFaces.Add(New ProfileFaceRange(currentFaceIdx, firstFPIdx, secondFPIdx, magnetizedPline.DistanceAlong(faceStartFP), magnetizedPline.DistanceAlong(faceEndFP)))
            currentFaceIdx = followingFaceIdx
            If currentFaceIdx = lastFaceIdx Then
                foundLast = True
                Exit Do
            End If
            ctr += 1
        Loop While ctr <= FaceCount

        ' Nothing is returned, not a partial list, when the walk never reaches the last face.
        If foundLast = False Then
            Return Nothing
        End If

        Dim finalFace As Mesh.Face = Faces(lastFaceIdx)
        Dim firstFpIdx_final As Integer, secondFpIdx_final As Integer
        If reverse Then
            firstFpIdx_final = finalFace.fpB
            secondFpIdx_final = finalFace.fpA
        Else
            firstFpIdx_final = finalFace.fpA
            secondFpIdx_final = finalFace.fpB
        End If
        Dim lastFaceStartFP As PointOnPolyline = magnetizedPline.NearestPointOnPolyline(FacePoints(firstFpIdx_final).PointM())
        Dim lastFaceStartStation As Double = magnetizedPline.DistanceAlong(lastFaceStartFP)
        ' The last face's end station is its start plus its full length, so it can pass the end of
        ' the magnetized line, just as the first face can start before zero.
        Dim lastFaceEndStation As Double = FacePolylineLength(lastFaceIdx) + lastFaceStartStation
        profileFaces.Add(New ProfileFaceRange(lastFaceIdx, firstFpIdx_final, secondFpIdx_final, lastFaceStartStation, lastFaceEndStation))

        Return profileFaces
    End Function

    ''' <summary>
    ''' Returns the perimeter face nearest to the point's snap onto the perimeter, and passes that
    ''' snap point back; returns -1 if the face index finds no perimeter face at the snapped
    ''' location.
    ''' </summary>
    Private Function NearestPerimeterFace(pt As PointM, ByRef ptOnPoly As PointOnPolyline) As Integer
        ptOnPoly = Perimeter.NearestPointOnPolyline(pt)
        ' Only faces that the spatial index returns at the snapped point are tested, and
        ' non-perimeter faces among them are ignored.
        Dim si As DistinctSpatialIndex = SharedData.GetMeshFaceSpatialIndex(Me)

        Dim nearestFace As Integer = -1
        Dim dist As Double = Double.MaxValue
        Dim elns = si.GetElements(ptOnPoly.PointM)
        For Each f In elns
            If FaceIsPerimeter(f) = True Then
                Dim fPline As Polyline = FacePolyline(f)

                Dim fDist As Double = 0.0
                fPline.NearestPointOnPolyline(ptOnPoly.PointM, fDist)
                If fDist < dist Then
                    dist = fDist
                    nearestFace = f
                    ' A distance below about 1e-6 counts as lying on the face, so the search ends
                    ' there without testing the rest.
                    If fDist < 0.000001F Then
                        Exit For
                    End If
                End If
            End If
        Next
        Return nearestFace
    End Function

    ''' <summary>
    ''' Builds cell station ranges segment by segment, with each segment measured from its own
    ''' start, and shifts them by the length of the segments before it.
    ''' </summary>
    Public Function CellsUnderPolyline(polyline As Polyline, Optional mergeSplitSegments As Boolean = True) As List(Of ProfileCellRange)
        Dim profileCells As New List(Of ProfileCellRange)
        Dim prevPtsTotalDist As Double = 0 'keep track of the length of polyline so far, so we can allocate station properly in face ranges.

        For ln = 0 To polyline.SegmentCount - 1
            Dim pline As SegmentM = polyline.Segment(ln)

            Dim segCells = CellsUnderSegment(pline)
            For Each seg In segCells
                Dim prevOverlapIdx = -1
                For r = 0 To profileCells.Count - 1
                    If profileCells(r).Cell = seg.Cell Then
                        prevOverlapIdx = -1
                        Exit For
                    End If
                Next

                ' Converts the segment-local stations to whole-polyline stations; for example,
                ' with a first segment of length 10, a range of 2 to 4 on the second segment
                ' becomes 12 to 14.
                seg.StationStart += prevPtsTotalDist
                seg.StationEnd += prevPtsTotalDist
                If prevOverlapIdx = -1 Then
                    profileCells.Add(seg)
                Else
                    'merge with existing profile-face-range.
                    Dim pf = profileCells(prevOverlapIdx)
                    pf.StationStart = Math.Min(pf.StationStart, seg.StationStart)
                    pf.StationEnd = Math.Max(pf.StationEnd, seg.StationEnd)

                    profileCells(prevOverlapIdx) = pf
                End If
            Next

            prevPtsTotalDist += pline.Length
        Next

        ' Sorting by start station is what lets the merge below find repeats of a cell as
        ' neighbouring entries.
        profileCells.Sort(AddressOf ProfileCellRange.CompareStationStart)

        ' Each run of neighbouring entries for the same cell becomes one range, from the start of
        ' the run's first entry to the end of its last entry. For example, cell 4 [0,3], cell 4
        ' [3,5], cell 7 [5,8] gives cell 4 [0,5] and cell 7 [5,8]. A cell that comes back after
        ' another cell stays a separate entry.
        If mergeSplitSegments = True Then
            'Merge ranges that might have been split across profile reversals/overlaps.
            Dim mergedProfCell As New List(Of ProfileCellRange)

            ' NaN means no run is open; it becomes a real station only when a second entry for the
            ' same cell is seen.
            Dim currStationStart As Double = Double.NaN
            Dim currCellIdx As Integer = -1
            For ctr = 0 To profileCells.Count - 1
                Dim currRange = profileCells(ctr)
                If currRange.Cell = currCellIdx Then
                    'same cell, check for higher stationStart.
                    If Double.IsNaN(currStationStart) Then
                        currStationStart = profileCells(ctr - 1).StationStart
                    End If
                Else
                    ' When the cell changes while a run is open, the run's entry already in the
                    ' output is replaced by the merged range.
                    If Double.IsNaN(currStationStart) = False Then
                        Dim finalEnd = profileCells(ctr - 1).StationEnd
                        mergedProfCell(mergedProfCell.Count - 1) = New ProfileCellRange(currCellIdx, currStationStart, finalEnd)
                        currStationStart = Double.NaN
                    End If
                    mergedProfCell.Add(currRange)
                    currCellIdx = currRange.Cell
                End If

            Next
            ' Closes a run that lasts to the end of the list, which the loop itself never closes.
            If Double.IsNaN(currStationStart) = False Then
                mergedProfCell(mergedProfCell.Count - 1) = New ProfileCellRange(currCellIdx, currStationStart, profileCells.Last.StationEnd)
            End If
            profileCells = mergedProfCell
        End If

        Return profileCells
    End Function

    ''' <summary>
    ''' Returns the first indexed candidate cell whose polygon contains the point, or -1 if none
    ''' does.
    ''' </summary>
    Public Function GetCell(pt As PointM) As Integer
        Dim ci = SharedData.GetMeshCellSpatialIndex(Me)
        Dim elns = ci.GetElements(pt.X, pt.Y)
        For Each c In elns
            If CellPolygon(c).Contains(pt) Then
                Return c
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Each candidate cell gives at most one range, in segment-local stations from 0 to the segment
    ''' length, and the result is sorted by start.
    ''' </summary>
    Public Function CellsUnderSegment(segment As SegmentM) As List(Of ProfileCellRange)
        Dim cellSegs As New List(Of ProfileCellRange)
        Dim ci = SharedData.GetMeshCellSpatialIndex(Me)
        Dim elns = ci.GetElements(segment)
        For Each c In elns
            Dim cpoly As Polygon = CellPolygon(c) 'use actual edge cell, not polygon approximation - would be faster, but results look like they were periodically missing cells..
            Dim containsA = cpoly.Contains(segment.A)
            Dim containsB = cpoly.Contains(segment.B)
            ' With both ends inside the cell, the whole segment belongs to it and no intersection
            ' test is needed.
            If containsA AndAlso containsB Then
                cellSegs.Add(New ProfileCellRange(c, 0.0,
            segment.Length))
                Continue For
            End If

            Dim intersections As List(Of PointIntersect) = cpoly.GetLineIntersectionMulti(segment)

            'determine station of segment start and end within cell.
            If intersections Is Nothing OrElse intersections.Count() = 0 Then
                ' Candidates that neither contain an endpoint nor cross the segment are only
                ' bounding-box hits and are dropped.
                Continue For
            End If

            ' BFraction is scaled by the segment length below, so it is the fraction along the
            ' segment; the extreme crossings bound the part inside the cell.
            Dim minFrac As Double = intersections(0).BFraction
            Dim maxFrac As Double = intersections(0).BFraction
            Dim segLen As Double = segment.Length

            For intEl = 1 To intersections.Count - 1
                minFrac = Math.Min(minFrac, intersections(intEl).BFraction)
                maxFrac = Math.Max(maxFrac, intersections(intEl).BFraction)
            Next

            ' The endpoint inside the cell fixes one end of the range. For example, on a segment
            ' of length 20 with crossings at 0.25 and 0.6 and neither end inside, the range is 5
            ' to 12.
            If containsA = True Then
                cellSegs.Add(New ProfileCellRange(c, 0.0, segLen * maxFrac))
            ElseIf containsB = True Then
                cellSegs.Add(New ProfileCellRange(c, segLen * minFrac, segLen))
            Else
                cellSegs.Add(New ProfileCellRange(c, segLen * minFrac, segLen * maxFrac))
            End If
        Next

        cellSegs.Sort(AddressOf ProfileCellRange.CompareStationStart)
        Return cellSegs
    End Function

    ''' <summary>
    ''' Gathers cellA and cellB of every listed face and keeps each index once; a -1 cell on any
    ''' face also appears once.
    ''' </summary>
    Public Function UniqueCellsAroundFaces(uniqueFaces As List(Of Integer)) As List(Of Integer)
        Dim CAs = From f In uniqueFaces Select Faces(f).cellA
        Dim CBs = From f In uniqueFaces Select Faces(f).cellB

        Dim ucs = CAs.Concat(CBs).Distinct.ToList
        Return ucs
    End Function

    ''' <summary>
    ''' Fills the caller's buffer with the face's full point chain, fpA, then any internal points,
    ''' then fpB, clearing it first so the buffer can be reused.
    ''' </summary>
    Public Sub PointsOnFace(f As Int32, pts As PointMs)
        pts.Clear()
        Dim thisFace As Mesh.Face = Faces(f)
        pts.Add(New PointM(FacePoints(thisFace.fpA).Point))
        If thisFace.InternalPoints Is Nothing = False Then
            pts.AddRange(thisFace.InternalPoints)
        End If
        pts.Add(New PointM(FacePoints(thisFace.fpB).Point))
    End Sub

    Public Function PointsOnFace(f As Integer) As PointMs
        Dim pts As New PointMs
        PointsOnFace(f, pts)
        Return pts
    End Function

    ''' <summary>
    ''' Writes the part of the face before the midside point. Internal point i is vertex i+1 of the
    ''' face, so SegmentIndex k keeps internal points 0 to k-1; for example, with three internal
    ''' points and k=2 the result is fpA, ip0, ip1, midside.
    ''' </summary>
    Public Sub PointsOnFaceBeforeMidside(face As Mesh.Face, mPt As Mesh.FaceMidside, pts As PointMs)
        pts.Clear()
        pts.Add(New PointM(FacePoints(face.fpA).Point))
        If face.InternalPoints Is Nothing = False Then
            For ptIdx = 0 To mPt.SegmentIndex - 1
                pts.Add(face.InternalPoints(ptIdx))
            Next
        End If
        pts.Add(New PointM(mPt.Point.X, mPt.Point.Y))
    End Sub

    ''' <summary>
    ''' Writes the matching part after the midside point, so the midside point starts this chain and
    ''' ends the chain from PointsOnFaceBeforeMidside; with k=2 and three internal points the result
    ''' is midside, ip2, fpB.
    ''' </summary>
    Public Sub PointsOnFaceAfterMidside(face As Mesh.Face, mPt As Mesh.FaceMidside, pts As PointMs)
        pts.Clear()
        pts.Add(New PointM(mPt.Point.X, mPt.Point.Y))
        If face.InternalPoints Is Nothing = False Then
            For ptIdx = mPt.SegmentIndex To face.InternalPoints.Count - 1
                pts.Add(face.InternalPoints(ptIdx))
            Next
        End If
        pts.Add(New PointM(FacePoints(face.fpB).Point))
    End Sub

    ''' <summary>
    ''' Checks every face of the cell; the -1 test makes the first face win by default. A cell with
    ''' no faces returns -1 with fDistance at Double.MaxValue.
    ''' </summary>
    Public Function NearestFaceInCell(c As Int32, point As PointM, Optional ByRef fDistance As Double = Double.NaN) As Int32
        Dim cell As Mesh.Cell = _cells(c)

        Dim nearestFaceIdx As Integer = -1
        fDistance = Double.MaxValue
        For Each f In cell.Faces
            Dim fd As Double = FacePolyline(f).DistanceToPoint(point)
            If nearestFaceIdx = -1 OrElse fd < fDistance Then
                nearestFaceIdx = f
                fDistance = fd
            End If
        Next
        Return nearestFaceIdx
    End Function

#Region "progress"

#End Region

#Region "spatial indexing"
    ''' <summary>
    ''' Builds a segment index over the perimeter and reports how long it took through the progress
    ''' reporter.
    ''' </summary>
    Public Function ComputePerimeterSpatialIndex() As DistinctSpatialIndex
        Dim S = Stopwatch.StartNew
        Dim si = DistinctSpatialIndex.CreateSegmentIndex(_perimeter)
        S.Stop()
        _progressReporter.ReportMessage("Perimeter Spatial Index computed in " & S.ElapsedMilliseconds.ToString & " ms")
        Return si
    End Function

#End Region

    ''' <summary>
    ''' Computed only once; later calls do nothing, even if the faces have since changed.
    ''' </summary>
    Public Sub EnsureFaceNormals()
        If _faceNormal Is Nothing Then
            ReDim _faceNormal(Faces.Count - 1)
            For f = 0 To Faces.Count - 1
                ' Each normal is the negated perpendicular unit vector of the face segment, stored
                ' as Single.
                With Me.FaceSegment(f).PerpendicularUnitVector
                    _faceNormal(f).X = CSng(-.X)
                    _faceNormal(f).Y = CSng(-.Y)
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the array filled by EnsureFaceNormals; it is Nothing until that method has run.
    ''' </summary>
    Public Function FaceNormal(f As Integer) As Mesh.Vector2D
        Return _faceNormal(f)
    End Function

    ''' <summary>
    ''' Fits a plane through the face values placed at the points the delegate gives, then evaluates
    ''' it at the cell center. Returns -9999 when every face value is -9999.
    ''' </summary>
    Public Function GetCellValueFromFaces(cIdx As Integer, faceValues As Single(), GetFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single
        Dim c = _cells(cIdx)
        Dim cAvgPt As New PlanarRegressionZ(c.Point)

        'Loop through faces.
        For Each f In c.Faces
            Dim fVal = faceValues(f)
            If fVal <> -9999.0F Then
                cAvgPt.Add(GetFaceApplicationPoint.Invoke(f), fVal)
            End If
        Next

        If cAvgPt.Count() = 0 Then
            Return -9999.0F
        Else
            Return CSng(cAvgPt.SolveZ)
        End If
    End Function

    ''' <summary>
    ''' Same fit as the single-array overload, but each face has a value for each side, and the side
    ''' is chosen by whether this cell is the face's cellA.
    ''' </summary>
    Public Function GetCellValueFromFaces(cidx As Integer, faceValues As Mesh.FaceValues(), GetFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single
        Dim c = _cells(cidx)
        Dim cAvgPt As New PlanarRegressionZ(c.Point)

        'Loop through faces.
        For Each f In c.Faces
            Dim thisFace = Faces(f)
            Dim fVal As Single
            If cidx = thisFace.cellA Then
                'need value for just cellA, or critical area value (ts, ts, td) for cellA.
                fVal = faceValues(f).ValueA
            Else
                fVal = faceValues(f).ValueB
            End If
            If fVal <> -9999.0F Then
                cAvgPt.Add(GetFaceApplicationPoint.Invoke(f), fVal)
            End If
        Next

        If cAvgPt.Count() = 0 Then
            Return -9999.0F
        Else
            Return CSng(cAvgPt.SolveZ)
        End If
    End Function

    ''' <summary>
    ''' Uses the same regression as the cell version but is centered on the facepoint, using every
    ''' face that meets it.
    ''' </summary>
    Public Function GetFacepointValueFromFaces(fpIdx As Integer, faceValues As Single(), GetFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single
        Dim fp = FacePoints(fpIdx)
        Dim fpAvgPt As New PlanarRegressionZ(fp.Point)

        'Loop through faces.
        For Each f In fp.Faces
            Dim fVal = faceValues(f)
            If fVal <> -9999.0F Then
                fpAvgPt.Add(GetFaceApplicationPoint.Invoke(f), fVal)
            End If
        Next

        If fpAvgPt.Count() = 0 Then
            Return -9999.0F
        Else
            Return CSng(fpAvgPt.SolveZ)
        End If
    End Function

    ''' <summary>
    ''' Fits a plane through the cell's facepoint values, using the facepoint after each face with
    ''' respect to this cell, and evaluates it at the cell center.
    ''' </summary>
    Public Function GetCellValueFromFacePoints(cidx As Integer, fpValues As Single()) As Single
        Dim c = _cells(cidx)
        Dim ptAvg As New PlanarRegressionZ(c.Point)

        'Loop through faces.
        For Each fc In c.Faces
            Dim f = Faces(fc)

            'Get next in-face facepoint, for ccw polygons.  This is the second face-point.
            Dim fp = f.GetFPNext(cidx)

            Dim fv = fpValues(fp)

            If fv <> -9999.0F Then
                Dim p = FacePoints(fp)
                ptAvg.Add(p.Point, fv) 'Adding this facepoint value to list.
            End If
        Next

        If ptAvg.Count() = 0 Then
            Return -9999.0F
        Else
            Return CSng(ptAvg.SolveZ) 'Try solving non-centercell fit (weighted face average), even for cells that have a center value.  Another neat option.
        End If
    End Function

    ''' <summary>
    ''' A missing cell (-1) counts the same as a -9999 value. Either missing side returns the other
    ''' side's value, so both missing gives -9999; for example, 2 and 4 give 3.
    ''' </summary>
    Public Function GetFaceValueFromCells(fIdx As Integer, cellValues As Single()) As Single
        'push value up to face from cells on either side.
        Dim f = Faces(fIdx)

        'Average data.
        Dim cidA As Integer = f.cellA, cidB As Integer = f.cellB
        Dim vA As Single = If(cidA = -1, -9999.0F, cellValues(cidA)), vB As Single = If(cidB = -1, -9999.0F, cellValues(cidB))

        If vA = -9999.0F Then
            Return vB
        End If

        If vB = -9999.0F Then
            Return vA
        End If

        Return CSng((vA + vB) / 2)
    End Function

    ''' <summary>
    ''' Gathers one value per cell face, in the cell's face order, taken from the facepoint before
    ''' that face with respect to this cell.
    ''' </summary>
    Public Function GetFPLocalValues(cIdx As Integer, fpGlobalValues As Single()) As Single()
        Dim cell = _cells(cIdx)
        Dim tVals(cell.Faces.Count - 1) As Single
        For ctr = 0 To tVals.Count - 1
            Dim lv = ctr 'local value index
            Dim fIdx = cell.Faces(ctr)
            Dim face = Faces(fIdx)
            Dim fPrevIdx = face.GetFPPrev(cIdx)
            tVals(lv) = fpGlobalValues(fPrevIdx)
        Next
        Return tVals
    End Function

    ''' <summary>
    ''' The same gathering as the Single overload, for vector values.
    ''' </summary>
    Public Function GetFPLocalValues(cIdx As Integer, fpGlobalValues As Mesh.Vector2D()) As Mesh.Vector2D()
        Dim cell = _cells(cIdx)
        Dim tVals(cell.Faces.Count - 1) As Mesh.Vector2D
        For ctr = 0 To tVals.Count - 1
            Dim lv = ctr 'local value index
            Dim fIdx = cell.Faces(ctr)
            Dim face = Faces(fIdx)
            Dim fPrevIdx = face.GetFPPrev(cIdx)
            tVals(lv) = fpGlobalValues(fPrevIdx)
        Next
        Return tVals
    End Function

    ''' <summary>
    ''' Here each facepoint holds one value for each face it touches, and the face's position in the
    ''' facepoint's face list picks which value to use.
    ''' </summary>
    Public Function GetFPLocalValues(cIdx As Integer, fpValuesPerCell As Single()()) As Single()
        Dim cell = _cells(cIdx)
        Dim tVals(cell.Faces.Count - 1) As Single
        For ctr = 0 To tVals.Count - 1
            Dim lv = ctr 'local value index
            Dim fIdx = cell.Faces(ctr)
            Dim face = Faces(fIdx)
            Dim fPrevIdx = face.GetFPPrev(cIdx)
            tVals(lv) = fpValuesPerCell(fPrevIdx)(FacePoints(fPrevIdx).Faces.IndexOf(fIdx))
        Next
        Return tVals
    End Function

#Region "Debug graphics"
    ''' <summary>
    ''' Returns at once when no RasMapper is available. Each layer replaces any existing node with
    ''' the same key; the three TIN layers are added unchecked, and the perimeter layer is skipped
    ''' when it cannot be built.
    ''' </summary>
    Public Sub DebugExportAll()
        If SharedData.RasMapper Is Nothing Then
            Exit Sub
        End If

        Dim r = SharedData.RasMapper
        Dim nodeKey = "Graph Nodes (No virtual)", edgeKey = "Graph Edges"

        Dim pL = ExportNodeLayer(nodeKey)
        If r.MapLayersGroup.Nodes.ContainsKey(nodeKey) Then
            r.MapLayersGroup.Nodes.RemoveByKey(nodeKey)
        End If
        r.MapLayersGroup.Nodes.Add(pL)
        pL.Checked = True

        Dim pG = ExportEdgeLayer(edgeKey)
        If r.MapLayersGroup.Nodes.ContainsKey(edgeKey) Then
            r.MapLayersGroup.Nodes.RemoveByKey(edgeKey)
        End If
        r.MapLayersGroup.Nodes.Add(pG)
        pG.Checked = True

        Dim meshPerimKey = "Mesh Perimeter"
        Dim mPerimL = ExportPerimeterLayer(meshPerimKey)
        If mPerimL Is Nothing = False Then
            If r.MapLayersGroup.Nodes.ContainsKey(meshPerimKey) Then
                r.MapLayersGroup.Nodes.RemoveByKey(meshPerimKey)
            End If
            r.MapLayersGroup.Nodes.Add(mPerimL)
            mPerimL.Checked = True
        End If
        Dim meshFPKey = "Mesh FacePoints"
        Dim mFPL = ExportFacePointLayer(meshFPKey)
        If r.MapLayersGroup.Nodes.ContainsKey(meshFPKey) Then
            r.MapLayersGroup.Nodes.RemoveByKey(meshFPKey)
        End If
        r.MapLayersGroup.Nodes.Add(mFPL)
        mFPL.Checked = True

        Dim faceKey = "Mesh Faces"
        Dim mFL = ExportFaceLayer(faceKey)
        If r.MapLayersGroup.Nodes.ContainsKey(faceKey) Then
            r.MapLayersGroup.Nodes.RemoveByKey(faceKey)
        End If
        r.MapLayersGroup.Nodes.Add(mFL)
        mFL.Checked = True

        Dim meshTriKey = "Mesh TIN"
        Dim tinL = ExportMeshTINLayer(meshTriKey)
        If r.MapLayersGroup.Nodes.ContainsKey(meshTriKey) Then
            r.MapLayersGroup.Nodes.RemoveByKey(meshTriKey)
        End If
        r.MapLayersGroup.Nodes.Add(tinL)
        tinL.Checked = False

        Dim permTinKey = "Perimeter TIN"
        Dim perimTinL = ExportPerimTINLayer(permTinKey)
        If r.MapLayersGroup.Nodes.ContainsKey(permTinKey) Then
            r.MapLayersGroup.Nodes.RemoveByKey(permTinKey)
        End If
        r.MapLayersGroup.Nodes.Add(perimTinL)
        perimTinL.Checked = False

        Dim mphirTinKey = "Merged TIN (experimental)"
        Dim mergedTin = ExportMergedTINLayer(mphirTinKey)
        If r.MapLayersGroup.Nodes.ContainsKey(mphirTinKey) Then
            r.MapLayersGroup.Nodes.RemoveByKey(mphirTinKey)
        End If
        r.MapLayersGroup.Nodes.Add(mergedTin)
        mergedTin.Checked = False
    End Sub

    ''' <summary>
    ''' Triangulates the perimeter alone and exports it as a TIN layer.
    ''' </summary>
    Public Function ExportPerimTINLayer(name As String) As FeatureLayer
        Dim pTin = GetPerimeterTin(_perimeter)
        Return ExportTINLayer(name, pTin)
    End Function

    ''' <summary>
    ''' Triangulates the centers of cells with more than one face, using the perimeter as the
    ''' boundary and a minimum resolution of 1e-6.
    ''' </summary>
    Public Function ExportMergedTINLayer(name As String) As FeatureLayer
        Dim minResolution As Double = 0.000001
        Dim TINF As New DelaunayTINFactory(minResolution)
        Dim pts As New PointMs
        For Each cell As Mesh.Cell In _cells
            If cell.Faces Is Nothing = False AndAlso cell.Faces.Count > 1 Then
                pts.Add(New PointM(cell.Point))
            End If
        Next

        Dim e As New Extent(_perimeter)

        Dim proxGrid As New ProximityGrid(e)
        'if face is narrower or shorter than twice the allotted resolution, place a point in the center of the face so we don't get odd face triangulation effects after the fact.
        For Each face In Faces
            If face.cellA = -1 OrElse face.cellB = -1 Then
                Continue For
            End If
            ' Faces shorter or narrower than twice the resolution get their center point added to
            ' the proximity grid.
            If face.GetLength(Me) < 2 * minResolution OrElse face.GetWidth(Me) < 2 * minResolution Then
                'place point in center of face.
                Dim cPoint = face.GetCenter(Me)
                proxGrid.AddPoint(cPoint, cPoint.X, cPoint.Y)
            End If
        Next

        Dim tin As DevelopmentTin = TINF.ComputeTIN(_perimeter, Nothing, pts, Nothing, False, , , , , , )
        Return ExportTINLayer(name, tin)
    End Function

    ''' <summary>
    ''' Uses the same cell-center selection as ExportMergedTINLayer, but the triangulation is built
    ''' by GetValidateMeshTIN over the mesh extent, with no progress reporting.
    ''' </summary>
    Public Function ExportMeshTINLayer(name As String) As FeatureLayer
        Dim pts As New PointMs
        For Each cell As Mesh.Cell In _cells
            If cell.Faces Is Nothing = False AndAlso cell.Faces.Count > 1 Then
                pts.Add(New PointM(cell.Point))
            End If
        Next
        Dim e As New Extent(_perimeter)
        Dim tin As DevelopmentTin = Nothing

        GetValidateMeshTIN(pts, tin, _extent, Utility.Progress.ProgressReporter.None)

        Return ExportTINLayer(name, tin)
    End Function

    ''' <summary>
    ''' Exports the version of the TIN that includes deleted triangles, as a single feature.
    ''' </summary>
    Private Function ExportTINLayer(name As String, tin As DevelopmentTin) As FeatureLayer
        Dim f As New TinFeatureLayer(name)
        f.AddFeature(tin.MakeTinWithDeletedTris)
        Return f
    End Function

    Public Function ExportNodeLayer(name As String) As FeatureLayer
        Dim f As New PointFeatureLayer(name)
        Dim idxColName = "Index"
        f.AddAttributeColumn(idxColName, GetType(Int32))
        For cIdx = 0 To _cells.Count - 1
            Dim c = _cells(cIdx)
            ' Skips only cells with no face list or exactly one face, so a cell whose face list is
            ' empty still gets a point.
            If c.Faces Is Nothing = False AndAlso c.Faces.Count <> 1 Then
                Dim pt As New Point(c.Point)
                Dim ft = f.AddFeature(pt)
                ft(idxColName) = cIdx
            End If
        Next
        Return f
    End Function

    ''' <summary>
    ''' Adds one point per facepoint, with its index stored in the attribute column.
    ''' </summary>
    Public Function ExportFacePointLayer(name As String) As FeatureLayer
        Dim f As New PointFeatureLayer(name)
        Dim idxColName = "Index"
        f.AddAttributeColumn(idxColName, GetType(Int32))
        For fpIdx = 0 To FacePoints.Count - 1
            Dim fp = FacePoints(fpIdx)
            Dim pt As New Point(fp.Point)
            Dim ft = f.AddFeature(pt)
            ft(idxColName) = fpIdx
        Next
        Return f
    End Function

    Public Function ExportFaceLayer(name As String) As FeatureLayer
        Dim f As New PolylineFeatureLayer(name)
        Dim idxColName = "Index"
        f.AddAttributeColumn(idxColName, GetType(Int32))
        For fIdx = 0 To Faces.Count - 1
            Dim face = Faces(fIdx)
            Dim pts As New PointMs
            Dim fpA = face.fpA
            Dim fpB = face.fpB
            ' Faces with a negative facepoint index are left out.
            If fpA >= 0 AndAlso fpB >= 0 Then
                Dim fpMA = FacePoints(face.fpA)
                Dim fpMB = FacePoints(face.fpB)
                pts.Add(New PointM(fpMA.Point.X, fpMA.Point.Y))
                If face.InternalPoints Is Nothing = False Then
                    For ipCtr = 0 To face.InternalPoints.Count - 1
                        pts.Add(face.InternalPoints(ipCtr))
                    Next
                End If
                pts.Add(New PointM(fpMB.Point.X, fpMB.Point.Y))

                Dim fPoly As New Polyline(pts)
                Dim frow = f.AddFeature(fPoly)
                frow(idxColName) = fIdx
            End If
        Next
        Return f
    End Function

    ''' <summary>
    ''' Links the centers of the two cells on each face; faces with a -1 on either side are left
    ''' out.
    ''' </summary>
    Public Function ExportEdgeLayer(name As String) As FeatureLayer
        Dim f As New PolylineFeatureLayer(name)
        Dim idxColNameA = "Cell A", idxColNameB = "Cell B"
        f.AddAttributeColumn(idxColNameA, GetType(Int32))
        f.AddAttributeColumn(idxColNameB, GetType(Int32))
        For fIdx = 0 To Faces.Count - 1
            Dim face = Faces(fIdx)
            Dim cA = face.cellA, cB = face.cellB
            If cA <> -1 AndAlso cB <> -1 Then
                Dim pts As New PointMs
                pts.Add(New PointM(_cells(cA).Point))
                pts.Add(New PointM(_cells(cB).Point))
                Dim fRow = f.AddFeature(New Polyline(pts))
                fRow(idxColNameA) = cA
                fRow(idxColNameB) = cB
            End If
        Next
        Return f
    End Function

    Public Function ExportPerimeterLayer(name As String) As FeatureLayer
        ' An invalid perimeter yields Nothing, which DebugExportAll checks for.
        If _perimeter.IsValid = False Then
            Return Nothing
        End If

        Dim perimLayer As New PolylineFeatureLayer(name)
        ' Adds one two-point polyline for each pair of consecutive perimeter vertices, so n
        ' vertices give n-1 features.
        For ctr = 0 To _perimeter.Count - 2
            Dim pts As New PointMs
            pts.Add(_perimeter.PointM(ctr))
            pts.Add(_perimeter.PointM(ctr + 1))
            perimLayer.AddFeature(New Polyline(pts))
        Next
        Return perimLayer

    End Function

#End Region


End Class
