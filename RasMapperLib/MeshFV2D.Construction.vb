Imports Geospatial.Core
Imports Geospatial.GDALAssist
Imports Geospatial.VectorGeneric
Imports RasMapperLib.Mesh
Imports RasMapperLib.TinHelpers
Imports Utility.Extensions
Imports Utility.Parallel
Imports Utility.Progress

Partial Public Class MeshFV2D
    Inherits Feature

#Region "ATTRIBUTES"

#End Region

#Region "Methods - Initializers"

    Private Sub SetCellsAndFaces(meshTIN As DevelopmentTin,
                                 perimeterDevTIN As DevelopmentTin,
                                 bufferedPerimeterDevTIN As DevelopmentTin,
                                 perimeterSpatialIndex As DistinctSpatialIndex,
                                 reporter As ProgressReporter)
        Dim runTime As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        ' True when the line touches nothing in the perimeter index.
        Dim testLineOutOfBounds As Func(Of SegmentM, Boolean) =
            Function(vectorLine As SegmentM) As Boolean
                Return Not perimeterSpatialIndex.IntersectMulti(vectorLine).Any()
            End Function

        ' RULE: a VForm cell is on the perimeter and is a boundary cell if its circumcenter is not in the
        '  perimeter and is not a boundary cell if it does have its circumcenter within the perimeter.

        ' Develop cells and faces together. Search only Delaunay triangles that contain a vertex of this point
        For triIdx = 0 To meshTIN.Triangles.Count - 1

            If triIdx Mod 1000 = 0 Then
                reporter.ReportProgress(CInt(100 * (triIdx / meshTIN.Triangles.Count)))
            End If

            Dim t = meshTIN.Triangles(triIdx)
            For Each pointIdx In {t.p0, t.p1, t.p2}
                ' TIN point indexes count the super points first. Subtracting SUPER_POINT_COUNT
                ' turns a TIN point index into a cell index, and a negative result is a super
                ' point, which has no cell.
                pointIdx -= DelaunayTINFactory.SUPER_POINT_COUNT
                If pointIdx >= 0 AndAlso Not _cells(pointIdx).IsInitialized() Then

                    ' Get all triangles that connect to this point
                    Dim connected = meshTIN.TriEdgeTri(pointIdx + DelaunayTINFactory.SUPER_POINT_COUNT, triIdx)
                    Dim cell As New Cell With {
                        .Point = New Point2Double(meshTIN.Points(pointIdx + DelaunayTINFactory.SUPER_POINT_COUNT)),
                        .Faces = New List(Of Integer)
                    }
                    For connectedIdx = 0 To connected.Count - 1
                        Dim preceedingTriIdx = connected(connectedIdx).Item1
                        Dim connectedPointIdx =
                            connected(connectedIdx).Item2 - DelaunayTINFactory.SUPER_POINT_COUNT
                        Dim nextTriIdx = connected(connectedIdx).Item3
                        Dim priorCellIsOutOfBounds = False
                        Dim nextCellIsOutOfBounds = False
                        If connectedPointIdx >= 0 Then
                            Dim connectedCell = _cells(connectedPointIdx)
                            ' The face shared with an already built neighbour was created from
                            ' that neighbour's side. It is looked up and reused here so that the
                            ' edge never gets two faces.
                            If connectedCell.IsInitialized() Then
                                ' Add faces from around connected points
                                Dim faceIdx As Integer
                                For Each faceIdx In connectedCell.Faces
                                    If Faces(faceIdx).IsEitherCell(pointIdx) Then
                                        cell.Faces.Add(faceIdx)
                                        Dim nextCwFaceIdx =
                                            connectedCell.NextCWFaceByGlobalIndex(faceIdx)
                                        ' The search stops when the neighbour's next clockwise
                                        ' face has a real cell on the far side. Otherwise a face
                                        ' with only cellA set is added right after the shared one,
                                        ' to keep this cell's perimeter side in order.
                                        If Faces(nextCwFaceIdx).OtherCell(connectedPointIdx) <> -1 Then
                                            Exit For
                                        End If
                                        ' I cannot figure this out - the next CW face is a
                                        '  perimeter face, but for whatever reason this step is
                                        '  needed to prevent the two perimeter faces from
                                        '  overlapping one another
                                        Dim faceAdd As New Face With {
                                            .cellA = pointIdx
                                        }
                                        Faces.Add(faceAdd)
                                        cell.Faces.Add(Faces.Count - 1)
                                        Exit For
                                    End If
                                Next
                            Else
                                Dim face As New Face With {
                                    .cellA = pointIdx,
                                    .cellB = connectedPointIdx
                                }
                                Dim segm As New SegmentM(
                                    meshTIN.Points(pointIdx + DelaunayTINFactory.SUPER_POINT_COUNT),
                                    meshTIN.Points(connectedPointIdx + DelaunayTINFactory.SUPER_POINT_COUNT))
                                ' The circumcenters of the triangles on either side of the edge
                                ' are the two ends of the face. An end counts as out of bounds if
                                ' it falls outside the buffered perimeter or its triangle is
                                ' deleted.
                                Dim circumcenterPrior = meshTIN.TriangleCircumcircle(preceedingTriIdx)
                                Dim circumcenterNext = meshTIN.TriangleCircumcircle(nextTriIdx)
                                If Not bufferedPerimeterDevTIN.ContainsPoint(
                                    circumcenterPrior) OrElse
                                   meshTIN.Triangles(preceedingTriIdx).IsDeleted Then
                                    priorCellIsOutOfBounds = True
                                End If
                                If Not bufferedPerimeterDevTIN.ContainsPoint(circumcenterNext) OrElse
                                   meshTIN.Triangles(nextTriIdx).IsDeleted Then
                                    nextCellIsOutOfBounds = True
                                End If

                                ' If the circumcenters are so close we may as well call
                                '  it the same point, only draw a face between them if at
                                '  least one circumcic center is out of bounds
                                Dim cutoff = segm.Length * ActualMinFaceLengthRatio
                                Dim circumcenterDistance = circumcenterPrior.DistanceTo(circumcenterNext)
                                ' Written as Not (distance < cutoff) so that a NaN distance still
                                ' keeps the face. Example: an edge of length 10 with a ratio of
                                ' 0.01 gives a cutoff of 0.1, so circumcenters 0.05 apart make no
                                ' face unless one of them is out of bounds.
                                If Not (circumcenterDistance < cutoff) OrElse
                                   priorCellIsOutOfBounds OrElse nextCellIsOutOfBounds Then

                                    ' We also don't care about faces that cut across both boundary
                                    '  cells on the outside of the mesh that will create bad facepoint
                                    '  conxnx later. These will be removed later anyway.
                                    ' Only filter boundary circumcircle edge if both cells are boundary
                                    Dim segmCircum = New SegmentM(circumcenterPrior, circumcenterNext)
                                    ' A face is dropped only when both circumcenters are out of
                                    ' bounds and the line between them crosses the perimeter,
                                    ' because testLineOutOfBounds is True only when that line
                                    ' meets nothing in the perimeter index. If either circumcenter
                                    ' is in bounds, the face is always kept.
                                    If Not priorCellIsOutOfBounds OrElse
                                       Not nextCellIsOutOfBounds OrElse
                                       testLineOutOfBounds(segmCircum) Then

                                        Faces.Add(face)
                                        cell.Faces.Add(Faces.Count - 1)

                                        ' otherwise wait until the next cell to add the a face

                                        ' New Perimeter Face
                                        If nextCellIsOutOfBounds Then
                                            Dim faceAdd As New Face With {
                                                .cellA = pointIdx
                                            }
                                            Faces.Add(faceAdd)
                                            cell.Faces.Add(Faces.Count - 1)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Fixed as an array once every face around the point is collected. Later
                    ' insertions copy it out to a list and back, as in
                    ' InsertBoundaryFacepointMaintainIndexing.
                    cell.Faces = cell.Faces.ToArray
                    _cells(pointIdx) = cell
                End If
            Next
        Next

        runTime.Stop()

        _progressReporter.ReportMessage(
            $"SetCellsAndFaces: {runTime.ElapsedMilliseconds} ms")

    End Sub

    Private Sub AdHocFixPerimeterIssues(perimeterDevTIN As DevelopmentTin)
        ' Adhoc method to fix perimeter issues. There are known cases where internal facepoints fall within the buffer

        For faceIdx = 0 To Faces.Count - 1
            Dim face = Faces(faceIdx)
            Dim pts = PointsOnFace(faceIdx)
            Dim fails = False
            For ptIdx = 0 To pts.Count - 1
                Dim pt = pts(ptIdx)
                If Not perimeterDevTIN.ContainsPointBufferedFavorInBounds(pt, _filterToleranceTIN / 10) Then
                    fails = True
                    Exit For
                End If
            Next
            If fails Then
                Dim fpPrev = FacePoints(face.fpA)
                Dim fpNext = FacePoints(face.fpB)

            End If

        Next


    End Sub

    Private Function SetFacepoints(
            perimeterSpatialIndex As DistinctSpatialIndex,
            perimDevTin As DevelopmentTin) As Boolean
        Dim runTime As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        ' Keyed by perimeter face index. The first walk that reaches a perimeter face stores its
        ' perimeter point here, and the second walk takes it out and fills the face's
        ' InternalPoints with the perimeter vertices between the two points.
        Dim perimeterFacePointDictionary As New Dictionary(Of Integer, PointOnPolyline)
        Dim vectorLinesMaybeWrong As New List(Of Integer)
        Dim cellWithPerimPtToFix As New List(Of Integer)
        ' Perimeter faces shorter than the minimum or longer than 0.6 of the perimeter length are
        ' collected for CollapseFaces. Example: a perimeter of 1000 gives a maximum of 600.
        Dim minLength = MinAllowedFaceLength()
        Dim maxLength = CSng(_perimeter.Length * 0.6)
        ' For each cell. Cells will be secondary as they are uniquely generated during the face traversal process.
        For cellIdx = 0 To _cells.Count - 1
            Dim cell = _cells(cellIdx)

            ' For a cell for each face find the first face that may start a facepoint boundary condition
            For faceIdx = 0 To cell.Faces.Count - 1
                ' A walk only starts from a face side whose previous facepoint is still unset, so
                ' each facepoint is created once.
                If Faces(cell.Faces(faceIdx)).GetFPPrev(cellIdx) = -1 Then
                    ' Loop through the preceeding travel_CCW until we encounter either a
                    '  boundary or a facepoint
                    Dim hitPerimeterPolygon As Boolean = False
                    Dim prevPerimPointOnPolyline As PointOnPolyline = Nothing
                    Dim nextPerimPoint As Point2Double =
                            ComputeFPPrev(cellIdx, faceIdx, _perimeter, prevPerimPointOnPolyline, hitPerimeterPolygon, cellWithPerimPtToFix)
                    ' No facepoint could be placed for this face, so this face is skipped.
                    If nextPerimPoint.IsUndefined Then
                        Continue For
                    End If

                    Dim fp As New FacePoint(nextPerimPoint)
                    Dim fpFaces As New List(Of Integer)
                    fp.Faces = fpFaces
                    FacePoints.Add(fp)
                    Dim fpIdx As Integer = FacePoints.Count - 1

                    ' prime the "do loop loop" with the first side, since we know its not -1.
                    Dim currentCellIdx As Integer = cellIdx
                    Dim currentCell As Cell = _cells(cellIdx)
                    Dim currentFaceIdx As Integer = cell.Faces(faceIdx)
                    Dim currentFace As Face = Faces(currentFaceIdx)

                    ' The starting face is marked before the walk, so a walk that goes all the way
                    ' round stops at 293 when it returns to this face.
                    currentFace.SetFPPrev(currentCellIdx, fpIdx)
                    fpFaces.Add(currentFaceIdx)
                    Dim canWalkPrev As Boolean = False

                    Do
                        ' Walk along the perimeter if we hit it, otherwise walk to the next cell
                        If currentFace.OtherCell(currentCellIdx) = -1 Then
                            If Not hitPerimeterPolygon Then
                                ' We didn't intersect the perimeter, but we are a perimeter cell.
                                cellWithPerimPtToFix.Add(cellIdx)
                            End If
                            If perimeterFacePointDictionary.ContainsKey(currentFaceIdx) Then
                                Dim nextPerimPtIntersect As PointOnPolyline = perimeterFacePointDictionary(currentFaceIdx)
                                If prevPerimPointOnPolyline Is Nothing OrElse nextPerimPtIntersect Is Nothing Then
                                    ' A missing perimeter point at either end of a perimeter face
                                    ' sets FatalPerimeterError. It then still passes through the
                                    ' normal exit and returns ValidatePerimeterErrors.
                                    GoTo EndFunctionWithError
                                End If
                                Dim pointsBetween As New PointMs
                                _perimeter.PointsBetweenExclusive(prevPerimPointOnPolyline,
                                                                  nextPerimPtIntersect,
                                                                  pointsBetween)
                                perimeterFacePointDictionary.Remove(currentFaceIdx)
                                currentFace.InternalPoints = pointsBetween

                                Dim length = FaceSegment(currentFaceIdx).Length
                                If length < minLength Then
                                    vectorLinesMaybeWrong.Add(currentFaceIdx)
                                ElseIf length > maxLength Then
                                    vectorLinesMaybeWrong.Add(currentFaceIdx)
                                End If
                                currentFace.SetFPPrev(currentCellIdx, fpIdx)
                            Else
                                ' The stored point may be Nothing. That is only caught at 252 or
                                ' 323, when a second walk reaches the same face.
                                perimeterFacePointDictionary.Add(currentFaceIdx, prevPerimPointOnPolyline)
                                currentFace.SetFPPrev(currentCellIdx, fpIdx)
                            End If
                            canWalkPrev = True

                            ' If the fp contains a face that already contains this cell, end nicely. Favor ending at the first face
                            '   This prevents infinite loops
                            If fpFaces.Contains(currentFaceIdx) Then
                                Exit Do
                            End If
                            ' The counter-clockwise walk prepends and the clockwise walk (350,
                            ' 368) appends, so fpFaces ends up in a single rotational order around
                            ' the facepoint.
                            AddBeginning(fpFaces, currentFaceIdx)
                            Exit Do
                        Else
                            ' Walk to the neighboring cell, preserving this fp

                            ' set next cell, cell, and face
                            currentCellIdx = currentFace.OtherCell(currentCellIdx)
                            currentCell = _cells(currentCellIdx)
                            currentFaceIdx = currentCell.NextCCWFaceByGlobalIndex(currentFaceIdx)
                            currentFace = Faces(currentFaceIdx)

                            ' check to see if we need to stop walking this face
                            Dim checkFpPrev = currentFace.GetFPPrev(currentCellIdx)
                            If checkFpPrev = fpIdx Then
                                Exit Do
                            ElseIf checkFpPrev <> -1 Then
                                ' Another facepoint already owns this side of the face. The
                                ' topology is inconsistent, and this throws out of the whole
                                ' build.
                                Throw New Exception("Something went wrong here.")
                            End If

                            ' set this face's (connecting) fp
                            currentFace.SetFPPrev(currentCellIdx, fpIdx)
                            AddBeginning(fpFaces, currentFaceIdx)
                        End If
                    Loop

                    ' canWalkPrev is only set when the counter-clockwise walk ended on the
                    ' perimeter. An interior facepoint's walk closes its loop and has already
                    ' visited every face, so the clockwise walk is not needed.
                    If canWalkPrev Then
                        ' Walk along the perimeter if we hit it, otherwise walk to the next cell
                        currentCellIdx = cellIdx
                        currentCell = _cells(cellIdx)
                        currentFaceIdx = cell.NextCWFaceByLocalIndex(faceIdx)
                        currentFace = Faces(currentFaceIdx)
                        currentFace.SetFPNext(currentCellIdx, fpIdx)
                        fpFaces.Add(currentFaceIdx)
                        Do
                            If currentFace.OtherCell(currentCellIdx) = -1 Then
                                If Not hitPerimeterPolygon Then
                                    ' We didn't intersect the perimeter, but we are a perimeter cell.
                                    cellWithPerimPtToFix.Add(cellIdx)
                                End If
                                If perimeterFacePointDictionary.ContainsKey(currentFaceIdx) Then

                                    Dim nextPerimPtIntersect As PointOnPolyline = perimeterFacePointDictionary(currentFaceIdx)
                                    Dim pointsBetween As New PointMs
                                    If prevPerimPointOnPolyline Is Nothing OrElse nextPerimPtIntersect Is Nothing Then
                                        GoTo EndFunctionWithError
                                    End If
                                    ' The two perimeter points are passed in the reverse of the
                                    ' order used at 256, matching the opposite direction of this
                                    ' walk.
                                    _perimeter.PointsBetweenExclusive(nextPerimPtIntersect,
                                                                      prevPerimPointOnPolyline,
                                                                      pointsBetween)
                                    perimeterFacePointDictionary.Remove(currentFaceIdx)
                                    currentFace.InternalPoints = pointsBetween

                                    Dim length = FaceSegment(currentFaceIdx).Length
                                    If length < minLength Then
                                        vectorLinesMaybeWrong.Add(currentFaceIdx)
                                    ElseIf length > maxLength Then
                                        vectorLinesMaybeWrong.Add(currentFaceIdx)
                                    End If

                                    currentFace.SetFPNext(currentCellIdx, fpIdx)
                                Else
                                    perimeterFacePointDictionary.Add(currentFaceIdx, prevPerimPointOnPolyline)
                                    currentFace.SetFPNext(currentCellIdx, fpIdx)
                                End If
                                ' If the fp contains a face that already contains this cell, end nicely. Favor ending at the first face.
                                '   This prevents infinite loops
                                If fpFaces.Contains(currentFaceIdx) Then
                                    Exit Do
                                End If

                                fpFaces.Add(currentFaceIdx)
                                Exit Do
                            Else
                                ' set next cell, cell, and face
                                currentCellIdx = currentFace.OtherCell(currentCellIdx)
                                currentCell = _cells(currentCellIdx)
                                currentFaceIdx = currentCell.NextCWFaceByGlobalIndex(currentFaceIdx)
                                currentFace = Faces(currentFaceIdx)

                                ' check to see if we need to stop walking this face
                                If currentFace.GetFPNext(currentCellIdx) = fpIdx Then
                                    Exit Do
                                ElseIf currentFace.GetFPNext(currentCellIdx) <> -1 Then
                                    Throw New Exception("Something went wrong here.")
                                End If

                                ' set this face's (connecting) fp
                                currentFace.SetFPNext(currentCellIdx, fpIdx)
                                fpFaces.Add(currentFaceIdx)
                            End If
                        Loop
                    End If
                End If
            Next
        Next

        ' RULE: if a face points has more than 3 faces, all of the cells possibly have duplicate faces
        '  If a face point has only 3 faces it will always have two boundary faces in the same cell.
        For fpIdx = 0 To FacePoints.Count - 1
            If Not FacePointIsPerimeter(fpIdx) Then Continue For
            Dim fp = FacePoints(fpIdx)
            ' A perimeter facepoint is expected to have exactly 3 faces. For any other count, both
            ' cells of every one of its faces are flagged.
            If fp.Faces.Count <> 3 Then
                ' it is only a problem only if there is a boundary face pointing in
                '  otherwise, we can guess that it is a bad facepoint freak out

                ' What do we want to do? After the next cell points to this perimeter vertex, we have to look back to see
                '  that the part of the boundary of the cell that was deleted. We then need to reconstruct it.

                For Each faceIdx In fp.Faces
                    cellWithPerimPtToFix.Add(Faces(faceIdx).cellA)
                    cellWithPerimPtToFix.Add(Faces(faceIdx).cellB)
                Next
            End If
        Next

        ' CollapseFaces only runs when no cell has been flagged so far. If it fails, the function
        ' returns False straight away, with no timing message and no validation.
        If cellWithPerimPtToFix.Count = 0 Then
            ' If cell facept are not counter clockwise, make a proper boundary
            If Not CollapseFaces(vectorLinesMaybeWrong) Then
                Return False
            End If
        End If

        ' RULE: this nonsense below is to find errneously deleted faces. If a face does not have a facepoint, but
        ' in fact is part of the boundary. This fucking periodically occurs when you have strange faces weaving in an
        ' out faster then usual. I don't get it.
        Dim facesCrossWhole As Func(Of SegmentM, Boolean) =
                Function(vectorLine As SegmentM) As Boolean
                    Return perimeterSpatialIndex.IntersectMulti(vectorLine).Count > 1 AndAlso
                           perimDevTin.ContainsPoint(vectorLine.VerySmallLengthMidPoint)
                End Function

        For faceIdx = 0 To Faces.Count - 1
            If FaceIsPerimeter(faceIdx) Then Continue For
            Dim face = FaceSegment(faceIdx)
            If facesCrossWhole(face) Then
                Dim intersects = _perimeter.GetLineIntersectionMulti(face)
                If intersects.Count > 1 Then
                    Dim direction As Integer
                    ' Three or more crossings fix the travel direction from the first three. With
                    ' exactly two, the shorter arc between them is used.
                    If intersects.Count > 2 Then
                        direction = _perimeter.GetTravelDirection(intersects(0).APointOnPolyline,
                                                                  intersects(1).APointOnPolyline,
                                                                  intersects(2).APointOnPolyline)
                    ElseIf intersects.Count = 2 Then
                        direction = _perimeter.GetTravelDirectionShortestArc(intersects(0).APointOnPolyline,
                                                                             intersects(1).APointOnPolyline)
                    Else
                        Continue For
                    End If

                    Dim cornerPoints As New PointMs
                    For interIdx = 0 To intersects.Count - 2
                        Dim segmentIntersectPrev = intersects(interIdx)
                        Dim segmentIntersectNext = intersects(interIdx + 1)
                        Dim segment As New SegmentM(segmentIntersectPrev.Point, segmentIntersectNext.Point)
                        Dim midpoint = segment.MidPoint
                        ' If the midpoint between two consecutive crossings is outside the
                        ' perimeter, that stretch of the face lies outside, and it is traced along
                        ' the perimeter vertices instead.
                        If Not perimDevTin.ContainsPoint(midpoint) Then
                            cornerPoints = New PointMs
                            cornerPoints.Add(segmentIntersectPrev.Point)
                            ' Walks perimeter vertices from the segment of the first crossing to
                            ' just before the segment of the second, one step in the travel
                            ' direction. With direction 1 it takes each segment's B end, and with
                            ' -1 its A end. Example: crossings on segments 3 and 6 with direction
                            ' 1 add the B ends of segments 3, 4 and 5, then the second crossing
                            ' point.
                            For iSeg = segmentIntersectPrev.ASegmentIndex To segmentIntersectNext.ASegmentIndex - direction Step direction
                                If direction = 1 Then
                                    cornerPoints.Add(_perimeter.Segment(iSeg).B)
                                Else
                                    cornerPoints.Add(_perimeter.Segment(iSeg).A)
                                End If
                            Next
                            cornerPoints.Add(segmentIntersectNext.Point)
                            Dim hept = Faces(faceIdx)
                            If hept.InternalPoints Is Nothing Then
                                hept.InternalPoints = New PointMs(cornerPoints.Count)
                                cornerPoints.CopyTo(hept.InternalPoints)
                                Faces(faceIdx) = hept
                            Else
                                hept.InternalPoints.AddRange(cornerPoints)
                            End If
                        End If
                    Next
                End If

            End If

        Next

        ' RULE: A location is on the boundary if it has two identical faces. Find them.
        For cIdx = 0 To _cells.Count - 1
            ' Loop over the faces in the cell, add each point to a hash list, if we have already seen this point, mark the cell and move on
            Dim cell = _cells(cIdx)
            Dim pointsList As HashSet(Of PointM) = Nothing
            For faceIdx = 0 To cell.Faces.Count - 1
                Dim face = Faces(cell.Faces(faceIdx))
                ' ignore perimeters with internal points == null - they are handled above
                If face.InternalPoints.IsNullOrEmpty Then Continue For
                ' The set is only created once the cell has a face with internal points.
                If pointsList Is Nothing Then pointsList = New HashSet(Of PointM)
                For ptIdx = 0 To face.InternalPoints.Count - 1
                    Dim pt = face.InternalPoints(ptIdx)
                    If pointsList.Contains(pt) Then
                        cellWithPerimPtToFix.Add(cIdx)
                        GoTo NextCell
                    Else
                        pointsList.Add(pt)
                    End If
                Next
            Next
