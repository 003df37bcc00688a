' Validates a cell mesh and its inputs, and holds the geometric helpers that the checks and mesh
' building share. Each Validate function tests one condition and returns True when it passes. On
' failure it writes _meshCompletionState and _statusMessage, and usually _badIndexes holding the
' offending cell or point indexes, then returns False. The helpers navigate the index-linked
' arrays _cells, Faces and FacePoints, where -1 stands for no cell or no facepoint. TryAutoFix
' reads the state left by a failed check, and ApplyBreaklinesOld runs a magnetize, enforce and
' squeeze sequence over breaklines.
Imports Ras.Geospatial.Core
Imports Ras.Geospatial.Core.Extensions.IListExtensions
Imports RasMapperLib.Mesh
Imports Utility
Imports Utility.Extensions.IListExtensions

Partial Public Class MeshFV2D
    Inherits Feature

#Region "Database Objects"

#End Region

#Region "Additional properties not persisted into the database"

#End Region

#Region "Error Exception Handling"

    ' Simple error handling variables

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Scans every face touching the facepoint and measures the straight distance to that face's
    ''' other facepoint, keeping the shortest. The length comes back through faceLen and the face
    ''' index is the return value. With no faces it returns -1 and Single.MaxValue.
    ''' </summary>
    Private Function MinLenFaceIdx(fpIdx As Integer, ByRef faceLen As Single) As Integer
        Dim shortestFaceLen As Single = Single.MaxValue
        Dim fidx As Integer = -1
        Dim fp As FacePoint = FacePoints(fpIdx)

        For Each cFaceIdx As Integer In fp.Faces
            Dim edgeFace As Face = Faces(cFaceIdx)
            Dim fp2 As FacePoint = FacePoints(edgeFace.OtherFacepoint(fpIdx))

            Dim deltaX As Single = fp.Point.X - fp2.Point.X
            Dim deltaY As Single = fp.Point.Y - fp2.Point.Y
            ' The strict < keeps the first face met when two faces have equal length.
            Dim tmpCurrentFaceLen As Single = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
            If tmpCurrentFaceLen < shortestFaceLen Then
                fidx = cFaceIdx
                shortestFaceLen = tmpCurrentFaceLen
            End If
        Next

        faceLen = shortestFaceLen
        Return fidx
    End Function

    ''' <summary>
    ''' Same distance scan as MinLenFaceIdx, but returns only the shortest length. It gives
    ''' Single.MaxValue for a facepoint with no faces.
    ''' </summary>
    Private Function MinFaceLen(fpIdx As Integer) As Single
        Dim shortestFaceLen As Single = Single.MaxValue
        Dim fp As FacePoint = FacePoints(fpIdx)

        For Each cFaceIdx As Integer In fp.Faces
            Dim edgeFace As Face = Faces(cFaceIdx)
            Dim fp2 As FacePoint = FacePoints(edgeFace.OtherFacepoint(fpIdx))
            Dim faceLen As Single

            Dim deltaX As Single = fp.Point.X - fp2.Point.X
            Dim deltaY As Single = fp.Point.Y - fp2.Point.Y
            faceLen = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)

            shortestFaceLen = Math.Min(shortestFaceLen, faceLen)
        Next

        Return shortestFaceLen
    End Function

    ''' <summary>
    ''' Mean straight-line length of the faces meeting at the facepoint. For example, faces of
    ''' length 2, 3 and 4 give 9 / 3 = 3.
    ''' </summary>
    Private Function AverageFaceLen(fpIdx As Integer) As Single
        Dim totalFaceLen As Single = 0
        Dim fp As FacePoint = FacePoints(fpIdx)

        For Each cFaceIdx As Integer In fp.Faces
            Dim edgeFace As Face = Faces(cFaceIdx)
            Dim fp2 As FacePoint = FacePoints(edgeFace.OtherFacepoint(fpIdx))
            Dim faceLen As Single

            Dim deltaX As Single = fp.Point.X - fp2.Point.X
            Dim deltaY As Single = fp.Point.Y - fp2.Point.Y
            faceLen = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)

            totalFaceLen += faceLen
        Next

        Return totalFaceLen / fp.Faces.Count
    End Function

    ''' <summary>
    ''' Inserts at the front by rebuilding the caller's list in place, so any other reference to the
    ''' same list sees the new first element.
    ''' </summary>
    Private Sub AddBeginning(list As List(Of Integer), newElement As Integer)
        Dim temp As New List(Of Integer)
        temp.AddRange(list)
        list.Clear()
        list.Add(newElement)
        list.AddRange(temp)
    End Sub

    ''' <summary>
    ''' Locates the facepoint shared by the face at localFaceIdx and the next clockwise face of the
    ''' cell, using the cells on their far sides (ca and cr). Inside the mesh it is the circumcenter
    ''' of the three cell centers. When one neighbor is -1 it is the point where the perpendicular
    ''' bisector of the two known centers meets the CCW perimeter, reported through ptOnPoly with
    ''' isPoP True. When ca and cr are the same cell, no point exists: that cell goes into badPoints
    ''' and UndefinedPoint is returned, with ptOnPoly and isPoP left untouched.
    ''' </summary>
    Private Function ComputeFPPrev(cellIdx As Integer, localFaceIdx As Integer, ccwPerimeter As Polygon,
                                    ByRef ptOnPoly As PointOnPolyline, ByRef isPoP As Boolean, badPoints As List(Of Integer)) As Point2Double
        Dim c As Cell = _cells(cellIdx)
        Dim ca As Integer = Faces(c.Faces(localFaceIdx)).OtherCell(cellIdx)
        Dim faceIdxR As Integer = c.NextCWFaceByLocalIndex(localFaceIdx)
        Dim cr As Integer = Faces(faceIdxR).OtherCell(cellIdx)

        ' ca = -1 means the face at localFaceIdx borders the outside, so only the right-hand
        ' neighbor is usable.
        If ca = -1 Then
            If cr = -1 Then
                ' Our lonely cell.
                Throw New NotImplementedException
            End If
            Dim cC As Cell = _cells(cr)
            Dim s As New SegmentM(New PointM(c.Point), New PointM(cC.Point))
            ' The right-hand-rule perpendicular is used here and the negated one in the mirrored
            ' case below, so each projection heads toward the open side of the perimeter.
            ptOnPoly = Project(s, ccwPerimeter, True)
            isPoP = True
            Return New Point2Double(ptOnPoly.PointM)
        Else
            Dim adjCell As Cell = _cells(ca)
            If cr = -1 Then
                Dim s As New SegmentM(New PointM(c.Point), New PointM(adjCell.Point))
                ptOnPoly = Project(s, ccwPerimeter, False)
                isPoP = True
                Return New Point2Double(ptOnPoly.PointM)
            End If
            ' Both faces reach the same neighbor, so the three centers are only two distinct
            ' points and no circumcenter exists.
            If ca = cr Then
                ' we are copying a letter-L piece of geometry, either on the edge or inside the grid
                badPoints.Add(ca)
                Return Point2Double.UndefinedPoint
            End If
            Dim rightCell As Cell = _cells(cr)
            Dim cAVT As PointM = New PointM(c.Point)
            Dim cAV As PointM = New PointM(adjCell.Point)
            Dim cR1 As PointM = New PointM(rightCell.Point)
            Dim xC As Double
            Dim yC As Double
            ' The circumcenter of three cell centers is equidistant from all three, which makes it
            ' the corner where their bisecting faces meet.
            CircleM.ComputeCenter(cAVT, cAV, cR1, xC, yC)
            isPoP = False
            Return New Point2Double(xC, yC)
        End If

    End Function

    ''' <summary>
    ''' Casts a ray from the segment's midpoint along its unit perpendicular and returns the nearest
    ''' hit on the perimeter, within a 1e-6 tolerance. That hit is where the perpendicular bisector
    ''' of two cell centers reaches the boundary. useRHR picks which side of the segment the ray
    ''' points to.
    ''' </summary>
    Private Function Project(seg As SegmentM, ccwperimeter As Polygon, useRHR As Boolean) As PointOnPolyline
        Dim uv As PointM
        If useRHR Then
            uv = seg.PerpendicularUnitVector()
        Else
            uv = seg.PerpendicularUnitVector().NegateXY()
        End If
        Dim mp As PointM = seg.MidPoint()

        Return ccwperimeter.NearestPointOnPolyline(mp, uv, 0.000001)
    End Function

    ''' <summary>
    ''' This function builds the list of cells that contain a facepoint. It is a
    ''' very time-consuming function and it's use should be restricted to times
    ''' when you need to enumerate these cells (i.e. mesh creation).
    ''' </summary>
    ''' <param name="fp">The facepoint for which this function will find all cells.</param>
    ''' <returns>A list of CellIndexes.</returns>
    Private Function GetCellsAroundFacepoint(fp As Integer) As List(Of Integer)
        ' Copies the facepoint's face indexes into a list so that the last one can be taken below.
        Dim fps As List(Of Integer) = FacePoints(fp).Faces.ToList()
        Dim cellsAtFP As List(Of Integer) = New List(Of Integer)
        For Each fpf As Integer In fps
            ' Takes cellA when the facepoint is the face's fpB and cellB otherwise, so from each
            ' face it picks the cell on one consistent side of the facepoint.
            If Faces(fpf).fpB = fp Then
                cellsAtFP.Add(Faces(fpf).cellA)
            Else
                cellsAtFP.Add(Faces(fpf).cellB)
            End If
        Next

        ' Handle the edge case where the stack base is off the side of the grid.
        If FacePointIsPerimeter(fp) Then
            ' A perimeter facepoint has one more cell than the rule above picks up, so the cellB
            ' of its last face is added too. On the perimeter this may be -1 or a virtual cell.
            cellsAtFP.Add(Faces(fps.Last).cellB)
        End If
        Return cellsAtFP
    End Function

    ''' <summary>
    ''' This function tests whether a given facepoint lies on the perimeter of the mesh.
    ''' </summary>
    ''' <param name="fp">The facepoint to test.</param>
    ''' <returns>Whether or not the facepoint was a perimeter facepoint.</returns>
    Private Function FacePointIsPerimeter(fp As Integer) As Boolean
        ' A facepoint is treated as perimeter when any of its faces has no cellB or a virtual
        ' cellB. This relies on boundary faces storing the outside in cellB.
        Dim f As FacePoint = FacePoints(fp)
        If f.Faces.IsNullOrEmpty Then
            Return False
        End If

        For Each fidx As Integer In f.Faces
            Dim ci As Integer = Faces(fidx).cellB
            If ci = -1 Then
                Return True
            ElseIf CellIsVirtual(ci) Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "Mesh Error Handling and Reporting"

    ''' <summary>
    ''' Used to load cell data before error checking.
    ''' This can only be called before the entire mesh is initialized, but after the cells have been generated.
    ''' </summary>
    Private Sub PopulateCellsWithInputPoints(cellCenters As IPoints)
        ' Sizes _cells to the input point count and gives each slot only the Point of the matching
        ' input center. Cell indexes then equal input point indexes, so _badIndexes set by the
        ' failing check can be resolved to locations even though no faces exist yet.
        Dim cell As Cell = Nothing
        ReDim _cells(cellCenters.PointMCount - 1)
        For i As Integer = 0 To cellCenters.PointMCount - 1
            cell.Point = New Point2Double(cellCenters.PointM(i))
            _cells(i) = cell
        Next
    End Sub

    ''' <summary>
    ''' Returns the input indexes of points the perimeter TIN does not contain. An empty list means
    ''' every point is inside.
    ''' </summary>
    Private Function GetPointsOutsidePerimeter(points As IPoints, perimeterTIN As DevelopmentTin) As List(Of Integer)
        Dim errPts As New List(Of Integer)()
        For i = 0 To points.PointMCount() - 1
            If Not (perimeterTIN.ContainsPoint(points.PointM(i))) Then
                errPts.Add(i)
            End If
        Next
        Return errPts
    End Function

    ''' <summary>
    ''' Triangulates the perimeter polygon with the SegmentM.eps tolerance, so point containment can
    ''' be tested against the triangles.
    ''' </summary>
    Private Function GetPerimeterTin(perimeter As Polygon) As DevelopmentTin
        ' Construct a TIN which we will use only to test whether our cell centers are inside the 2D area
        Dim perimTinTol As Double = SegmentM.eps
        Dim tinFactory As New DelaunayTINFactory(perimTinTol)
        Dim ccTin As DevelopmentTin = tinFactory.ComputeTIN(perimeter)
        Return ccTin
    End Function

    ''' <summary>
    ''' Treats a positive signed area as clockwise and reverses it. The result is counter-clockwise,
    ''' which Project and ComputeFPPrev assume when choosing perpendicular directions. Returns the
    ''' same instance when no reversal is needed, and Nothing for Nothing.
    ''' </summary>
    Private Function GetCCWPerimeter(perimeter As Polygon) As Polygon
        If perimeter Is Nothing Then
            Return Nothing
        End If
        Dim ccwPerimeter As Polygon = perimeter
        Dim isClockwise As Boolean = ccwPerimeter.Area > 0
        If isClockwise Then
            ccwPerimeter = perimeter.Reverse()
        End If
        Return ccwPerimeter
    End Function

    ''' <summary>
    ''' Returns the first face of cell ca whose other cell is cb, or -1 when the two cells are not
    ''' adjacent. Passing cb = -1 finds a face of ca with no cell on its other side.
    ''' </summary>
    Private Function GetFaceBetweenCells(ca As Integer, cb As Integer) As Integer
        For Each fi As Integer In _cells(ca).Faces
            If Faces(fi).OtherCell(ca) = cb Then Return fi
        Next
        Return -1
    End Function

    ''' <summary>
    ''' True when any face of cell c has fp as either endpoint.
    ''' </summary>
    Private Function CellUsesFacePoint(c As Integer, fp As Integer) As Boolean
        For Each fai As Integer In _cells(c).Faces
            If Faces(fai).fpA = fp Then Return True
            If Faces(fai).fpB = fp Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the first facepoint of cell ca, in face order, that cell cb also uses, or -1 when
    ''' they share none. Each candidate costs a full scan of cb's faces.
    ''' </summary>
    Private Function GetCommonFacePoint(ca As Integer, cb As Integer) As Integer
        For Each fai As Integer In _cells(ca).Faces
            If CellUsesFacePoint(cb, Faces(fai).fpA) Then Return Faces(fai).fpA
            If CellUsesFacePoint(cb, Faces(fai).fpB) Then Return Faces(fai).fpB
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Checks run in order: polygon validity, then consecutive duplicate vertices, then cell count.
    ''' The first failure sets the status and stops. Only the duplicate-vertex case sets
    ''' _badIndexes, to the single vertex index reported by the polygon.
    ''' </summary>
    Private Function ValidateInput(perim As Polygon, cells As IPoints) As Boolean

        If Not perim.IsValid Then
            ' It's not a polygon, it's just a line
            _statusMessage = "Need at least three points on perimeter of the 2D-area."
            _meshCompletionState = MeshStatus.FewerThanMinPerimeterPoints
            Return False
        End If

        Dim problemVertexIndex As Integer = -1
        If perim.HasConsecutiveIdenticalPoints(problemVertexIndex) Then
            _statusMessage = "Polygon error - please inspect your perimeter for duplicate points."
            _meshCompletionState = MeshStatus.PerimeterPolygonError
            _badIndexes = {problemVertexIndex}.ToList
            Return False
        End If

        ' Zero or one cell center is rejected.
        If cells.PointMCount <= 1 Then
            _statusMessage = "Need at least two cells in the 2D-area."
            _meshCompletionState = MeshStatus.FewerThanMinNumCells
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Times the containment test and reports the duration. On failure it also fills _cells from
    ''' the input points, so the outside points can be shown by index.
    ''' </summary>
    Private Function ValidatePointsInsidePerim(cellCenters As IPoints, perimeterDevTin As DevelopmentTin) As Boolean
        Dim sw = Stopwatch.StartNew

        Dim outsidePointIndexes = GetPointsOutsidePerimeter(cellCenters, perimeterDevTin)
        sw.Stop()
        _progressReporter.ReportMessage($"Checked {cellCenters.PointMCount.ToString()} points against the perimeter polygon: {sw.ElapsedMilliseconds.ToString()} ms.")

        If outsidePointIndexes.Count > 0 Then
            _statusMessage = outsidePointIndexes.Count.ToString() & " point(s) detected outside the perimeter of the 2D-area."
            _progressReporter.ReportMessage(_statusMessage)
            _meshCompletionState = MeshStatus.PointsOutsidePerimeter
            _badIndexes = outsidePointIndexes
            PopulateCellsWithInputPoints(cellCenters)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' meshTIN is checked for Nothing before duplicatePoints, so a failed triangulation reports
    ''' UnknownError rather than duplicates. Both failure paths fill _cells from the input points.
    ''' </summary>
    Private Function ValidateDuplicatePoints(meshTIN As DevelopmentTin, cellCenters As IPoints, duplicatePoints As List(Of Integer)) As Boolean
        ' Check for meshTIN state
        If meshTIN Is Nothing Then
            _statusMessage = "Error creating mesh TIN."
            _progressReporter.ReportMessage(_statusMessage)
            _meshCompletionState = MeshStatus.UnknownError
            PopulateCellsWithInputPoints(cellCenters)
            Return False
        End If

        Dim ndp As Integer = duplicatePoints.Count
        If ndp > 0 Then
            _statusMessage = ndp.ToString & " near-duplicate point(s) detected."
            _progressReporter.ReportMessage(_statusMessage)
            _meshCompletionState = MeshStatus.DuplicatePoints
            _badIndexes = duplicatePoints
            PopulateCellsWithInputPoints(cellCenters)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Collapses repeated indexes and drops the -1 entry before reporting, so the count in the
    ''' message covers distinct real indexes only.
    ''' </summary>
    Private Function ValidatePerimeterErrors(pointOnPerimeterErrors As List(Of Integer)) As Boolean
        If pointOnPerimeterErrors.Count = 0 Then
            Return True
        End If

        pointOnPerimeterErrors = pointOnPerimeterErrors?.Distinct().ToList()
        If pointOnPerimeterErrors.Contains(-1) Then
            pointOnPerimeterErrors.Remove(-1)
        End If

        _meshCompletionState = MeshStatus.FacePerimeterConnectionError
        _badIndexes = pointOnPerimeterErrors
        _statusMessage = pointOnPerimeterErrors.Count.ToString & " face errors detected on the perimeter of the mesh."
        _progressReporter.ReportMessage(_statusMessage)
        Return False
    End Function

    ''' <summary>
    ''' Same reduction as ValidatePerimeterErrors, applied to cell indexes, and reported as
    ''' CellAreaTotalError.
    ''' </summary>
    Private Function ValidateSqueezeErrors(cellErrs As List(Of Integer)) As Boolean
        If cellErrs.Count = 0 Then
            Return True
        End If

        cellErrs = cellErrs?.Distinct.ToList()
        If cellErrs.Contains(-1) Then
            cellErrs.Remove(-1)
        End If

        _meshCompletionState = MeshStatus.CellAreaTotalError
        _badIndexes = cellErrs
        _statusMessage = cellErrs.Count.ToString & " cell errors detected in the mesh."
        _progressReporter.ReportMessage(_statusMessage)
        Return False
    End Function

    ''' <summary>
    ''' Labels connected groups of cells by breadth-first search across shared faces and flags every
    ''' cell outside the largest group. For example, links 0-1-2 and 3-4 plus an isolated cell 5
    ''' give groups {0,1,2}, {3,4} and {5}, so 3, 4 and 5 are reported. With exactly one group the
    ''' check passes.
    ''' </summary>
    Private Function ValidateDCSubgraphs() As Boolean
        Dim visited As BitArray = New BitArray(_cells.Count)
        ' Group ids are stored as bytes, which is why the labeling loop below stops once
        ' num_components reaches Byte.MaxValue.
        Dim component_id() As Byte = New Byte(_cells.Count - 1) {}
        Dim num_components As Integer = 0
        Dim assign_component As Action(Of Integer) = Sub(startIdx)
                                                         Dim q As New Queue(Of Integer)
                                                         component_id(startIdx) = num_components
                                                         visited.[Set](startIdx, True)
                                                         q.Enqueue(startIdx)

                                                         While q.Any()
                                                             Dim u As Integer = q.Dequeue()

                                                             ' For each face of u this yields the cell on its
                                                             ' other side. -1, meaning outside, is skipped in the
                                                             ' next line.
                                                             For Each ai As Integer In _cells(u).Faces.Select(Function(f) If(Faces(f).cellA = u, Faces(f).cellB, Faces(f).cellA))
                                                                 If ai <> -1 AndAlso Not visited(ai) Then
                                                                     visited.[Set](ai, True)
                                                                     component_id(ai) = num_components
                                                                     q.Enqueue(ai)
                                                                 End If
                                                             Next
                                                         End While
                                                     End Sub

        ' Linear scan for the lowest unvisited cell index, or -1 when every cell has been labeled.
        Dim nextUnvisited As Func(Of Integer) = Function()
                                                    For idx As Integer = 0 To visited.Count - 1
                                                        If Not visited(idx) Then Return idx
                                                    Next
                                                    Return -1
                                                End Function

        ' Labels the whole group first and only then increments num_components, so every cell in
        ' the group shares the id current at the start.
        Dim visitComponent As Action(Of Integer) = Sub(startIdx)
                                                       assign_component(startIdx)
                                                       num_components += 1
                                                   End Sub

        ' Start the BFS
        Dim startCell As Integer = nextUnvisited()

        While startCell <> -1 AndAlso num_components < Byte.MaxValue
            visitComponent(startCell)
            startCell = nextUnvisited()
        End While

        Dim counts As Dictionary(Of Integer, List(Of Integer))
        If num_components > 1 Then
            counts = New Dictionary(Of Integer, List(Of Integer))

            For i = 0 To _cells.Count - 1
                Dim k As Integer = component_id(i)
                If Not counts.ContainsKey(k) Then
                    counts.Add(k, New List(Of Integer))
                End If
                counts(k).Add(i)
            Next

            ' Find the largest group
            Dim largestGroup As Integer = -1
            Dim largestGroupVal As Integer = -1
            For Each k In counts.Keys
                ' The strict > keeps the group counted first when two groups tie for size.
                If counts(k).Count > largestGroupVal Then
                    largestGroup = k
                    largestGroupVal = counts(k).Count
                End If
            Next

            ' Grab every group that is not the largest
            Dim disconnectedCells As New List(Of Integer)
            For Each k In counts.Keys
                If k <> largestGroup Then
                    disconnectedCells.AddRange(counts(k))
                End If
            Next

            _badIndexes = disconnectedCells
            _meshCompletionState = MeshStatus.DisconnectedGraphs
            _statusMessage = disconnectedCells.Count.ToString & " cell(s) are not connected to the mesh."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compares the summed cell area with the unsigned perimeter area, using Math.Abs because the
    ''' sign depends on orientation. For example, 999.5 against 1000 gives a ratio of 0.9995 and a
    ''' difference of 0.0005, which is above 1e-6 and fails. If the areas match, the check then
    ''' fails on any negative cell area, naming the minimum-area cell.
    ''' </summary>
    Private Function ValidateAreaCheck() As Boolean

        Dim ratio As Double = _cellsTotalArea / Math.Abs(_perimeter.Area)
        Dim test As Double = 1 - ratio

        If Math.Abs(test) > 0.000001 Then
            _meshCompletionState = MeshStatus.CellAreaTotalError
            ' The largest cell is named as the likely culprit only when its area exceeds
            ' MinFaceLenUS times the perimeter area. Otherwise no index is reported.
            If _cellMaximumArea > MinFaceLenUS * Math.Abs(_perimeter.Area) Then
                _badIndexes = New List(Of Integer) From {_cellMaximumAreaIndex}
                _statusMessage = "Total area from all cells does not match the perimeter area. Possible face errors on the perimeter of the mesh. " &
                    "Cell " & _cellMaximumAreaIndex.ToString & " is potentially bad."
            Else
                _badIndexes = New List(Of Integer)
                _statusMessage = "Total area from all cells does not match the perimeter area. Possible face errors on the perimeter of the mesh."
            End If
            _progressReporter.ReportMessage(_statusMessage)
            Return False
        End If

        If _cellMinimumArea < 0 Then
            _meshCompletionState = MeshStatus.CellAreaTotalError
            _badIndexes = New List(Of Integer) From {_cellMinimumAreaIndex}
            _statusMessage = "Some cells have negative area. Possible face errors on the perimeter of the mesh. " &
                "Cell " & _cellMinimumAreaIndex.ToString & " is bad."
            _progressReporter.ReportMessage(_statusMessage)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' badCells is copied, so later changes to the caller's list do not alter _badIndexes.
    ''' </summary>
    Private Function ValidatePointInCell(badCells As List(Of Integer)) As Boolean

        If badCells.Count = 0 Then Return True

        _meshCompletionState = MeshStatus.CellAreaTotalError
        _badIndexes = badCells.ToList
        _statusMessage = "Some cell points were outside of their representative polygon. This can occur when breaklines haven't been enforced properly, or they're using a large cell-size."
        Return False
    End Function

    ''' <summary>
    ''' The length threshold is the smaller of 0.001 and one millionth of the perimeter's larger
    ''' extent. For example, a 5000-unit extent gives min(0.001, 0.005) = 0.001, and a 200-unit
    ''' extent gives 0.0002. Despite the set's name, it collects the real, non-virtual cells on
    ''' either side of each short face, and the set removes repeats.
    ''' </summary>
    Private Function ValidateMinFaceLength() As Boolean
        Dim badFaces As New HashSet(Of Integer)
        Dim minLenVal As Single
        Dim minLen As Double = Math.Max(Perimeter.MaxX - Perimeter.MinX, Perimeter.MaxY - Perimeter.MinY)
        minLenVal = Math.Min(0.001, minLen / 1000000)
        For Each fx As Integer In Enumerable.Range(0, Faces.Count)
            If FaceSegment(fx).Length < minLenVal Then
                Dim f As Face = Faces(fx)
                ' facepoint need not exist since these faces don't know about them.
                If f.cellA <> -1 AndAlso Not CellIsVirtual(f.cellA) Then badFaces.Add(f.cellA)
                If f.cellB <> -1 AndAlso Not CellIsVirtual(f.cellB) Then badFaces.Add(f.cellB)
            End If
        Next
        If badFaces.Count > 0 Then
            _meshCompletionState = MeshStatus.MinFaceLenError
            _statusMessage = "Some faces were below the minimum-length constraints. (" & minLenVal.ToString & SharedData.ShortLengthUnits & ")"
            _badIndexes = badFaces.ToList
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fails on the first face with either endpoint still at -1 and reports no indexes.
    ''' </summary>
    Private Function ValidateAllFacepointsSet() As Boolean
        For Each f As Face In Faces
            If f.fpB = -1 OrElse f.fpA = -1 Then
                _meshCompletionState = MeshStatus.UnknownError
                _statusMessage = "Unknown Error: Some facepoints were not set correctly."
                Return False
            End If
        Next
        Return True
    End Function

    Private Function ValidateNumFacesPerCell() As Boolean
        Dim idxOfCellsWithTooManyFaces As New List(Of Integer)
        For idx As Integer = 0 To _cells.Count - 1
            ' Any cell with more than 8 faces is reported, and its index is collected.
            If _cells(idx).Faces.Count > 8 Then
                idxOfCellsWithTooManyFaces.Add(idx)
            End If
        Next
        If idxOfCellsWithTooManyFaces.Count > 0 Then
            _badIndexes = idxOfCellsWithTooManyFaces
            _meshCompletionState = MeshStatus.MaxFacesPerCellExceeded
            _statusMessage = idxOfCellsWithTooManyFaces.Count.ToString & " cell(s) with more than 8 sides."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Counts facepoints joined by more than 8 faces but reports the cells around them, collected
    ''' through the slow GetCellsAroundFacepoint. A cell shared by two such facepoints appears twice
    ''' in _badIndexes.
    ''' </summary>
    Private Function ValidateNumFacesPerFacepoint() As Boolean
        Dim idxOfCellsWithTooManyFaces As New List(Of Integer)
        Dim cellCount As Integer = 0
        For idx As Integer = 0 To FacePoints.Count - 1
            If FacePoints(idx).Faces.Count > 8 Then
                cellCount += 1
                idxOfCellsWithTooManyFaces.AddRange(GetCellsAroundFacepoint(idx))
            End If
        Next
        If idxOfCellsWithTooManyFaces.Count > 0 Then
            _badIndexes = idxOfCellsWithTooManyFaces
            _meshCompletionState = MeshStatus.MaxFacesPerFacepointExceeded
            _statusMessage = cellCount.ToString & " FacePoint(s) with more than 8 sides."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks one cell's consistency: positive polygon area, that each of its faces names it as
    ''' cellA or cellB, that both endpoint facepoints list the face, and that its outline does not
    ''' self-intersect. It returns False at the first failure without touching the status fields.
    ''' </summary>
    Private Function ValidateCell(cidx As Integer) As Boolean
        If CellPolygonArea(cidx) <= 0 Then
            Return False
        End If

        Dim c As Cell = _cells(cidx)

        ' Verify all the faces know about me
        For Each fx As Integer In c.Faces
            Dim f As Face = Faces(fx)
            If f.cellA <> cidx AndAlso f.cellB <> cidx Then
                ' Should not happen
                Return False
            End If
            Dim fpf As FacePoint = FacePoints(f.fpA)
            Dim fpt As FacePoint = FacePoints(f.fpB)
            If Not fpf.Faces.Contains(fx) Then
                Return False
            End If
            If Not fpt.Faces.Contains(fx) Then
                Return False
            End If
        Next

        ' Verify that my boundary doesn't self-intersect
        If CellPolygon(cidx).SelfIntersects Then
            Return False
        End If

        Return True
    End Function

