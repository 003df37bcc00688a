Imports System.Diagnostics.CodeAnalysis
Imports RasMapperLib.TinHelpers
Imports RasMapperLib.Terrain

Partial Public Class DelaunayTINFactory
    Inherits TINFactory

    Dim _perimeter As Polygon = Nothing
    Dim _breaklines As List(Of Polyline) = Nothing
    Dim _massPoints As IPoints = Nothing
    Dim _stitches As StitchCache = Nothing
    Dim _maxEdgeLen As Double = Double.NaN
    Dim _markDupes As Action(Of Integer)
    Dim _normalizedOffset As PointM
    Public MassPointInsertionsStartHere As Integer

    Public Sub New(NearPointTolerance As Double)
        MyBase.New(NearPointTolerance)
    End Sub

    ''' <summary>
    ''' Does not clear _perimeter, _markDupes or _normalizedOffset.
    ''' </summary>
    Private Sub ResetGlobalVars()
        _stitches = Nothing
        _massPoints = Nothing
        _breaklines = Nothing
        _maxEdgeLen = Double.NaN

        _points = New PointMs()
        _triangles = New List(Of DevelopmentTriangle)()
        _deletedTrianglesStack = New Stack(Of Integer)()
    End Sub

    ''' <summary>
    ''' The triangulation of a perimeter alone.
    ''' </summary>
    Public Function ComputeTIN(perimeter As Polygon) As DevelopmentTin
        Return ComputeTIN(perimeter, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Creates a constrained Development TIN from the points
    ''' on the boundary (perimeterPoints), breaklines, and masspoints.
    ''' Mass points that are within "NearPointTolerance" distance of an
    ''' existing point will not be inserted.
    ''' </summary>
    ''' <param name="perimeter"></param>
    ''' <param name="breaklines"></param>
    ''' <param name="massPoints"></param>
    ''' 
    ''' <param name="edgeLen">Double.NaN is the default.  When an edge pushes outside the perimeter, the known vertices are added.  This makes the TIN follow the curve of the perimeter when a triangle is outside
    ''' the perimeter and gives better coverage when intersecting small cells with the perimeter (when you have a massive TIN).  The number is gauged from the spacing of the cells in the model.
    ''' ***using an edge length restricts the edge length in the final TIN to be less than the "EdgeLen"</param>
    ''' 
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ComputeTIN(perimeter As Polygon,
                               breaklines As List(Of Polyline),
                               massPoints As IPoints,
                               stitches As StitchCache,
                               Optional removeDeletedTriangles As Boolean = True,
                               Optional edgeLen As Double = Double.NaN,
                               Optional reporter As Utility.Progress.ProgressReporter = Nothing,
                               Optional MarkDuplicates As Action(Of Integer) = Nothing,
                               Optional MBR As Extent = Nothing,
                               Optional largestFlatTriangleEdge As Double = Double.NaN,
                               Optional InjectRectangleCenterPoints As Boolean = False) As DevelopmentTin

        If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None
        'NOTE: We are allowed to have 0 stitches.  Set it to nothing and move on. 
        _perimeter = perimeter
        _breaklines = breaklines
        _massPoints = massPoints
        _stitches = stitches
        _maxEdgeLen = edgeLen
        _markDupes = MarkDuplicates
        If _stitches IsNot Nothing Then
            ' An empty stitch cache is treated as no stitches, so weights and loops skip it.
            If _stitches.Count = 0 Then _stitches = Nothing
        End If

        ' Thrown only when all four inputs are Nothing. Empty but non-null inputs pass.
        If _perimeter Is Nothing AndAlso _breaklines Is Nothing AndAlso _massPoints Is Nothing AndAlso _stitches Is Nothing Then Throw New ArgumentException("DelaunayTINFactory: At least 1 of the following inputs/constraints should be non-null: Perimeter, Breaklines, MassPoints, Stitches.")

        'We need to keep track of how many iterations we use for Stitches and Masspoints
        'based on if a model has lots of one or the other.  If no Stitches, don't spend
        'time on that.

        'Get number of Stitches.
        Dim stitchesWeight As Double = If(_stitches Is Nothing, 0, _stitches.Count * 2)
        'Get number of massPoints
        Dim masspointsWeight As Double = If(_massPoints Is Nothing, 0, _massPoints.PointMCount())

        'Assign Weight of progress bar in terms of stitches and points.
        Dim reportToStitchProgress = stitchesWeight / (stitchesWeight + masspointsWeight)
        ' With no stitches and no mass points the weight is 0/0, which gives NaN, so stitches
        ' get no share. With 10 stitches (weight 20) and 80 points, stitches get 0.2 and mass
        ' points get 0.8.
        If Double.IsNaN(reportToStitchProgress) Then reportToStitchProgress = 0
        Dim reportToMassPointsProgress = 1 - reportToStitchProgress

        ' The minimum size and the 1:8 side ratio keep a single point or a straight line of
        ' input from giving a zero-area box and a collapsed octagon.
        Dim extent = ComputeMaximalExtent()
        'we want to have a positive non-zero extents as we drive it from a cellsize.
        extent = extent.EnforceMinDimensions(_tolerance * 10, _tolerance * 10)
        extent = extent.EnforceMinDXDYRatio(1 / 8)
        If MBR IsNot Nothing Then
            ' MBR can only enlarge the box, never shrink it.
            extent = extent.UnionXY(MBR)
        End If

        'Deal with "imprecise" coordinate systems which would
        'then be translated to the origin and cause trouble when
        'creating the super triangle.
        _normalizedOffset = ComputeOffset(extent)

        ' Points 0-7 must be the first points added, because IsSuperPoint and IsSuperTriangle
        ' treat every index below SUPER_POINT_COUNT as a hull point.
        AddOctagonPointsAndTriangles(extent)

        InsertPerimeterPoints()
        InsertBreaklinePoints()

        ' Every point index from here on came from mass points or later insertions. The value
        ' is reset to -1 when deleted triangles are removed from the result.
        MassPointInsertionsStartHere = _points.Count

        Dim innerReporter As Utility.Progress.ProgressReporter

        innerReporter = reporter.WithProgressModifier(0, reportToMassPointsProgress)
        InsertMassPoints(innerReporter)

        ' Mass points fill the first part of the bar, and stitches start where mass points
        ' end.
        innerReporter = reporter.WithProgressModifier(100 * reportToMassPointsProgress, reportToStitchProgress)
        InsertStitchSegments(innerReporter)
        ' Cancelling discards the partial mesh and returns Nothing. Stitch insertion itself
        ' checks for cancel only every 100 stitches.
        If reporter.CancelRequested Then
            ResetGlobalVars()
            Return Nothing
        End If

        'Target required edge length.
        If Not Double.IsNaN(largestFlatTriangleEdge) Then
            'This algorithm is not the most efficient out there but it is very simple to implement.  
            'Go through looking for the big flatties.  Then start over after adding a new point.  Stop when you get to our threshold.
            Dim maxEdgeLength As Double
            Dim maxEdgeIdx As Integer = -1
            ' Each pass finds the single flat triangle with the longest edge above the
            ' threshold and inserts its centroid. The work grows with triangle count times
            ' inserted points.
            Do
                maxEdgeLength = Double.MinValue
                For i As Integer = 0 To _triangles.Count - 1
                    ' Triangles touching octagon points are skipped, so the hull itself is
                    ' never refined.
                    If Not IsSuperTriangle(i) Then
                        Dim triangle = _triangles(i)
                        Dim n0 = _points(triangle.p0)
                        Dim n1 = _points(triangle.p1)
                        Dim n2 = _points(triangle.p2)
                        ' A triangle counts as flat when all three Z values are equal or all
                        ' three M values are equal. NaN values never qualify.
                        If Not Double.IsNaN(n0.Z) AndAlso Not Double.IsNaN(n1.Z) AndAlso Not Double.IsNaN(n2.Z) AndAlso
                            n0.Z = n1.Z AndAlso
                            n1.Z = n2.Z Then
                            Dim maxEdgeLen = TriangleMaxEdgeLength(n0, n1, n2)
                            If maxEdgeLen > largestFlatTriangleEdge Then
                                If maxEdgeLen > maxEdgeLength Then
                                    maxEdgeLength = maxEdgeLen
                                    maxEdgeIdx = i
                                End If
                            End If
                        End If
                        If Not Double.IsNaN(n0.M) AndAlso Not Double.IsNaN(n1.M) AndAlso Not Double.IsNaN(n2.M) AndAlso
                            n0.M = n1.M AndAlso
                            n1.M = n2.M Then
                            Dim maxEdgeLen = TriangleMaxEdgeLength(n0, n1, n2)
                            If maxEdgeLen > largestFlatTriangleEdge Then
                                If maxEdgeLen > maxEdgeLength Then
                                    maxEdgeLength = maxEdgeLen
                                    maxEdgeIdx = i
                                End If
                            End If
                        End If

                    End If
                Next i
                ' Double.MinValue marks that no flat triangle above the threshold was found in
                ' this pass.
                If maxEdgeLength <> Double.MinValue Then
                    Dim center = TriangleCenter(maxEdgeIdx)
                    ' A False return means the centre lies within tolerance of an existing
                    ' point. Refinement then stops entirely, because the next pass would pick
                    ' the same triangle again and never end.
                    If Not DelaunayInsertPoint(center, False) Then maxEdgeLength = Double.MinValue
                End If
            Loop Until maxEdgeLength = Double.MinValue
        End If

        'Need to pass in the surface grid cells
        'Add it to the normal points.
        'mark those cells as deleted triangles.

        EnforceInternalMaxEdgeLengthConstraint()

        ' Breaklines are marked before the perimeter, and the perimeter is marked before bad
        ' triangles are removed, because the removal floods stop at perimeter edges.
        EnforceBreakLineEdges()

        Try
            EnforcePerimeterEdges()
        Catch ex As Exception
            Throw
        End Try

        If InjectRectangleCenterPoints Then
            ' The count is captured once, so triangles created by the insertions below are
            ' never examined in this pass.
            Dim existingTriCount = _triangles.Count
            ' Holds neighbours already used as the second half of a quad, so the same quad
            ' never gets a second centre point.
            Dim curTins As New HashSet(Of Integer)
            Dim points As New PointMs
            For i = 0 To existingTriCount - 1
                If Not curTins.Contains(i) Then
                    Dim thisTriangle = _triangles(i)
                    'We'll add half the area for each triangle that makes up the rectangle
                    Dim area = TriangleArea(i)
                    'We know that A[i] and B[i] will be a line and it will be half the rectangle.
                    'We also want to make sure we don't add the point center point both times.
                    'That's why we have the flag to identify the points we haven't yet added.
                    'This also makes it so we don't touch any of the edges of the triangles.
                    'If we go to each of the edges, then we'll have square rectangle areas none of 
                    'which will have a center point.
                    Dim a0 = _points(_triangles(i).p0)
                    Dim a1 = _points(_triangles(i).p1)
                    Dim a2 = _points(_triangles(i).p2)
                    Dim triD As DevelopmentTriangle = Nothing
                    Dim triD2 As DevelopmentTriangle = Nothing
                    Dim triD3 As DevelopmentTriangle = Nothing
                    If thisTriangle.at0 > 0 AndAlso Not _triangles(thisTriangle.at0).IsDeleted() Then triD = _triangles(thisTriangle.at0)
                    If thisTriangle.at1 > 0 AndAlso Not _triangles(thisTriangle.at1).IsDeleted() Then triD2 = _triangles(thisTriangle.at1)
                    If thisTriangle.at2 > 0 AndAlso Not _triangles(thisTriangle.at2).IsDeleted() Then triD3 = _triangles(thisTriangle.at2)
                    If triD IsNot Nothing Then
                        ' Each neighbour call passes the vertex opposite that shared edge
                        ' first, then the two shared vertices. Edge 0 is p0-p1, so a2 is
                        ' opposite it.
                        Dim newPoint As PointM = CheckIfCurTriangleAndNeighborFormQuad(thisTriangle, triD, i, thisTriangle.at0, a2, a0, a1)
                        If newPoint.IsDefined Then
                            curTins.Add(thisTriangle.at0)
                            points.Add(newPoint)
                            Continue For
                        End If
                    End If
                    If triD2 IsNot Nothing Then
                        Dim newPoint As PointM = CheckIfCurTriangleAndNeighborFormQuad(thisTriangle, triD2, i, thisTriangle.at1, a0, a1, a2)
                        If newPoint.IsDefined Then
                            curTins.Add(thisTriangle.at1)
                            points.Add(newPoint)
                            Continue For
                        End If
                    End If
                    If triD3 IsNot Nothing Then
                        Dim newPoint As PointM = CheckIfCurTriangleAndNeighborFormQuad(thisTriangle, triD3, i, thisTriangle.at2, a1, a2, a0)
                        If newPoint.IsDefined Then

                            curTins.Add(thisTriangle.at2)
                            points.Add(newPoint)
                        End If
                    End If
                End If
            Next
            If _massPoints Is Nothing Then _massPoints = New PointMs
            ' Centres are collected first and inserted afterwards, so triangle indices and
            ' neighbours stay fixed during the scan. Nothing for translatePoint means False;
            ' the centres are already in offset coordinates.
            DelaunayInsertPoints(points, Nothing, Nothing)
        End If

        MarkBadTrianglesAsDeleted()

        'Now that we did the math to handle large numbers, put back into original coordinate system.
        Dim minus_normalizedOffset = _normalizedOffset.NegateXY()
        ' Undoes the offset applied on insertion, so the returned points are in the input
        ' coordinates.
        For i As Integer = 0 To _points.Count - 1
            _points(i) = _points(i).Translate(minus_normalizedOffset)
        Next

        Dim retVal As New DevelopmentTin(_triangles, _points, extent)


        ' ResetGlobalVars assigns new lists rather than clearing the old ones, so the TIN just
        ' built keeps its points and triangles.
        ResetGlobalVars()
        'Free Memory
        If removeDeletedTriangles Then
            retVal.RemoveDeletedTriangles()
            ' -1 says the stored insertion index no longer applies once deleted triangles are
            ' removed.
            MassPointInsertionsStartHere = -1
        End If
        Return retVal
    End Function

    Private Function CheckIfCurTriangleAndNeighborFormQuad(curTriangle As DevelopmentTriangle,
                                                           neighbor As DevelopmentTriangle,
                                                           curTriangleIndex As Integer,
                                                           neighborTriangleIndex As Integer,
                                                           unsharedPt As PointM,
                                                           sharedPointA As PointM,
                                                           sharedPointB As PointM) As PointM
        Dim n0 = _points(neighbor.p0)
        Dim n1 = _points(neighbor.p1)
        Dim n2 = _points(neighbor.p2)
        'if neighbor.p0 is also on the edge.
        If neighbor.at0 = curTriangleIndex Then
            'Compare midpoints of triangle
            Dim neighborOppPoint = _points(neighbor.p2)
            Dim pointMidMidA = unsharedPt.MidPoint(neighborOppPoint)
            Dim pointMidMidB = sharedPointA.MidPoint(sharedPointB)
            Dim pointMidDist = unsharedPt.DistanceTo(neighborOppPoint)
            Dim sharedDist = sharedPointA.DistanceTo(sharedPointB)
            Dim ratio = sharedDist / pointMidDist
            Dim other = unsharedPt.DistanceTo(sharedPointA)
            Dim otherOther = unsharedPt.DistanceTo(sharedPointB)
            Dim sidesRatio As Double
            If other > otherOther Then
                sidesRatio = other / otherOther
            Else
                sidesRatio = otherOther / other
            End If


            ' This is a near-rectangle test. The diagonal midpoints must meet within 1% of the
            ' shared edge length, which makes it a parallelogram. The diagonals must match in
            ' length within 1%, which makes it a rectangle. The two sides at the unshared
            ' corner must differ by less than a factor of 4. A 4 x 2 pair (side ratio 2)
            ' passes; a 10 x 2 pair (ratio 5) is rejected.
            If pointMidMidA.CloseTo(pointMidMidB, sharedDist * 0.01) AndAlso
                ratio > 0.99 AndAlso ratio < 1.01 AndAlso sidesRatio < 4 Then
                'avgZ
                Dim avgZ = (unsharedPt.Z + n0.Z + n1.Z + n2.Z) / 4
                Dim centerPt = pointMidMidA.MidPoint(pointMidMidB)
                centerPt.Z = avgZ
                Return centerPt
            End If
        ElseIf neighbor.at1 = curTriangleIndex Then
            Dim neighborOppPoint = _points(neighbor.p0)
            Dim pointMidMidA = unsharedPt.MidPoint(neighborOppPoint)
            Dim pointMidMidB = sharedPointA.MidPoint(sharedPointB)
            Dim pointMidDist = unsharedPt.DistanceTo(neighborOppPoint)
            Dim sharedDist = sharedPointA.DistanceTo(sharedPointB)
            Dim ratio = sharedDist / pointMidDist
            Dim other = unsharedPt.DistanceTo(sharedPointA)
            Dim otherOther = unsharedPt.DistanceTo(sharedPointB)
            Dim sidesRatio As Double
            If other > otherOther Then
                sidesRatio = other / otherOther
            Else
                sidesRatio = otherOther / other
            End If

            If pointMidMidA.CloseTo(pointMidMidB, sharedDist * 0.01) AndAlso
                ratio > 0.99 AndAlso ratio < 1.01 AndAlso sidesRatio < 4 Then
                'avgZ
                Dim avgZ = (unsharedPt.Z + n0.Z + n1.Z + n2.Z) / 4
                Dim centerPt = pointMidMidA.MidPoint(pointMidMidB)
                centerPt.Z = avgZ

                Return centerPt
            End If
        Else
            Dim neighborOppPoint = _points(neighbor.p1)
            Dim pointMidMidA = unsharedPt.MidPoint(neighborOppPoint)
            Dim pointMidMidB = sharedPointA.MidPoint(sharedPointB)
            Dim pointMidDist = unsharedPt.DistanceTo(neighborOppPoint)
            Dim sharedDist = sharedPointA.DistanceTo(sharedPointB)
            Dim ratio = sharedDist / pointMidDist
            Dim other = unsharedPt.DistanceTo(sharedPointA)
            Dim otherOther = unsharedPt.DistanceTo(sharedPointB)
            Dim sidesRatio As Double
            If other > otherOther Then
                sidesRatio = other / otherOther
            Else
                sidesRatio = otherOther / other
            End If

            If pointMidMidA.CloseTo(pointMidMidB, sharedDist * 0.01) AndAlso
                ratio > 0.99 AndAlso ratio < 1.01 AndAlso sidesRatio < 4 Then
                'avgZ
                Dim avgZ = (unsharedPt.Z + n0.Z + n1.Z + n2.Z) / 4
                Dim centerPt = pointMidMidA.MidPoint(pointMidMidB)
                centerPt.Z = avgZ
                Return centerPt
            End If
        End If
        ' Undefined tells the caller this pair is not a quad, so it tries the next neighbour.
        Return PointM.Undefined()
    End Function

    Public Function TriangleArea(ByVal t As Integer) As Double
        Dim p0 As Integer = _triangles(t).p0
        Dim p1 As Integer = _triangles(t).p1
        Dim p2 As Integer = _triangles(t).p2

        Return Tin.TriangleArea(_points(p0).X, _points(p0).Y,
                                _points(p1).X, _points(p1).Y,
                                _points(p2).X, _points(p2).Y)
    End Function

    ''' <summary>
    ''' Must equal the number of octagon points added in AddOctagonPointsAndTriangles.
    ''' </summary>
    Public Shared SUPER_POINT_COUNT As Integer = 8

    Private Function IsSuperPoint(ByVal idx As Integer) As Boolean
        Return idx < SUPER_POINT_COUNT
    End Function

    Private Function IsSuperTriangle(t As Integer) As Boolean
        Dim thisTriangle = _triangles(t)
        If thisTriangle.p0 < SUPER_POINT_COUNT OrElse
            thisTriangle.p1 < SUPER_POINT_COUNT OrElse
            thisTriangle.p2 < SUPER_POINT_COUNT Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The longest of the three XY edges. A 3-4-5 triangle gives 5.
    ''' </summary>
    Private Function TriangleMaxEdgeLength(ByVal pt0 As PointM, ByVal pt1 As PointM, ByVal pt2 As PointM) As Double
        Dim edge As Double = pt0.DistanceTo(pt1)
        Dim edge1 As Double = pt1.DistanceTo(pt2)
        Dim edge2 As Double = pt2.DistanceTo(pt0)
        Return Utilities.Math.Max3(edge, edge1, edge2)
    End Function

    Private Function TriangleCenter(t As Integer) As PointM
        Dim ptsOfTriangle = _triangles(t)
        Dim n0 = _points(ptsOfTriangle.p0)
        Dim n1 = _points(ptsOfTriangle.p1)
        Dim n2 = _points(ptsOfTriangle.p2)
        ' Centroid in X and Y only. (0,0), (6,0), (0,3) gives (2,1).
        Dim x = (n0.X + n1.X + n2.X) / 3
        Dim y = (n0.Y + n1.Y + n2.Y) / 3
        Return New PointM(x, y)
    End Function

    Private Function TrianglesMaxM(ByVal t As Integer) As Double
        Dim p0 As Integer = _triangles(t).p0
        Dim p1 As Integer = _triangles(t).p1
        Dim p2 As Integer = _triangles(t).p2

        Return Utilities.Math.Max3(_points(p0).M, _points(p1).M, _points(p2).M)
    End Function

    Dim _currentIndex As Integer = -1

    Private Sub DelaunayInsertPoints(points As IPoints, translatePoint As Boolean, reporter As Utility.Progress.ProgressReporter)
        If points Is Nothing Then Return
        If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None
        For i As Integer = 0 To points.PointMCount() - 1
            ' The duplicate callback receives this index, so it refers to the position in the
            ' mass point batch; other batches use -1.
            _currentIndex = If(points Is _massPoints, i, -1)
            Dim pt = points.PointM(i)
            DelaunayInsertPoint(pt, translatePoint)
            ' Progress is reported every 1000 points, starting with the first.
            If i Mod 1000 = 0 Then
                reporter.ReportProgress(100 * (i / points.PointMCount()))
            End If
        Next
        _currentIndex = -1
    End Sub

    ''' <summary>
    ''' Returns True only when a new vertex was added to the mesh.
    ''' </summary>
    Private Function DelaunayInsertPoint(point As PointM, translatePoint As Boolean) As Boolean

        'must translate AreDefinedXY before finding triangle
        If translatePoint Then point = point.Translate(_normalizedOffset)

        Dim t As Integer, pt As Integer
        FindTriangleAndPointIndexes(point, t, pt)

        ' A point within tolerance of an existing vertex is never added. Only that vertex's
        ' Z/M is updated, and the caller's duplicate callback receives the index of the point
        ' within the mass point batch.
        If pt >= 0 Then
            'CASE 1: Pt is within "tolerance" of a mesh point
            UpdatePointZM(pt, point)
            If _markDupes IsNot Nothing AndAlso _currentIndex >= 0 Then _markDupes(_currentIndex)
            Return False
        Else
            ' The new point's index is the list length before the add.
            pt = _points.Count
            _points.Add(point)

            'CASE 2: Pt is inside triangle t

            Dim badTrianglesStack As New Stack(Of Integer)
            badTrianglesStack.Push(t)

            Dim thisTriangle As DevelopmentTriangle
            ' This is a flood from the containing triangle through every neighbour whose
            ' circumcircle holds the new point. Each removed triangle is pushed on
            ' _deletedTrianglesStack, which is where the hole is read from.
            Do While badTrianglesStack.Count <> 0
                t = badTrianglesStack.Pop()
                _deletedTrianglesStack.Push(t)
                thisTriangle = _triangles(t)
                thisTriangle.MarkDeleted()

                If IsTriangleInsideInsertionHole(thisTriangle.at0, point) Then
                    badTrianglesStack.Push(thisTriangle.at0)
                End If
                If IsTriangleInsideInsertionHole(thisTriangle.at1, point) Then
                    badTrianglesStack.Push(thisTriangle.at1)
                End If
                If IsTriangleInsideInsertionHole(thisTriangle.at2, point) Then
                    badTrianglesStack.Push(thisTriangle.at2)
                End If
            Loop

            MakeInsertionHoleFromDeletedTrianglesAndFill(pt)

            Return True
        End If

    End Function

    Private Function IsColinear(idx As Integer) As Boolean
        Dim triangle = _triangles(idx)
        If _points(triangle.p0).Y = _points(triangle.p1).Y AndAlso _points(triangle.p0).Y = _points(triangle.p2).Y Then Return True
        Return False
    End Function

    Private Function MakeInsertionHoleFromDeletedTrianglesAndFill(ByVal p As Integer) As List(Of InsertionHoleEdge)
        Dim hole As New List(Of InsertionHoleEdge)

        'Find edges of deleted triangles which are not internal to the hole.
        For Each thisT In _deletedTrianglesStack
            Dim triangle As DevelopmentTriangle = _triangles(thisT)
            ' Hole boundary edges are those whose neighbour is -1 or not deleted. Edges
            ' between two deleted triangles are interior to the hole and are dropped.
            If triangle.at0 = -1 OrElse Not _triangles(triangle.at0).IsDeleted Then
                hole.Add(New InsertionHoleEdge(triangle.p0, triangle.p1, triangle.at0, -1))
            End If
            If triangle.at1 = -1 OrElse Not _triangles(triangle.at1).IsDeleted Then
                hole.Add(New InsertionHoleEdge(triangle.p1, triangle.p2, triangle.at1, -1))
            End If
            If triangle.at2 = -1 OrElse Not _triangles(triangle.at2).IsDeleted Then
                hole.Add(New InsertionHoleEdge(triangle.p2, triangle.p0, triangle.at2, -1))
            End If
        Next

        'Insert point by creating triangles connecting the insertion hole to p.
        Dim pointTriangles As New Dictionary(Of Integer, InsertionHolePointTriangles)
        For i As Integer = 0 To hole.Count - 1
            Dim insertionHoleEdge As InsertionHoleEdge = hole(i)

            ' Each boundary edge p0->p1 becomes a triangle (p0, p1, p). Its edge 0 faces the
            ' triangle outside the hole, and its other neighbours are filled in after every
            ' fan triangle exists.
            Dim tNew As Integer = AddTriangle(insertionHoleEdge.p0, insertionHoleEdge.p1, p, insertionHoleEdge.outsideTriangle, -1, -1)
            insertionHoleEdge.insideTriangle = tNew

            hole(i) = insertionHoleEdge

            ' For each hole vertex, the fan triangle whose boundary edge starts there is
            ' stored as triangleRight, and the one ending there as triangleLeft. The boundary
            ' is a closed loop, so each vertex gets both.
            Dim ptTris0 As New InsertionHolePointTriangles
            Dim ptTris1 As New InsertionHolePointTriangles
            Dim found0 As Boolean = pointTriangles.TryGetValue(insertionHoleEdge.p0, ptTris0)
            Dim found1 As Boolean = pointTriangles.TryGetValue(insertionHoleEdge.p1, ptTris1)
            ptTris0.triangleRight = tNew
            ptTris1.triangleLeft = tNew
            If found0 Then
                pointTriangles(insertionHoleEdge.p0) = ptTris0
            Else
                pointTriangles.Add(insertionHoleEdge.p0, ptTris0)
            End If
            If found1 Then
                pointTriangles(insertionHoleEdge.p1) = ptTris1
            Else
                pointTriangles.Add(insertionHoleEdge.p1, ptTris1)
            End If

            'CASE 2 ONLY: Fix up outside triangle edge.
            If insertionHoleEdge.outsideTriangle >= 0 Then
                Dim triangle As DevelopmentTriangle = _triangles(insertionHoleEdge.outsideTriangle)
                Dim doPreserve As Boolean
                Dim preserveEdgeBreakline As Boolean
                Dim preserveEdgePerimeter As Boolean
                ' The outside triangle runs the shared edge in the opposite direction, so its
                ' copy of the edge starts at this hole edge's p1.
                If triangle.p0 = insertionHoleEdge.p1 Then
                    triangle.at0 = tNew
                    preserveEdgeBreakline = triangle.IsEdge0Breakline
                    preserveEdgePerimeter = triangle.IsEdge0Perimeter
                    doPreserve = True
                ElseIf triangle.p1 = insertionHoleEdge.p1 Then
                    triangle.at1 = tNew
                    preserveEdgeBreakline = triangle.IsEdge1Breakline
                    preserveEdgePerimeter = triangle.IsEdge1Perimeter
                    doPreserve = True
                ElseIf triangle.p2 = insertionHoleEdge.p1 Then
                    triangle.at2 = tNew
                    preserveEdgeBreakline = triangle.IsEdge2Breakline
                    preserveEdgePerimeter = triangle.IsEdge2Perimeter
                    doPreserve = True
                End If
                If doPreserve Then
                    ' A breakline or perimeter flag on the replaced edge is carried to edge 0
                    ' of the new triangle; without this, the constraint would be lost on every
                    ' insertion next to it.
                    If preserveEdgeBreakline = True OrElse
                        preserveEdgePerimeter = True Then
                        Dim newTriangle As DevelopmentTriangle = _triangles(tNew)
                        newTriangle.SetEdge(0, preserveEdgePerimeter)
                    End If
                End If
            End If
        Next

        'Finally, update inside triangle neighbors (at1,2 -- left,right -- at0 is the edge)
        For Each insertionHoleEdge As InsertionHoleEdge In hole
            ' Edge 1 (p1->p) is shared with the fan triangle whose boundary edge starts at p1.
            ' Edge 2 (p->p0) is shared with the one whose boundary edge ends at p0.
            Dim triangle As DevelopmentTriangle = _triangles(insertionHoleEdge.insideTriangle)
            triangle.at1 = pointTriangles(insertionHoleEdge.p1).triangleRight
            triangle.at2 = pointTriangles(insertionHoleEdge.p0).triangleLeft
        Next

        Return hole

    End Function

    Private Function IsTriangleInsideInsertionHole(ByVal at As Integer, ByVal point As PointM) As Boolean
        ' -1 means no neighbour on that side. Already deleted triangles are not pushed a
        ' second time.
        If at = -1 Then Return False

        Dim atriangle As DevelopmentTriangle = _triangles(at)
        If atriangle.IsDeleted Then Return False
        Dim circle As CircleM = atriangle.CircumCircleCompute(_points)

        If Not circle.ContainsPoint(point) Then Return False

        'Discount if 'point' is co-linear with either edge.
        Dim triV0 = _points(atriangle.p0)
        Dim triV1 = _points(atriangle.p1)
        Dim triV2 = _points(atriangle.p2)

        ' A triangle whose circumcircle holds the point is still left out when the point lies
        ' on the exact vertical or horizontal line through one of its edges, beyond that
        ' edge's ends. Only exact axis-aligned alignment is tested.
        If IsXColinear(triV0, triV1, point) Then
            If (point.Y > triV0.Y AndAlso point.Y > triV1.Y) OrElse _
                (point.Y < triV0.Y AndAlso point.Y < triV1.Y) Then
                Return False
            End If
        End If
        If IsXColinear(triV0, triV2, point) Then
            If (point.Y > triV0.Y AndAlso point.Y > triV2.Y) OrElse _
                (point.Y < triV0.Y AndAlso point.Y < triV2.Y) Then
                Return False
            End If
        End If
        If IsXColinear(triV1, triV2, point) Then
            If (point.Y > triV1.Y AndAlso point.Y > triV2.Y) OrElse _
                (point.Y < triV1.Y AndAlso point.Y < triV2.Y) Then
                Return False
            End If
        End If
        If IsYColinear(triV0, triV1, point) Then
            If (point.X > triV0.X AndAlso point.X > triV1.X) OrElse _
                (point.X < triV0.X AndAlso point.X < triV1.X) Then
                Return False
            End If
        End If
        If IsYColinear(triV0, triV2, point) Then
            If (point.X > triV0.X AndAlso point.X > triV2.X) OrElse _
                (point.X < triV0.X AndAlso point.X < triV2.X) Then
                Return False
            End If
        End If
        If IsYColinear(triV1, triV2, point) Then
            If (point.X > triV1.X AndAlso point.X > triV2.X) OrElse _
                (point.X < triV1.X AndAlso point.X < triV2.X) Then
                Return False
            End If
        End If

        Return True

    End Function

    Private Function IsXColinear(p1 As PointM, p2 As PointM, p3 As PointM) As Boolean
        If p1.X = p2.X AndAlso p2.X = p3.X Then Return True
        Return False
    End Function

    Private Function IsYColinear(p1 As PointM, p2 As PointM, p3 As PointM) As Boolean
        If p1.Y = p2.Y AndAlso p2.Y = p3.Y Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns point that comes before 'p' in triangle 't'.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="p"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TrianglePointBeforePoint(ByVal t As Integer, ByVal p As Integer) As Integer
        '0->1->2
        If _triangles(t).p0 = p Then
            Return _triangles(t).p2
        ElseIf _triangles(t).p1 = p Then
            Return _triangles(t).p0
        End If
        ' Vertex order is cyclic 0->1->2. A p that is not in the triangle falls through and
        ' returns p1.
        Return _triangles(t).p1
    End Function

    ''' <summary>
    ''' Returns point that comes after 'p' in triangle 't'.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="p"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TrianglePointAfterPoint(ByVal t As Integer, ByVal p As Integer) As Integer
        '0->1->2
        If _triangles(t).p0 = p Then
            Return _triangles(t).p1
        ElseIf _triangles(t).p1 = p Then
            Return _triangles(t).p2
        End If
        ' A p that is not in the triangle falls through and returns p0.
        Return _triangles(t).p0
    End Function

    Private Sub EnforceEdgeSegments(ByVal segments As ISegments, perimeter As Boolean)
        If segments Is Nothing Then Return
        For i As Integer = 0 To segments.SegmentCount() - 1
            EnforceEdgeSegment(segments.Segment(i), perimeter)
        Next
    End Sub

    Private Sub EnforceEdgeSegment(segment As SegmentM, perimeter As Boolean)

        'Translate the points in segment to within some tolerance of center of mesh.
        segment = segment.Translate(_normalizedOffset)

        Dim t As Integer, tp As Integer

        ' The end is snapped to the nearest mesh vertex tp, so the walk can finish by finding
        ' tp in a triangle.
        FindTriangleAndNearestPointIndex(segment.B, t, tp)

        segment.B = _points(tp)

        Dim t0 As Integer, p As Integer
        Dim tAdj As DevelopmentTriangle, e As Integer
        Dim segmTriangle As SegmentM, at0 As Integer, atDest As Integer
        Dim fraction As Double, u As Double, v As Double, w As Double

        ' Walks from the segment start towards its snapped end. Each turn either reaches the
        ' end, steps onto an existing vertex, or splits the crossed edge with a new vertex.
        ' Every edge passed along the way is marked as a constraint.
        Do While True

            'STEP 1: Determine segment start triangle and point.

            FindTriangleAndNearestPointIndex(segment.A, t0, p)

            'NOTE: This one line can fix all of our pucker issues.
            segment.A = _points(p)

            'STEP 2: Locate adjacent triangle pointing towards segment end.

            Do While True
                ' e is the edge opposite p, and at0 and atDest are the neighbours across the
                ' two edges that meet at p. The two cross products below tell which of those
                ' edges the target lies beyond. The loop stops once B lies inside t0's corner
                ' at p.
                tAdj = _triangles(t0)
                If p = tAdj.p0 Then
                    e = 1
                    at0 = tAdj.at0
                    atDest = tAdj.at2
                ElseIf p = tAdj.p1 Then
                    e = 2
                    at0 = tAdj.at1
                    atDest = tAdj.at0
                Else
                    e = 0
                    at0 = tAdj.at2
                    atDest = tAdj.at1
                End If

                segmTriangle = Edge(t0, e)

                If CrossProduct(_points(p), segmTriangle.A, segment.B) < 0 Then
                    t0 = at0
                ElseIf CrossProduct(_points(p), segmTriangle.B, segment.B) > 0 Then
                    t0 = atDest
                Else
                    Exit Do
                End If

            Loop


            'STEP 3: Does segment end point? (Found the point we want.)
            If tAdj.p0 = tp OrElse _
                tAdj.p1 = tp OrElse _
                tAdj.p2 = tp Then

                ' The final step: p and tp share triangle t0, so that edge is marked and the
                ' walk ends.
                SetEdgeType(t0, p, tp, perimeter)
                Return
            End If

            ' v is the fraction along the segment where it crosses the edge opposite p.
            segment.Intersects(segmTriangle, fraction, u, v, w, 0)

            'STEP 4: FRACTION AS A POINT

            Dim pt As PointM = segment.PointAtFraction(v) 'NOTE: v is the segment fraction in rasterizer
            Dim ndx0 As Integer = EdgeFirstPoint(t0, e)
            Dim ndx1 As Integer = EdgeLastPoint(t0, e)

            'CASE 4: Intersection point is already a known point.
            If pt.CloseTo(segmTriangle.A, _tolerance) Then
                'NOTE: segment.A was set in step 1
                SetEdgeType(t0, p, ndx0, perimeter)
                ' The crossing is within tolerance of an edge end, so that vertex becomes the
                ' new start without adding a point.
                p = ndx0
                UpdatePointZM(p, pt)
                segment.A = _points(p)

            ElseIf pt.CloseTo(segmTriangle.B, _tolerance) Then
                'NOTE: segment.A was set in step 1
                SetEdgeType(t0, p, ndx1, perimeter)
                p = ndx1
                UpdatePointZM(p, pt)
                segment.A = _points(p)

            Else
                'CASE 5: Intersection point is inside the triangle edge.

                Dim puckeredPoint As Integer = _points.Count
                ' The crossing falls inside the edge. It gets a new vertex, and the two
                ' triangles sharing the edge are removed and re-filled around it.
                _points.Add(pt)  'Add our new point at the end of our list at ptIdx (n0, n1, n2, ... ) <- if we added a new point, otherwise set pt = the index of the known point.


                'Find triangle adjecent to tEdge.
                'b/c this edge top/bottom needs to changed once we now add our point pt.
                Dim tAdjEdge As Integer = AdjacentTriangle(t0, e)

                'Find all triangles that turn around pt
                'NOTE: Find our "shape" to delete.
                'it is the hole our point is going to be inserted into as a star shape.  tEdge start and sAdjEdge must be the first and last triangle


                Dim thisTriangleIsBreakline As Boolean
                Dim thisTriangleIsPerimeter As Boolean
                If e = 0 Then
                    thisTriangleIsBreakline = tAdj.IsEdge0Breakline
                    thisTriangleIsPerimeter = tAdj.IsEdge0Perimeter
                ElseIf e = 1 Then
                    thisTriangleIsBreakline = tAdj.IsEdge1Breakline
                    thisTriangleIsPerimeter = tAdj.IsEdge1Perimeter
                Else
                    thisTriangleIsBreakline = tAdj.IsEdge2Breakline
                    thisTriangleIsPerimeter = tAdj.IsEdge2Perimeter
                End If

                ' Both triangles go on _deletedTrianglesStack because
                ' MakeInsertionHoleFromDeletedTrianglesAndFill reads the hole only from there.
                _deletedTrianglesStack.Push(t0)
                _deletedTrianglesStack.Push(tAdjEdge)

                _triangles(t0).MarkDeleted()
                _triangles(tAdjEdge).MarkDeleted()

                Dim hole As List(Of InsertionHoleEdge) = MakeInsertionHoleFromDeletedTrianglesAndFill(puckeredPoint) 'Just deleted the t0 and tAdjEdge triangles

                'There are no 'next' triangles inside the hole yet until we connect the hole to p in the step below
                'we connect the new point to the start triangle with an edge that goes through the all of the triangles we are removing.

                'Add edge from p to pt in new triangle.
                If thisTriangleIsBreakline = True OrElse
                    thisTriangleIsPerimeter = True Then
                    ' When the split edge was itself a breakline or perimeter edge, both
                    ' halves from the new point to ndx0 and ndx1 keep that type.
                    For i As Integer = 0 To hole.Count - 1
                        SetEdgeType(hole.Item(i).insideTriangle, puckeredPoint, ndx0, thisTriangleIsPerimeter)
                        SetEdgeType(hole.Item(i).insideTriangle, puckeredPoint, ndx1, thisTriangleIsPerimeter)
                    Next
                End If


                Dim tNewT As Integer = _triangles.Count - 1
                SetEdgeType(tNewT, p, puckeredPoint, perimeter) 'Now all of the triangles are connected to our new point.
                segment.A = pt 'Reset the start of our point to the newly added point.

            End If

        Loop

    End Sub

    ''' <summary>
    ''' Follows the same corner-walk as EnforceEdgeSegment, but deletes triangles instead of
    ''' adding edges. It ends when the current vertex is within tolerance of segment.B.
    ''' </summary>
    Private Sub DeleteTrianglesLeftOfStitchEdge(ByVal segment As SegmentM)

        Dim s As SegmentM
        Dim t As Integer, p As Integer, T_At0 As Integer, T_At1 As Integer, e As Integer

        'Translate the points in segment to within some tolerance of center of mesh.
        segment = segment.Translate(_normalizedOffset)

        FindTriangleAndPointIndexes(segment.A, t, p)

        Do
            Dim T_At As DevelopmentTriangle = _triangles(t)

            If p = T_At.p0 Then
                e = 1
                T_At0 = T_At.at0
                T_At1 = T_At.at2
            ElseIf p = T_At.p1 Then
                e = 2
                T_At0 = T_At.at1
                T_At1 = T_At.at0
            Else
                e = 0
                T_At0 = T_At.at2
                T_At1 = T_At.at1
            End If

            s = Edge(t, e)

            If CrossProduct(_points(p), s.A, segment.B) < 0 Then
                t = T_At0
            ElseIf CrossProduct(_points(p), s.B, segment.B) > 0 Then
                t = T_At1
            Else

                Dim dist_to_s_A As Double
                Dim rp As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined

                dist_to_s_A = segment.DistanceToPoint(s.A, rp)

                Dim dist_to_s_B As Double
                rp = SegmentM.RelativePosition.Undefined

                dist_to_s_B = segment.DistanceToPoint(s.B, rp)

                ' The end of the crossed edge nearer the segment line becomes the next vertex.
                ' The triangles fanned around the chosen side are deleted.
                If dist_to_s_A < dist_to_s_B Then

                    '  |  t  / T_At0
                    '  |  o /
                    '    \/
                    '   / \ t0
                    '  p2  p0
                    '

                    p = EdgeFirstPoint(t, e)
                    e = e012Before(e)

                    Dim t0 As Integer = AdjacentTriangle(t, e)

                    _triangles(t0).MarkDeleted()
                    RotateAroundPoint_DeleteTriangles(t0)

                Else

                    '    |  o t_At1
                    '    | /
                    '    \/
                    ' t /  \
                    '  p0  p1
                    '     |

                    p = EdgeLastPoint(t, e)
                    _triangles(t).MarkDeleted()
                    RotateAroundPoint_DeleteTriangles(t)

                End If

                If _points(p).CloseTo(segment.B, _tolerance) Then Exit Do

            End If
        Loop
    End Sub

    Private Sub DeleteTrianglesLeftOfStitchEdge_DeleteAdjacentTriangles(ByVal t As Integer)

        If _triangles(t).at0 <> -1 AndAlso Not _triangles(_triangles(t).at0).IsAnyEdgePerimOrBreakline() Then _triangles(_triangles(t).at0).MarkDeleted()
        If _triangles(t).at1 <> -1 AndAlso Not _triangles(_triangles(t).at1).IsAnyEdgePerimOrBreakline() Then _triangles(_triangles(t).at1).MarkDeleted()
        If _triangles(t).at2 <> -1 AndAlso Not _triangles(_triangles(t).at2).IsAnyEdgePerimOrBreakline() Then _triangles(_triangles(t).at2).MarkDeleted()

    End Sub

    Private Sub RotateAroundPoint_DeleteTriangles(ByVal tStart As Integer)
        Dim t As DevelopmentTriangle = _triangles(tStart)

        RotateAroundPoint_DeleteTriangles(tStart, t.p0)
        RotateAroundPoint_DeleteTriangles(tStart, t.p1)
        RotateAroundPoint_DeleteTriangles(tStart, t.p2)
    End Sub

    ''' <summary>
    ''' Deletes all triangles which touch point pt starting
    ''' with tStart.
    ''' </summary>
    ''' <param name="tStart"></param>
    ''' <param name="pt"></param>
    ''' <remarks></remarks>
    Private Sub RotateAroundPoint_DeleteTriangles(ByVal tStart As Integer, ByVal pt As Integer)

        Dim triangle As DevelopmentTriangle
        Dim neighbor As DevelopmentTriangle
        Dim t As Integer

        triangle = _triangles(tStart)
        triangle.MarkDeleted()

        Dim boundaryRotateCW As Boolean
        Do
            ' The clockwise pass stops at a hull edge, back at tStart, or at an octagon
            ' triangle.
            t = triangle.GetCWTriangle(pt, boundaryRotateCW)

            'Break if on outside boundary
            If (boundaryRotateCW OrElse t = -1) OrElse t = tStart _
                OrElse IsSuperTriangle(t) Then Exit Do

            neighbor = _triangles(t)
            neighbor.MarkDeleted()
            triangle = neighbor

        Loop

        ' The counter-clockwise pass starts from the triangle where the clockwise pass
        ' stopped, not from tStart.
        Dim boundaryRotateCCW As Boolean
        Do
            t = triangle.GetCCWTriangle(pt, boundaryRotateCCW)

            'Break if on outside boundary
            If (boundaryRotateCCW OrElse t = -1) OrElse t = tStart _
                OrElse IsSuperTriangle(t) Then Exit Do

            neighbor = _triangles(t)
            neighbor.MarkDeleted()
            triangle = neighbor

        Loop
    End Sub

    Private Sub AddOctagonPointsAndTriangles(ByVal extent As Extent)
        'Add eight points, six triangles.

        'NOTE: Translate then resize.  Make octagon outside of translated extents.

        Dim normalizedExtent = extent.Translate(_normalizedOffset)
        Dim deltaXY As Double = normalizedExtent.MaxDeltaXY
        ' Corners are pushed out by 5% of the larger extent side and midsides by 10%. A 100 x
        ' 40 extent gives an offset of 5 at the corners and 10 at the midsides.
        Dim deltaPnt = deltaXY * 0.05

        _points.Add(normalizedExtent.UpperMidside.Translate(0, CDbl(deltaPnt * 2))) '0
        _points.Add(normalizedExtent.UpperRight.Translate(deltaPnt, deltaPnt)) '1
        _points.Add(normalizedExtent.RightMidside.Translate(CDbl(deltaPnt * 2), System.Convert.ToDouble(0))) '2
        _points.Add(normalizedExtent.LowerRight.Translate(deltaPnt, -deltaPnt)) '3
        _points.Add(normalizedExtent.LowerMidside.Translate(0, CDbl(-deltaPnt * 2))) '4
        _points.Add(normalizedExtent.LowerLeft.Translate(-deltaPnt, -deltaPnt)) '5
        _points.Add(normalizedExtent.LeftMidside.Translate(CDbl(-deltaPnt * 2), 0)) '6
        _points.Add(normalizedExtent.UpperLeft.Translate(-deltaPnt, deltaPnt)) '7
        ' The six triangles fan the octagon with triangle indices 0-5 as neighbours and -1 on
        ' the hull. The diagonals used depend on whether the extent is wider or taller.
        If extent.DeltaX > extent.DeltaY Then
            AddTriangle(0, 7, 6, -1, -1, 4)
            AddTriangle(6, 5, 4, -1, -1, 4)
            AddTriangle(4, 3, 2, -1, -1, 5)
            AddTriangle(2, 1, 0, -1, -1, 5)
            AddTriangle(0, 6, 4, 0, 1, 5)
            AddTriangle(0, 4, 2, 4, 2, 3)
        Else
            AddTriangle(0, 7, 6, -1, -1, 4)
            AddTriangle(6, 5, 4, -1, -1, 5)
            AddTriangle(4, 3, 2, -1, -1, 5)
            AddTriangle(2, 1, 0, -1, -1, 4)
            AddTriangle(0, 6, 2, 0, 5, 3)
            AddTriangle(6, 4, 2, 1, 2, 4)
        End If

    End Sub

    Private Sub AddSuperTriangle(ByVal extent As Extent)

        'Translate extent to center of all input points.
        Dim normalizedExtent As Extent = extent.Translate(_normalizedOffset)

        Dim deltaXY As Double = normalizedExtent.MaxDeltaXY
        Dim deltaX As Double = normalizedExtent.MaxX - normalizedExtent.MinX
        Dim deltaY As Double = normalizedExtent.MaxY - normalizedExtent.MinY

        _points.Add(normalizedExtent.LowerRight.Translate(1 * deltaX, -1 * deltaY)) '0
        _points.Add(normalizedExtent.UpperLeft.Translate(0.5 * deltaX, 1.5 * deltaY)) '1
        _points.Add(normalizedExtent.LowerLeft.Translate(-1 * deltaX, -1 * deltaY)) '2
        AddTriangle(0, 1, 2, -1, -1, -1)

    End Sub

    Private Function ComputeMaximalExtent() As Extent
        Dim extent As Extent = Nothing

        ' Count is used as a Boolean here, so an empty perimeter adds nothing to the extent.
        If _perimeter IsNot Nothing AndAlso _perimeter.Count Then
            extent = Utilities.Vector.MaximumExtent(extent, _perimeter)
        End If

        If _breaklines IsNot Nothing Then
            For Each bl In _breaklines

                'Prev released code would simply try to get extent of an empty feature and
                'an exception would be thrown on null reference.  We never got far enough
                'to point where the exception would fire off though.
                If bl IsNot Nothing AndAlso bl.Count Then extent = Utilities.Vector.MaximumExtent(extent, bl)
            Next
        End If

        If _massPoints IsNot Nothing Then
            'Prev released code would simply try to get extent of an empty feature and
            'an exception would be thrown on null reference.
            'was never run though as we haven't gotten far enough up the chain.
            If _massPoints.PointMCount Then extent = Utilities.Vector.MaximumExtent(extent, _massPoints.ComputeExtent)
        End If

        If _stitches IsNot Nothing Then
            For Each stitch In _stitches.Stitches
                extent = Utilities.Vector.MaximumExtent(extent, stitch)
            Next
        End If

        Return extent
    End Function

    ''' <summary>
    ''' Moves the extent's lower-left corner to the origin. A lower-left of (512000, 4200000)
    ''' gives an offset of (-512000, -4200000).
    ''' </summary>
    Private Function ComputeOffset(ByVal extent As Extent) As PointM

        Dim offsetPt = extent.LowerLeft.NegateXY
        offsetPt.Z = 0 'This gets ignored by NegateXY
        offsetPt.M = 0 'This gets ignored by NegateXY

        Return offsetPt

    End Function

    Private Sub InsertMassPoints(ByVal reporter As Utility.Progress.ProgressReporter)
        If _massPoints IsNot Nothing Then DelaunayInsertPoints(_massPoints, True, reporter)
    End Sub

    Private Sub InsertPerimeterPoints()

        If _perimeter Is Nothing Then Return
        ' Vertices go in first. Densify points are added only when a maximum edge length is
        ' set.
        DelaunayInsertPoints(_perimeter, True, Nothing)
        If Double.IsNaN(_maxEdgeLen) Then Return

        For i As Integer = 0 To _perimeter.SegmentCount() - 1
            Dim ptMs As PointMs = _perimeter.Segment(i).AddDensifyPoints(_maxEdgeLen)
            If ptMs.Count Then
                DelaunayInsertPoints(ptMs, True, Nothing)
            End If
        Next
    End Sub

    Private Sub InsertBreaklinePoints()
        If _breaklines Is Nothing Then Return
        For Each bl In _breaklines
            'Limit breakline edge length to EdgeLen if EdgeLen is defined.
            DelaunayInsertPoints(bl, True, Nothing)
            ' With no maximum edge length, only the breakline vertices are inserted.
            If Double.IsNaN(_maxEdgeLen) Then Continue For    'avoids adding points where triangle size is infinite.

            Dim ptMs As PointMs
            For i As Integer = 0 To bl.SegmentCount() - 1
                ptMs = bl.Segment(i).AddDensifyPoints(_maxEdgeLen)
                If ptMs.Count Then DelaunayInsertPoints(ptMs, True, Nothing)
            Next
        Next
    End Sub

    Private Sub InsertStitchSegments(ByVal reporter As Utility.Progress.ProgressReporter)
        If _stitches Is Nothing Then Return

        'First, insert all stitchPoints.
        Dim counter As Integer = 0
        ' All stitch endpoints are inserted before any edge is enforced, so each edge walk
        ' sees every endpoint already in the mesh.
        For Each stitch In _stitches.Stitches()
            DelaunayInsertPoint(stitch.A, True)
            DelaunayInsertPoint(stitch.B, True)

            'We shouldn't call this that often.  Instead we only want it to call
            'after a number of stitches or after 15 seconds.  15 seconds would
            'definitly need a timer in here.
            If counter Mod 100 = 0 Then
                ' The first loop reports 0-50 and the second 50-100. With 400 stitches,
                ' counter 100 reports 12.5 in the first loop and 62.6 in the second.
                reporter.ReportProgress(50 * (counter / _stitches.Count))
                If reporter.CancelRequested Then Return
            End If
            counter += 1
        Next

        'Next, create triangle edges.
        counter = 0
        For Each stitch In _stitches.Stitches()
            EnforceEdgeSegment(stitch, False)

            If counter Mod 100 = 0 Then
                reporter.ReportProgress(50 + 50 * ((counter + 1) / _stitches.Count))
                If reporter.CancelRequested Then Return
            End If

            counter += 1
        Next

    End Sub

    Private Sub EnforceInternalMaxEdgeLengthConstraint()
        'NOTE: Enforce the maximum triangle edge length here.  If we have a surface mesh
        'with square cells of the appropriate length, we should be able to add an extent
        'parameter to this call and use the maximum of the INPUT to the RAS Mapper voronoi
        'process (cell spacing) as an EdgeLen in DelaunyInsertPoint.
        'most extreme example is a square in vs an external boundary.

        If Double.IsNaN(_maxEdgeLen) Then Return

        'We only want to enforce these constraint on triangles which do not touch the boundary.

        Dim split As Boolean
        Dim mid As PointM

        ' Passes repeat until a full pass splits nothing. The triangle count is read once per
        ' pass, so triangles added mid-pass are checked in the next pass.
        Do
            split = False
            'limit edge length to maxEdgeLen.
            For t As Integer = 0 To _triangles.Count - 1
                For e As Integer = 0 To 2
                    ' Edges touching octagon points are skipped, so hull triangles are never
                    ' split.
                    If IsSuperPoint(EdgeFirstPoint(t, e)) Then Continue For
                    If IsSuperPoint(EdgeLastPoint(t, e)) Then Continue For

                    Dim ts = Edge(t, e)
                    ' Splits at the midpoint. A 25 m edge with a 10 m limit becomes two 12.5 m
                    ' edges, and the next pass splits those again into 6.25 m edges.
                    If ts.Length > _maxEdgeLen Then
                        'Insert midpoint of s into _points.
                        mid = ts.MidPointXY()
                        ' A midpoint within tolerance of an existing point stops this
                        ' triangle's edges for the pass without setting split, so that edge is
                        ' never split again and cannot loop forever.
                        If DelaunayInsertPoint(mid, False) = False Then
                            Exit For
                        End If
                        split = True
                    End If
                Next
            Next
        Loop While split
    End Sub

    Private Sub EnforceBreakLineEdges()
        'Enforce edges from break lines.
        If _breaklines IsNot Nothing Then
            For Each bl In _breaklines
                EnforceEdgeSegments(bl, False)
            Next
        End If

    End Sub

    Private Sub EnforcePerimeterEdges()
        If _perimeter IsNot Nothing Then
            EnforceEdgeSegments(_perimeter, True)
        End If

    End Sub

    Private Sub MarkBadTrianglesAsDeleted()
        ' A missing perimeter or a single-part one uses the one-way flood. More parts need the
        ' alternating flood so inner rings become holes.
        If _perimeter Is Nothing OrElse _perimeter.PartsCount = 1 Then
            MarkBadTrianglesAsDeleted_SinglePart()
        Else
            MarkBadTrianglesAsDeleted_MultiPart()
        End If
    End Sub

    Private Sub Case123()


    End Sub

    ''' <summary>
    ''' Mark each triangle with a super point as a deleted triangle.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MarkBadTrianglesAsDeleted_SinglePart()

        Dim i As Integer
        Dim triangle As DevelopmentTriangle
        Dim stackDeletedTriangles As New Stack(Of Integer)

        'Mark each triangle with a super point as a deleted triangle
        'or any invlaid triangle now at the surface mesh location
        For i = 0 To _triangles.Count - 1
            triangle = _triangles(i)
            If IsSuperPoint(triangle.p0) OrElse
                IsSuperPoint(triangle.p1) OrElse
                IsSuperPoint(triangle.p2) Then
                triangle.MarkDeleted()
                stackDeletedTriangles.Push(i)
            End If
        Next

        Dim t As Integer
        ' With three or fewer perimeter points, only triangles touching the octagon are
        ' removed.
        If _perimeter IsNot Nothing AndAlso _perimeter.Count > 3 Then
            'Iterate bad triangles (super point triangles or deleted via known mesh location), one at a time.

            Do While stackDeletedTriangles.Count
                t = stackDeletedTriangles.Pop()
                triangle = _triangles(t)
                triangle.MarkDeleted()

                'Push neighboring triangles that are not already marked as bad and do not have an edge
                'that is on the perimeter to stackDeletedTriangles.

                If triangle.at0 <> -1 AndAlso Not _triangles(triangle.at0).IsDeleted AndAlso Not triangle.IsEdge0Perimeter Then
                    ' The flood spreads outward from the hull and stops only at perimeter
                    ' edges. Breaklines do not stop it.
                    stackDeletedTriangles.Push(triangle.at0)
                End If

                If triangle.at1 <> -1 AndAlso Not _triangles(triangle.at1).IsDeleted AndAlso Not triangle.IsEdge1Perimeter Then
                    stackDeletedTriangles.Push(triangle.at1)
                End If

                If triangle.at2 <> -1 AndAlso Not _triangles(triangle.at2).IsDeleted AndAlso Not triangle.IsEdge2Perimeter Then
                    stackDeletedTriangles.Push(triangle.at2)
                End If
            Loop
        End If

        If _stitches IsNot Nothing Then

            Dim maxStitchRadius As Double = 0.0
            For Each stitch In _stitches.Stitches()
                If maxStitchRadius < stitch.A.M Then maxStitchRadius = stitch.A.M
            Next

            ' Any triangle with an edge whose X or Y span exceeds twice the largest stitch A.M
            ' is removed. A largest M of 5 gives a limit of 10.0005.
            Dim defaultBufferingFactor As Double = 2.0001
            Dim radius As Double = maxStitchRadius * defaultBufferingFactor

            For i = 0 To _triangles.Count - 1
                triangle = _triangles(i)

                If triangle.IsDeleted() Then Continue For

                Dim p0 As PointM = _points(triangle.p0)
                Dim p1 As PointM = _points(triangle.p1)
                Dim p2 As PointM = _points(triangle.p2)

                If Math.Abs(p0.X - p1.X) > radius OrElse Math.Abs(p0.Y - p1.Y) > radius Then
                    triangle.MarkDeleted()
                ElseIf Math.Abs(p1.X - p2.X) > radius OrElse Math.Abs(p1.Y - p2.Y) > radius Then
                    triangle.MarkDeleted()
                ElseIf Math.Abs(p2.X - p0.X) > radius OrElse Math.Abs(p2.Y - p0.Y) > radius Then
                    triangle.MarkDeleted()
                End If
            Next

            'for each stitch, delete triangles left of edge.
            For Each stitch In _stitches.Stitches()
                ' Runs after the span filter, so only triangles that survived it are walked.
                DeleteTrianglesLeftOfStitchEdge(stitch)
            Next

        End If

    End Sub

    Private Sub MarkBadTrianglesAsDeleted_MultiPart()
        'Mark each triangle with a super point as a deleted triangle.
        'And mark neighbor triangles as deleted until you hit edges on the perimeter.
        'This allows inner point holes per the polygon perimeter.

        Dim i As Integer
        Dim triangle As DevelopmentTriangle
        Dim stackDeletedTriangles As New Stack(Of Integer)
        ' Sized to the triangle count at this point. No triangles are added between here and
        ' the flood below.
        Dim triangleIsMarkedForDelete As New BitArray(_triangles.Count)

        'Add perimeter triangles to stack
        For i = 0 To _triangles.Count - 1
            triangle = _triangles(i)
            If IsSuperPoint(triangle.p0) OrElse
                IsSuperPoint(triangle.p1) OrElse
                IsSuperPoint(triangle.p2) Then
                triangleIsMarkedForDelete(i) = True
                stackDeletedTriangles.Push(i)
                triangle.MarkDeleted()
            End If
        Next

        Dim t As Integer
        If _perimeter IsNot Nothing AndAlso _perimeter.Count > 3 Then

            'Define helper method to add neighbors onto stack if not already marked as bad.
            Dim addNeighborIfNotBad = _
                Sub(triIdx As Integer, atIdx As Integer, crossesPerim As Boolean _
                )
                    ' Each triangle is pushed and decided only once, through the first
                    ' neighbour that reaches it. The BitArray tracks visits separately from
                    ' IsDeleted so the flood can keep passing through kept triangles.
                    If atIdx = -1 Then Exit Sub
                    If triangleIsMarkedForDelete(atIdx) Then Exit Sub
                    stackDeletedTriangles.Push(atIdx)
                    triangleIsMarkedForDelete(atIdx) = True
                    Dim baseTriangle = _triangles(triIdx)
                    Dim neighbor = _triangles(atIdx)

                    'Cross the perimeter into good territory.  Mark "bad" as deleted.
                    If crossesPerim Then
                        ' The deleted state flips each time the flood crosses a perimeter
                        ' edge. From a deleted triangle, the neighbour across the perimeter is
                        ' kept; from a kept triangle, it is deleted. The flood starts from the
                        ' octagon triangles outside, so the state alternates outside, inside,
                        ' hole, island, and inner rings of a multi-part perimeter become
                        ' holes.
                        If baseTriangle.IsDeleted Then Exit Sub
                        neighbor.MarkDeleted()
                        Exit Sub
                    End If

                    'Cross a breakline into bad territory.  Mark neighbor as deleted.
                    If baseTriangle.IsDeleted Then
                        ' Across a breakline or an ordinary edge, the neighbour takes the
                        ' deleted state of the triangle it was reached from.
                        neighbor.MarkDeleted()
                    End If

                End Sub

            'Iterate bad triangles (super point triangles or deleted via known mesh location), one at a time.

            Do While stackDeletedTriangles.Count
                t = stackDeletedTriangles.Pop()
                triangle = _triangles(t)
                addNeighborIfNotBad(t, triangle.at0, triangle.IsEdge0Perimeter)
                addNeighborIfNotBad(t, triangle.at1, triangle.IsEdge1Perimeter)
                addNeighborIfNotBad(t, triangle.at2, triangle.IsEdge2Perimeter)
            Loop
        End If

        If _stitches IsNot Nothing Then
            'Mark triangles

            Dim maxStitchRadius As Double = 0.0
            For Each stitch In _stitches.Stitches()
                If maxStitchRadius < stitch.A.M Then maxStitchRadius = stitch.A.M
            Next

            Dim defaultBufferingFactor As Double = 2.0001
            Dim radius As Double = maxStitchRadius * defaultBufferingFactor

            For i = 0 To _triangles.Count - 1
                triangle = _triangles(i)

                If triangle.IsDeleted() Then Continue For

                Dim p0 As PointM = _points(triangle.p0)
                Dim p1 As PointM = _points(triangle.p1)
                Dim p2 As PointM = _points(triangle.p2)

                If Math.Abs(p0.X - p1.X) > radius OrElse Math.Abs(p0.Y - p1.Y) > radius Then
                    triangle.MarkDeleted()
                ElseIf Math.Abs(p1.X - p2.X) > radius OrElse Math.Abs(p1.Y - p2.Y) > radius Then
                    triangle.MarkDeleted()
                ElseIf Math.Abs(p2.X - p0.X) > radius OrElse Math.Abs(p2.Y - p0.Y) > radius Then
                    triangle.MarkDeleted()
                End If
            Next

            'for each stitch, delete triangles left of edge.
            For Each stitch In _stitches.Stitches()
                DeleteTrianglesLeftOfStitchEdge(stitch)
            Next

        End If


    End Sub

    Public Sub WriteInputDataToImmediateWindow()
        ' After ComputeTIN returns, only the perimeter is still held; breaklines and stitches
        ' have been cleared by ResetGlobalVars.
        If _perimeter IsNot Nothing Then
            Dim p0 As New PointMs
            _perimeter.CopyTo(p0)
            p0.WriteToImmediateWindowAsPointMsCode("perimeter")
        End If

        If _breaklines IsNot Nothing Then
            For Each bl In _breaklines
                Dim p1 As New PointMs
                bl.CopyTo(p1)
                p1.WriteToImmediateWindowAsPointMsCode("breakline")
            Next
        End If

        If _stitches IsNot Nothing Then
            For Each stitch In _stitches.Stitches()
                stitch.ToImmediateWindow()
            Next
        End If

    End Sub

End Class