' Jumping here on the first repeated point adds each cell at most once from this loop.
NextCell:
        Next

        ' Because addressing individual perimeter faces is too specific we will return whole cells.

EndFunctionWithNoError:
        runTime.Stop()
        _progressReporter.ReportMessage($"SetFacepoints took {runTime.ElapsedMilliseconds} ms")
        ' The flagged list may hold the same cell more than once.
        Return ValidatePerimeterErrors(cellWithPerimPtToFix)

EndFunctionWithError:
        FatalPerimeterError = True
        GoTo EndFunctionWithNoError

    End Function

    Private Sub InternalFacepointInsertions()
        Dim runTime As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        Dim splits As Integer = 0
        ' Detect and insert facepoints in the perimeter for cells that have large extraneous cells.
        For cellIdx = 0 To _cells.Count - 1
            ' Virtual cells are appended after all real cells by AddVirtualCells, so every cell
            ' from here on is virtual.
            If CellIsVirtual(cellIdx) Then Exit For
            If CellIsPerimeter(cellIdx) Then
                Dim cellTrueAreaPerimeterCorrected = CellPolygonArea(cellIdx)
                ' Each successful split adds a facepoint to the cell. The bail-out at 8 facepoints
                ' in SplitExternalCellMaintainIndexing therefore ends the loop. The true area is
                ' computed once and not recomputed between splits.
                While SplitExternalCellMaintainIndexing(cellIdx, cellTrueAreaPerimeterCorrected)
                    splits += 1
                End While
            End If
        Next
        runTime.Stop()

        _progressReporter.ReportMessage(
            $"Splitting external faces (by injecting facepoints) split {splits} faces and took {runTime.ElapsedMilliseconds} ms")

    End Sub

    Private Function SplitExternalCellMaintainIndexing(cIdx As Integer, cellTrueArea As Double) As Boolean

        ' INTENT: given a cell, find the points on the boundary that are not claimed by other faces,
        ' then use the next boundary point to compute the face that maximizes the polygon area.

        Dim faceFacepointIndexes As List(Of Integer) = CellFacePoints(cIdx)

        If faceFacepointIndexes.Count >= 8 Then
            ' That'd be too many face_fptIdx to fix. Bail.
            Return False
        End If

        Dim cellPoints = New PointMs(faceFacepointIndexes.Select(Function(fpIdx As Integer) FacePoints(fpIdx).PointM))
        cellPoints.Add(cellPoints.FirstPointM)
        Dim pgonOriginal As New Polygon(cellPoints)
        Dim originalAreaDrawnByCells As Double = pgonOriginal.Area
        ' The sign of the area depends on the orientation of the points, so only its size is used.
        ' A zero area is replaced by 1e-15 so the ratio below does not divide by zero.
        If originalAreaDrawnByCells < 0 Then
            originalAreaDrawnByCells *= -1
        End If
        If originalAreaDrawnByCells = 0 Then
            originalAreaDrawnByCells = 0.000000000000001
        End If
        ' Example: a true area of 150 against 100 drawn by the facepoints gives 1.5, so a split is
        ' tried. At 110 the ratio is 1.1, and nothing is done.
        If cellTrueArea / originalAreaDrawnByCells < 1.2 Then
            ' Cell and perimeter have a pretty close area
            Return False
        Else
            ' Find the greatest area of the cell
            Dim cell = _cells(cIdx)
            Dim faceIdxWithMaxArea As Integer = -1
            Dim facePtIdxWithMaxArea As Integer = -1
            Dim maxArea As Double = Double.MinValue
            For Each faceIdx In cell.Faces
                If Not FaceIsPerimeter(faceIdx) Then
                    Continue For
                End If
                Dim face = Faces(faceIdx)
                If face.InternalPoints.IsNullOrEmpty Then
                    Continue For
                End If

                ' Get fpNext. Add the face internal points in the correct order to the cellPoints list.
                Dim fpIdxPerimeterInCells As Integer = face.GetFPNext(cIdx)
                Dim fpIdxPerimeterInCellsIdx = faceFacepointIndexes.IndexOf(fpIdxPerimeterInCells)
                ' An empty slot is opened at fpNext's position in the cell's facepoint order, so
                ' each candidate point is tried just before fpNext.
                cellPoints.Insert(fpIdxPerimeterInCellsIdx, Nothing)

                ' Loop through the internal face points in the correct order - continue adding them one by one while
                '  checking the area of the polygon after each addition. When the polygon is found with the maximum
                '  possible area note that area and face and internal fp index for later use.
                For internalFacePtIdx = 0 To face.InternalPoints.Count - 1
                    cellPoints(fpIdxPerimeterInCellsIdx) = face.InternalPoints(internalFacePtIdx)
                    ' When the slot is the first point, the closing point is updated too, so the
                    ' polygon stays closed.
                    If fpIdxPerimeterInCellsIdx = 0 Then
                        cellPoints(cellPoints.Count - 1) = cellPoints(0)
                    End If
                    Dim pgonNew As New Polygon(cellPoints)
                    Dim areaNew = Math.Abs(pgonNew.Area)
                    If areaNew > maxArea Then
                        faceIdxWithMaxArea = faceIdx
                        facePtIdxWithMaxArea = internalFacePtIdx
                        maxArea = areaNew
                    End If
                Next
                cellPoints.RemoveAt(fpIdxPerimeterInCellsIdx)
                cellPoints(cellPoints.Count - 1) = cellPoints(0)
            Next

            ' A split is only accepted if the best candidate raises the area to at least 1.2 times
            ' the area drawn by the facepoints.
            If 1.2 > maxArea / originalAreaDrawnByCells Then
                Return False
            End If

            If faceIdxWithMaxArea <> -1 Then
                InsertBoundaryFacepointMaintainIndexing(faceIdxWithMaxArea, cIdx, facePtIdxWithMaxArea)
                Return True
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Splits face fIdx at internal point k. The original face keeps points 0 to k-1 and ends at
    ''' the new facepoint, and the new face holds points k+1 onward and ends at the old fpNext.
    ''' Example: with 5 internal points and k = 2, the original keeps points 0 and 1, point 2
    ''' becomes the facepoint, and the new face takes points 3 and 4.
    ''' </summary>
    Private Sub InsertBoundaryFacepointMaintainIndexing(fIdx As Integer, cIdx As Integer, faceInternalPtIdx As Integer)

        Dim face = Faces(fIdx)
        Dim cell = _cells(cIdx)

        ' Create a new face for the rest of the internal face points. Set the cellB for this face. Set the faceA
        '  facepoint.
        Dim newFace = New Face(face.cellA, face.cellB)
        ' FacePoints.Count is the index the new facepoint will get when it is added at 617.
        newFace.SetFPPrev(cIdx, FacePoints.Count)
        Dim fpNextIdx As Integer = face.GetFPNext(cIdx)
        newFace.SetFPNext(cIdx, fpNextIdx)
        Dim fpNext = FacePoints(fpNextIdx)
        Dim fpNextFaceIdx = fpNext.Faces.IndexOf(fIdx)
        ' Faces.Count is the index the new face takes at 611, so this redirect has to happen
        ' before that Add.
        fpNext.Faces(fpNextFaceIdx) = Faces.Count

        If faceInternalPtIdx < face.InternalPoints.Count - 1 Then
            newFace.InternalPoints = New PointMs(
                face.InternalPoints.GetRange(faceInternalPtIdx + 1, face.InternalPoints.Count - faceInternalPtIdx - 1))
        End If
        Faces.Add(newFace)

        ' Create a new Facepoint to use from the edited Face. Set the CellB
        Dim fpBoundaryPoint = face.InternalPoints(faceInternalPtIdx)
        Dim fp = New FacePoint(fpBoundaryPoint)
        fp.Faces = {Faces.Count - 1, fIdx}
        FacePoints.Add(fp)

        ' Remove the internal points from the edited face. Set the edited Faces CellB
        face.SetFPNext(cIdx, FacePoints.Count - 1)
        If faceInternalPtIdx > 0 Then
            face.InternalPoints = New PointMs(
                face.InternalPoints.GetRange(0, faceInternalPtIdx))
        Else
            face.InternalPoints = Nothing
        End If
        Faces(fIdx) = face
        Dim cellFaceIdx = cell.Faces.IndexOf(fIdx)
        Dim cellFaces = cell.Faces.ToList
        ' The new face goes directly after the original one, keeping the cell's faces in
        ' rotational order.
        cellFaces.Insert(cellFaceIdx + 1, Faces.Count - 1)
        cell.Faces = cellFaces.ToArray
        _cells(cIdx) = cell

    End Sub

    Private Sub ComputeCellStatistics()
        _cellMaximumAreaIndex = -1
        _cellMinimumAreaIndex = -1
        ' The maximum starts at 0, so a cell with zero or negative area never becomes the maximum,
        ' and the index stays -1 if no area is positive. The total is kept in Double while areas
        ' are stored as Single.
        _cellMaximumArea = 0
        _cellMinimumArea = Single.MaxValue
        _cellsTotalArea = 0
        For idx = 0 To _cells.Count - 1
            Dim newSingle = CellPolygonArea(idx)
            If newSingle > _cellMaximumArea Then
                _cellMaximumArea = CSng(newSingle)
                _cellMaximumAreaIndex = idx
            End If
            If newSingle < _cellMinimumArea Then
                _cellMinimumArea = CSng(newSingle)
                _cellMinimumAreaIndex = idx
            End If
            _cellsTotalArea += newSingle
        Next
        ' With no cells this is 0/0, which gives NaN.
        _cellAverageArea = CSng(_cellsTotalArea / _cells.Count)
    End Sub

    Private Function ComputeCellStatistics_WithPgonCheck() As List(Of Integer)
        _cellMaximumAreaIndex = -1
        _cellMinimumAreaIndex = -1
        _cellMaximumArea = 0
        _cellMinimumArea = Single.MaxValue
        _cellsTotalArea = 0
        Dim badCells As New List(Of Integer)
        For cIdx = 0 To _cells.Count - 1
            Dim polygon = CellPolygon(cIdx)
            Dim meshCell = Cell(cIdx)
            ' Cells whose own polygon does not contain their cell point are returned as bad.
            If Not polygon.Contains(meshCell.Point.ToPointM) Then
                badCells.Add(cIdx)
            End If
            Dim newSingle = CellPolygonArea(cIdx)
            If newSingle > _cellMaximumArea Then
                _cellMaximumArea = CSng(newSingle)
                _cellMaximumAreaIndex = cIdx
            End If
            If newSingle < _cellMinimumArea Then
                _cellMinimumArea = CSng(newSingle)
                _cellMinimumAreaIndex = cIdx
            End If
            _cellsTotalArea += newSingle
        Next
        _cellAverageArea = CSng(_cellsTotalArea / _cells.Count)
        Return badCells
    End Function

    Private Sub AddVirtualCells()
        ' RULE: Virtual cells are cells on the exterior boundary of the grid. They do not have a cell centroid.
        ' CREATION: After all faces and real cells have been created, create new cells for each face on the boundary.
        Dim newVirtualCells As New List(Of Cell)

        For faceIdx = 0 To Faces.Count - 1
            Dim face = Faces(faceIdx)

            ' skip non-boundary faces
            If face.cellB <> -1 Then Continue For

            ' create a new Cell on the face boundary
            Dim cellPoint As Point2Double
            ' A virtual cell's point is the midpoint of its face. For a face with internal points,
            ' it is the point halfway along the polyline from fpA through those points to fpB.
            If face.InternalPoints Is Nothing OrElse face.InternalPoints.Count = 0 Then
                Dim perimeterFacePoint As FacePoint = FacePoints(face.fpA)
                cellPoint = perimeterFacePoint.Point.MidPoint(FacePoints(face.fpB).Point)
            Else
                Dim allPoints As New PointMs
                allPoints.Add(New PointM(FacePoints(face.fpA).Point))
                allPoints.AddRange(face.InternalPoints)
                allPoints.Add(New PointM(FacePoints(face.fpB).Point))
                cellPoint = New Point2Double(allPoints.PointMAtFraction(0.5))
            End If

            ' the cell is just at this face point, no cell point in the center of mass of the perimeter.
            Dim cellVirtual As New Cell(cellPoint)
            ' A virtual cell has exactly one face. Faces(0) is read back below to link the face's
            ' cellB to it.
            cellVirtual.Faces = {faceIdx}
            newVirtualCells.Add(cellVirtual)
        Next

        ' append the new virtual cells to the existing cells
        Dim startCellId As Integer = _cells.Count
        ' Virtual cells are appended after the real cells. With no boundary faces, the array keeps
        ' its size.
        ReDim Preserve _cells(startCellId + newVirtualCells.Count - 1)
        For cellIdx = startCellId To _cells.Count - 1
            _cells(cellIdx) = newVirtualCells(cellIdx - startCellId)
            Dim face = Faces(_cells(cellIdx).Faces(0))
            face.cellB = cellIdx
        Next

    End Sub

    Private Sub SplitInternalFacepoints()
        For faceIdx = 0 To Faces.Count - 1
            Dim face = Faces(faceIdx)
            If face.InternalPoints Is Nothing OrElse face.InternalPoints.Count <= 0 Then Continue For
            Dim ptsWithError = face.InternalPoints
        Next
    End Sub