#End Region

#Region "AutoFix"

    ''' <summary>
    ''' Produces suggestions only after MaxFacesPerCellExceeded. For each non-virtual cell with more
    ''' than 8 faces, it proposes new cell centers at the midpoints of up to two of its longest
    ''' straight faces, meaning faces without internal points. suggestedRemoveCells is always
    ''' returned empty. The result is True whenever this fix type applies, even if nothing was
    ''' added.
    ''' </summary>
    Public Function TryAutoFix(ByRef suggestedNewCells As List(Of PointM), ByRef suggestedRemoveCells As List(Of Integer)) As Boolean
        suggestedNewCells = New List(Of PointM)
        suggestedRemoveCells = New List(Of Integer)

        If MeshCompletionState = MeshStatus.MaxFacesPerCellExceeded Then
            Dim activeFaces As New HashSet(Of Integer)
            For i = 0 To NonVirtualCellCount - 1
                Dim c = _cells(i)
                If c.Faces.Count > 8 Then
                    Dim sortedFaces As List(Of Integer) = c.Faces.Where(Function(fidx) Faces(fidx).InternalPoints.IsNullOrEmpty).OrderByDescending(Function(fidx) FaceSimpleLength(fidx)).ToList()
                    For j = 0 To Math.Min(2, sortedFaces.Count) - 1
                        Dim fx As Integer = sortedFaces(j)
                        ' A face shared by two crowded cells is considered by both, so activeFaces
                        ' keeps its midpoint from being suggested twice.
                        If Not activeFaces.Contains(fx) Then
                            suggestedNewCells.Add(FaceSegment(fx).MidPoint)
                            activeFaces.Add(fx)
                        End If
                    Next
                End If
            Next
            Return True
        End If

        '' No other fix types implemented
        Return False
    End Function

#End Region

#Region "Breaklines"

    ''' <summary>
    ''' Empty or missing breaklines succeed at once. Otherwise facepoints near the lines are
    ''' magnetized. If none move, it returns True without enforcing. Then internal points are
    ''' enforced from the magnetized and internal-point maps, and SqueezeNullFFP runs only when
    ''' magnetizing reported null faces. Timing is reported only when that full path runs.
    ''' </summary>
    Public Function ApplyBreaklinesOld(lines As Polyline) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        If lines Is Nothing OrElse lines.SegmentCount() = 0 Then
            Return True
        End If

        ' The magnetize tolerance is 0.5, or 1.0 when the test flag on RASD2FlowArea is enabled.
        Dim magnetTolerance As Single = 0.5F
        If RASD2FlowArea.EnableTestMagnetizationChanges Then
            magnetTolerance = 1.0F
        End If
        Dim nullFaceCount As Integer = 0
        Dim internalPointMap As Dictionary(Of Integer, Tuple(Of Integer, Integer)) = Nothing
        Dim magnetizedPoints As Dictionary(Of Integer, Tuple(Of Integer, Integer)) = MagnetizeFacepointsEnsureNonColinear(lines, nullFaceCount, magnetTolerance, False, internalPointMap)
        If magnetizedPoints.Count = 0 Then
            Return True
        End If

        EnforceInternalPoints(lines, magnetizedPoints, internalPointMap)
        Dim success As Boolean = True
        If nullFaceCount > 0 Then
            success = SqueezeNullFFP()
        End If
        sw.Stop()
        _progressReporter.ReportMessage("Applying breaklines (first pass) took " & sw.ElapsedMilliseconds.ToString() & " ms")
        Return success
    End Function

#End Region

End Class