#End Region

#Region "Methods - Public"

    Public Function ComputeCellSpatialIndex(skipVirtualCells As Boolean) As DistinctSpatialIndex
        ' A mesh that is not readable gets the default index rather than an error.
        If Not IsReadable Then
            Return DistinctSpatialIndex.DefaultSpatialIndex
        End If

        Dim index As New DistinctSpatialIndex(_extent, _cells.Count, 4096)

        If skipVirtualCells Then
            For indexCell = 0 To _cells.Count - 1
                If Not CellIsVirtual(indexCell) Then
                    index.Add(CellPolygon(indexCell), indexCell)
                End If
            Next
        Else
            For indexCell = 0 To _cells.Count - 1
                index.Add(CellPolygon(indexCell), indexCell)
            Next
        End If

        Return index
    End Function

    Public Function ComputeCellSpatialIndexWithAreas(skipVirtualCells As Boolean) As SpatialIndex(Of Tuple(Of Integer, Single))
        Dim index As New SpatialIndex(Of Tuple(Of Integer, Single))(_extent, 4096)

        If skipVirtualCells Then
            For cellIdx = 0 To _cells.Count - 1
                If Not CellIsVirtual(cellIdx) Then
                    Dim pgon = CellPolygon(cellIdx)
                    index.Add(pgon, New Tuple(Of Integer, Single)(cellIdx, CSng(pgon.Area)))
                End If
            Next
        Else
            For cellIdx = 0 To _cells.Count - 1
                Dim pgon = CellPolygon(cellIdx)
                index.Add(pgon, New Tuple(Of Integer, Single)(cellIdx, CSng(pgon.Area)))
            Next
        End If

        Return index
    End Function

    ''' <summary>
    ''' Area of a cell from its facepoints (shoelace), without building its polygon.
    ''' </summary>
    Private Function CellAreaFast(c As Integer) As Single
        Dim fps = CellFacePoints(c)
        Dim sum As Double = 0
        For k = 0 To fps.Count - 1
            Dim p = FacePoints(fps(k)).Point
            Dim q = FacePoints(fps((k + 1) Mod fps.Count)).Point
            sum += p.X * q.Y - q.X * p.Y
        Next
        Return CSng(Math.Abs(sum) / 2)
    End Function

    Public Function ComputeAllCellAreas() As Single()
        Dim areas(_cells.Count - 1) As Single
        ' Each chunk covers start to stop inclusive and writes only its own indexes of areas.
        SmartFor(_cells.Count,
                 Sub(start As Integer, [stop] As Integer)
                     For i = start To [stop]
                         areas(i) = CellAreaFast(i)
                     Next
                 End Sub,
                 4000)
        Return areas
    End Function

    Public Function ComputeFaceSpatialIndex() As DistinctSpatialIndex
        Dim index As New DistinctSpatialIndex(_extent, Faces.Count, 4096)
        For i = 0 To Faces.Count - 1
            Dim face = Faces(i)
            ' Faces missing either facepoint are left out of the index.
            If face.fpA <> -1 AndAlso
               face.fpB <> -1 Then
                Dim pointPrev = FacePoints(face.fpA).Point
                Dim pointNext = FacePoints(face.fpB).Point
                If face.InternalPoints IsNot Nothing AndAlso face.InternalPoints.Count > 0 Then
                    Dim allPoints As New PointMs
                    allPoints.Add(New PointM(pointPrev))
                    allPoints.AddRange(face.InternalPoints)
                    allPoints.Add(New PointM(pointNext))
                    index.Add(New Polyline(allPoints), i)
                Else
                    index.Add(New SegmentM(pointPrev, pointNext), i)
                End If
            End If
        Next
        Return index
    End Function

    Public Function ComputeFacepointSpatialIndex() As DistinctSpatialIndex

        If Not IsReadable Then
            Return DistinctSpatialIndex.DefaultSpatialIndex
        End If

        Dim index As New DistinctSpatialIndex(_extent, FacePoints.Count, 4096)
        For i = 0 To FacePoints.Count - 1
            Dim fp = FacePoints(i)

            ' Null facepoints are skipped, but the others keep their FacePoints index as their
            ' key.
            If fp.IsNull() Then Continue For

            index.Add(fp.Point, i)
        Next
        Return index
    End Function

#End Region

End Class
