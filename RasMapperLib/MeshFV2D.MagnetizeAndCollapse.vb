Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports RasMapperLib.Utilities
Imports RasMapperLib.Mesh
Imports Geospatial

Partial Public Class MeshFV2D
    Inherits Feature

#Region " Magnetize Facepoints and ensure non-colinear "

    ''' <summary>
    ''' Moves interior facepoints onto the nearest breakline segment within a radius set by their
    ''' own face lengths. Returns a map from each moved facepoint index to the (part, segment) of
    ''' its breakline. A move is kept only if all surrounding cells stay convex enough; otherwise,
    ''' with EnableTestMagnetizationChanges on, the shortest face may be collapsed onto the snap
    ''' point.
    ''' </summary>
    Private Function MagnetizeFacepointsEnsureNonColinear(lines As Polyline, ByRef collapsedFaceCount As Integer, Optional magneticRadiusFactor As Single = 0.5, Optional useBackoffMethod As Boolean = False, Optional ByRef intersectionMagnetization As Dictionary(Of Integer, Tuple(Of Integer, Integer)) = Nothing) As Dictionary(Of Integer, Tuple(Of Integer, Integer))
        '' Magnetize facepoints to breaklines. A facepoint only moves if the move doesn't break geometry
        ''   Assume that all the necessary logic involving not moving facepoints near breakline junctions has already been taken
        ''   Assume that we've already made sure that faces won't collapse on one another after the move
        Dim magnetizedFpsToLineIndex As New Dictionary(Of Integer, Tuple(Of Integer, Integer))
        ' Always replaced with a new dictionary, so entries passed in by the caller are discarded.
        intersectionMagnetization = New Dictionary(Of Integer, Tuple(Of Integer, Integer)) ' This little dict holds the index of the intersection for a magnetized FP. This intersection can be used as a breakline for the newly magnetized Facepoint
        '' Create the spatial index
        Dim spIndex As New SpatialIndex(Of Tuple(Of Integer, Integer))(_perimeter, 4096)
        For partIndex As Integer = 0 To lines.PartsCount - 1
            For segmentIndex As Integer = 0 To lines.PartSegmentCount(partIndex) - 1
                Dim seg As SegmentM = lines.PartSegment(partIndex, segmentIndex)
                spIndex.Add(seg, New Tuple(Of Integer, Integer)(partIndex, segmentIndex))
            Next
        Next

        Dim secondResults As Generic.List(Of PointIntersect) = Nothing, secondSI As SpatialIndex(Of PointIntersect) = Nothing
        '' If we want to try to grab second breaklines who are involved in an intersection. We use a spatial index of the
        '' point intersections of the geometry
        If RASD2FlowArea.EnableTestMagnetizationChanges Then

            '' Hang on to a spatial index of the intersecting points, and all of the intesecting PointIntersect objects in a list
            secondResults = lines.GetAllSelfIntersections()
            secondSI = New SpatialIndex(Of PointIntersect)(_perimeter, 4096)
            For secondResultsIdx As Integer = 0 To secondResults.Count - 1
                Dim pi As PointIntersect = secondResults(secondResultsIdx)
                secondSI.AddInBounds(pi.Point, pi)
            Next
        End If


        ''' Now cycle through all facepoints
        collapsedFaceCount = 0

        '' Cycling through every facepoint is super expensive. Big optimization. Use the average face length (half of it) as the magnet search radius.
        '' Find all breaklines that are less than this value. Move FP to breakline without invalidating faces, else move FP to breakline WITH a face collapse
        For i As Integer = 0 To Me.FacePoints.Count - 1
            '' If this is a null facepoint due to being a merge point, move on
            If Me.FacePoints(i).IsNull() Then
                ' Null facepoints are slots emptied by earlier collapses; they are kept until
                ' SqueezeNullFFP.
                Continue For
            End If
            '' Return if this facepoint is a perimeter facepoint
            If FacePointIsPerimeter(i) Then
                Continue For
            End If
            '' If this facepoint has already been moved, move on
            If magnetizedFpsToLineIndex.ContainsKey(i) Then
                ' Entries can exist ahead of the loop because a collapse registers the surviving
                ' index, which may be higher than i. Such facepoints are not moved again.
                Continue For
            End If
            Dim minLenFace As Single = 0F
            Dim shortestFaceIdx As Integer = MinLenFaceIdx(i, minLenFace)
            Dim minavglen As Single = AverageFaceLen(i)
            ' The radius is the shorter of the shortest face and half the average face length,
            ' then scaled. A shortest face of 10 and an average of 30 give min(10, 15) = 10, which
            ' the default factor of 0.5 makes 5.
            Dim minRad As Single = CSng(Math.Min(minLenFace, minavglen * 0.5))

            minRad *= magneticRadiusFactor

            '' Stage one. First look for breaklines
            Dim FP As FacePoint = Me.FacePoints(i)
            ' The search box only narrows the candidates; the exact distance check against minRad
            ' follows the loop.
            Dim searchEx As New Extent(New PointM(FP.Point), minRad * 2, minRad * 2)
            Dim geoElems As List(Of Tuple(Of Integer, Integer)) = spIndex.GetElements(searchEx, True)
            If geoElems.Count = 0 Then
                '' No geometry whatsoever, move along
                Continue For
            End If
            Dim smallestDist As Double = Double.MaxValue
            Dim finalMagnetPt As PointM = Nothing
            Dim finalGeoIndex As Tuple(Of Integer, Integer) = Nothing

            For Each ind As Tuple(Of Integer, Integer) In geoElems
                Dim seg As SegmentM = lines.PartSegment(ind.Item1, ind.Item2)
                Dim rel As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
                Dim dist As Single = CSng(seg.DistanceToPoint(FP.Point.X, FP.Point.Y, rel))
                If dist < smallestDist Then
                    Dim magnetPt As PointM = New PointM(FP.Point)
                    Dim fraction As Double = 0
                    ' The snap target is the nearest point on the closest segment, which need not
                    ' be a segment vertex.
                    finalMagnetPt = seg.NearestPoint(magnetPt, fraction)
                    smallestDist = dist
                    finalGeoIndex = ind
                End If
            Next

            ' A facepoint whose nearest breakline lies beyond minRad is left where it is.
            If smallestDist > minRad Then
                '' See if there is an intersection within this minRad length of the face
                Continue For
            End If

            Dim secondGeoIndex As Tuple(Of Integer, Integer) = Nothing
            '' Test whether a two-breakline intersection can be used as a magnetization target
            If RASD2FlowArea.EnableTestMagnetizationChanges Then
                '' See if there is a second breakline in the vicinity of FP. Only move facepoint to second
                '' breakline corner if the two breaklines form a corner
                '' Intersection points should never be more than a few feet apart.

                '' Search for the nearest second breakline point
                Dim bestSecDist As Double = Double.MaxValue
                Dim bestFirstGeoInd As Tuple(Of Integer, Integer) = Nothing
                Dim bestSecGeoInd As Tuple(Of Integer, Integer) = Nothing
                Dim bestInt As PointM = Nothing
                Dim secondIntersections As Generic.List(Of PointIntersect) = secondSI.GetElements(searchEx, True)

                For Each secondInter As PointIntersect In secondIntersections
                    '' Test whether this intersection touches the breakline extended from 'finalGeoIndex'
                    Dim aSegmentCoreIndex = 0
                    Dim aSegmentPortionIndex = 0
                    Dim bSegmentCoreIndex = 0
                    Dim bSegmentPortionIndex = 0

                    lines.GetPartialSegmentIndex(secondInter.ASegmentIndex, aSegmentCoreIndex, aSegmentPortionIndex)
                    lines.GetPartialSegmentIndex(secondInter.BSegmentIndex, bSegmentCoreIndex, bSegmentPortionIndex)

                    ' An intersection qualifies when either of its segments maps to the same part
                    ' index as the nearest segment.
                    If aSegmentCoreIndex = finalGeoIndex.Item1 OrElse bSegmentCoreIndex = finalGeoIndex.Item1 Then
                        '' This intersection involves the found minimum breakline intersection
                        Dim dist As Double = secondInter.Point.DistanceTo(finalMagnetPt)
                        ' Distance is measured from the snap point, not from the facepoint.
                        If dist < bestSecDist Then
                            bestSecDist = dist
                            bestFirstGeoInd = New Tuple(Of Integer, Integer)(aSegmentCoreIndex, aSegmentPortionIndex)
                            bestSecGeoInd = New Tuple(Of Integer, Integer)(bSegmentCoreIndex, bSegmentPortionIndex)
                            bestInt = secondInter.Point

                        End If
                    End If
                Next

                ' The intersection replaces the snap point only if it lies within minRad of it.
                If bestSecDist < minRad Then
                    '' We found a second intersection value. Let's see if this point is within minRad
                    Trace.WriteLine(String.Format("Found Second Geo Line within minRad for Facepoint {0}", i))
                    finalMagnetPt = bestInt
                    smallestDist = bestSecDist
                    finalGeoIndex = bestFirstGeoInd
                    secondGeoIndex = bestSecGeoInd
                End If
            End If

            '' Found a match within the minimum face length times the magneticRadiusFactor
            '' Move the facepoint. If this move is violating cell geometry or is collapsing cells, abort
            Dim newPoint As New Point2Double(finalMagnetPt)
            If useBackoffMethod Then
                ''' Alternative method of moving, try to resolve "colinearity" errors by moving the fp a prescribed fraction toward
                ''' its original position (the one it was moved from) until there is a mostly-convex result
                '''   Start searching in 'increments' of 0.1 away from the original position
                ''' First, create a base SegmentM
                Dim prevPt As Point2Double = FP.Point
                Dim baseSeg As New SegmentM(newPoint, prevPt)

                ' Fraction 0 is the snap point. Each step tries a point 0.1 further back toward
                ' the original position, and the first one that passes is taken.
                For fraction As Single = 0 To 0.9F Step 0.1F
                    Dim raisePt As New Point2Double(baseSeg.PointAtFraction(fraction))
                    If ValidateFacepointMove(i, raisePt) Then
                        '' We can raise the facepoint to this point, set the facepoint object to the new point and continue
                        FP.Point = raisePt
                        ' The modified copy is stored back into the list.
                        Me.FacePoints(i) = FP
                        '' Only add to the magnets list if the fraction is 0! This is the only condition that we can guarantee
                        '' is the best move possible
                        If fraction = 0 Then
                            ' Only a full snap is recorded; a partly moved facepoint is moved but
                            ' left out of the returned map.
                            magnetizedFpsToLineIndex.Add(i, New Tuple(Of Integer, Integer)(finalGeoIndex.Item1, finalGeoIndex.Item2))
                        End If
                        Exit For
                    End If
                Next
            Else
                If ValidateFacepointMove(i, newPoint) Then
                    '' Move was able to be snapped to the point. Return now
                    FP.Point = newPoint
                    Me.FacePoints(i) = FP
                    '' Add this facepoint as being magnetized
                    magnetizedFpsToLineIndex.Add(i, New Tuple(Of Integer, Integer)(finalGeoIndex.Item1, finalGeoIndex.Item2))

                    '' Add second breakline magnetization
                    If Not secondGeoIndex Is Nothing Then
                        intersectionMagnetization.Add(i, New Tuple(Of Integer, Integer)(secondGeoIndex.Item1, secondGeoIndex.Item2))
                    End If

                ElseIf RASD2FlowArea.EnableTestMagnetizationChanges AndAlso ValidateFacepointMoveWithFaceCollapse(i, newPoint, shortestFaceIdx) Then
                    '' Move is a face collapse with all self consistency checks passed
                    FP.Point = newPoint
                    Me.FacePoints(i) = FP
                    '' Collapse the face. Tricky thing is that we also need to go to the opposite facepoint
                    Dim newFPIdx As Integer = 0
                    ' The surviving facepoint is placed at the snap point and may sit at the other
                    ' end's index, so the maps below are keyed by newFPIdx, not i.
                    Me.CollapseFace(shortestFaceIdx, newPoint, newFPIdx)
                    collapsedFaceCount += 1

                    Trace.WriteLine(String.Format("Facepoint {0} collapse to breakline. new fp idx {1}", i, newFPIdx))

                    ' Item assignment is used instead of Add, so an existing entry for the
                    ' surviving index is overwritten rather than throwing.
                    magnetizedFpsToLineIndex.Item(newFPIdx) = New Tuple(Of Integer, Integer)(finalGeoIndex.Item1, finalGeoIndex.Item2)

                    '' Add second breakline magnetization
                    If Not secondGeoIndex Is Nothing Then
                        intersectionMagnetization.Item(newFPIdx) = New Tuple(Of Integer, Integer)(secondGeoIndex.Item1, secondGeoIndex.Item2)
                    End If

                End If
            End If
        Next

        Return magnetizedFpsToLineIndex
    End Function

    ''' <summary>
    ''' Tests whether a Facepoint move to 'candidateNewPt' does not violate one of the FV rules by breaking cell convex-ness
    ''' </summary>
    ''' <param name="fpIdx"></param>
    ''' <param name="candidateNewPt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateFacepointMove(fpIdx As Integer, candidateNewPt As Point2Double) As Boolean
        ' Every cell touching the facepoint is rebuilt with the candidate point in place of the
        ' old one. A single cell failing the convexity test rejects the move, and nothing is
        ' changed here.
        Dim cellList As Generic.List(Of Integer) = GetCellsAroundFacepoint(fpIdx)

        For Each cellIdx As Integer In cellList
            Dim curCell As Cell = _cells(cellIdx)
            '' Get the current cell points
            Dim cellPts As New Generic.List(Of Point2Double)
            ' Each face contributes the facepoint GetFPNext returns for this cell, giving one
            ' vertex per face in face-list order.
            For Each perFP As Integer In (From fi As Integer In curCell.Faces Select Me.Faces(fi).GetFPNext(cellIdx))
                '' Is this the facepoint that is moving?
                If perFP = fpIdx Then
                    cellPts.Add(candidateNewPt)
                Else
                    cellPts.Add(Me.FacePoints(perFP).Point)
                End If
            Next
            '' Does the current cell with moving facepoint stay convex?
            If Not ArePointsConvexEnough(cellPts) Then
                '' This is not strictly convex. Abort movement
                Return False
            Else
                '' This cell is strictly convex. Test the next one
                Continue For
            End If
        Next
        '' If we got here, this move is valid with respect to collapsing cells
        Return True
    End Function

    ''' <summary>
    ''' Validity test for move and face collapse movement. Facepoint is moved to breakline and then a Face is collapsed towards 
    ''' the moved FP. 
    ''' Validity
    '''   1) An adjacent cell is not made non-convex after face collapse 
    '''   2) Original input FP side of the Face is not a breakline
    '''   3) Collapse length of face is less that the FaceCollapseBreakline ratio
    ''' </summary>
    ''' <param name="fpMoveIdx"></param>
    ''' <param name="candidateNewPt"></param>
    ''' <param name="collapseFaceIdx"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateFacepointMoveWithFaceCollapse(fpMoveIdx As Integer, candidateNewPt As Point2Double, collapseFaceIdx As Integer) As Boolean
        '' Facepoint move is equivalent to the facepoint move and cell convexness test
        '' In addition, we must do the cell collapsing move, which requires the opposite facepoint of the collapsing face to 
        '' also be moved
        '' Get the opposite facepoint that we are also moving
        Dim fpA As FacePoint = Me.FacePoints(fpMoveIdx)
        Dim collapseFace As Face = Me.Faces(collapseFaceIdx)
        Dim fpB As Integer = collapseFace.OtherFacepoint(fpMoveIdx)
        Dim fpBObj As FacePoint = Me.FacePoints(fpB)

        '' Get all the cells around the facepoint we are moving. Also get all of the cells around the value we are collapsing toward
        '' (fpB). All of these cells must remain convex around the move or we are declaring this a bad move
        Dim cellsAroundA As Generic.List(Of Integer) = GetCellsAroundFacepoint(fpMoveIdx)
        Dim cellsAroundB As Generic.List(Of Integer) = GetCellsAroundFacepoint(fpB)
        ' Distinct keeps a cell shared by both points from being tested twice.
        cellsAroundA.AddRange(cellsAroundB) '' FPs share aface, so these lists will overlap
        cellsAroundA = cellsAroundA.Distinct.ToList

        For Each cellIdx As Integer In cellsAroundA
            '' Annoyingly, conditions can happen where our cellIdx is -1. THis actually marks an invalid move that we simply 
            '' need to catch at this point 
            If cellIdx = -1 Then
                ' A -1 from GetCellsAroundFacepoint rejects the move outright.
                Return False
            End If
            Dim curCell As Cell = _cells(cellIdx)
            '' Get the current cell points
            Dim cellPts As New Generic.List(Of Point2Double)
            For Each faceIdx As Integer In curCell.Faces
                ' Skipping the collapsing face and mapping both of its ends to the candidate point
                ' builds each cell as it would look after the collapse. The two cells sharing the
                ' face lose one vertex, so a triangle on either side drops to two points and
                ' always fails.
                If faceIdx <> collapseFaceIdx Then
                    Dim perFP As Integer = Me.Faces(faceIdx).GetFPNext(cellIdx)
                    '' Is this one of the two facepoints of the collapsing face?
                    If perFP = fpMoveIdx OrElse perFP = fpB Then
                        cellPts.Add(candidateNewPt)
                    Else
                        cellPts.Add(Me.FacePoints(perFP).Point)
                    End If
                End If
            Next
            '' Does the current cell with moving facepoint stay convex?
            If Not Me.ArePointsConvexEnough(cellPts) Then
                '' This is not strictly convex. Abort movement
                Return False
            Else
                '' This cell is strictly convex. Test the next one
                Continue For
            End If
        Next

        '' If we make it this far, another sanity test we should perform is the a cell-distance to candidate new FP distance test.
        '' Get the distance between the two cells that share this face.
        Dim cellAIdx As Integer = collapseFace.cellA
        Dim cellBIdx As Integer = collapseFace.cellB
        ' A face with only one real cell is never collapsed onto a breakline.
        If cellAIdx = -1 OrElse cellBIdx = -1 Then
            Return False
        End If

        Dim cellAPtx As Point2Double = Me._cells(cellAIdx).Point
        Dim cellBPtx As Point2Double = Me._cells(cellBIdx).Point
        Dim cellDist As Double = cellAPtx.DistanceTo(cellBPtx)
        ' The face must be shorter than the cell-centre distance times FaceCollapseBreaklineRatio.
        ' With centres 20 apart and a ratio of 0.1, the face must be under 2.
        If Me.FaceSimpleLength(collapseFaceIdx) < cellDist * RASD2FlowArea.FaceCollapseBreaklineRatio Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function ArePointsStrictlyConvex(pts As Generic.List(Of Point2Double)) As Boolean
        ' Unlike ArePointsConvexEnough, fewer than three points throws instead of returning False.
        If pts Is Nothing OrElse pts.Count <= 2 Then Throw New ArgumentException("This isn't a polygon")
        Dim TripIsConvex As Func(Of Point2Double, Point2Double, Point2Double, Boolean) = Function(pt1 As Point2Double, pt2 As Point2Double, pt3 As Point2Double) _
                                                                                             As Boolean
                                                                                             If CSng(Vector.CrossProduct(pt1, pt2, pt3)) <= 0.0001F Then
                                                                                                 Return True
                                                                                             Else
                                                                                                 Return False
                                                                                             End If
                                                                                         End Function

        For i As Integer = 0 To pts.Count - 3
            If TripIsConvex(pts(i), pts(i + 1), pts(i + 2)) Then
                Return False
            End If
        Next
        Dim ptCount As Integer = pts.Count
        If TripIsConvex(pts(ptCount - 2), pts(ptCount - 1), pts(0)) Then
            Return False
        ElseIf TripIsConvex(pts(ptCount - 1), pts(0), pts(1)) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function ArePointsConvexEnough(pts As Generic.List(Of Point2Double)) As Boolean
        ' Two or fewer points count as not convex. This covers a cell left with two vertices after
        ' a collapse.
        If pts Is Nothing OrElse pts.Count <= 2 Then Return False
        '' Basically, we are testing the cross product of vectors leading to the test points from the previous point,
        '' and making sure that this cross product is positive and the angle is less than 170 degrees
        Dim TripIsConvex As Func(Of Point2Double, Point2Double, Point2Double, Boolean) = Function(pt1 As Point2Double, pt2 As Point2Double, pt3 As Point2Double) _
                                                                                             As Boolean
                                                                                             If CSng(Vector.CrossProduct(pt1, pt2, pt3)) <= 1.0E-8F Then '' Ensures that these points aren't "parallel"
                                                                                                 Return True
                                                                                             ElseIf CSng(Vector.AngleBetween(pt2, pt3, pt1)) >= 2.9670596F Then '' Ensures that these points aren't "a reach"
                                                                                                 Return True
                                                                                             Else
                                                                                                 Return False
                                                                                             End If
                                                                                         End Function

        For i As Integer = 0 To pts.Count - 3
            If TripIsConvex(pts(i), pts(i + 1), pts(i + 2)) Then
                Return False
            End If
        Next
        ' The loop tests the corners at points 1 to n-2; these two calls add the wrap-around
        ' corners at n-1 and 0. For four points they are (2,3,0) and (3,0,1).
        Dim ptCount As Integer = pts.Count
        If TripIsConvex(pts(ptCount - 2), pts(ptCount - 1), pts(0)) Then
            Return False
        ElseIf TripIsConvex(pts(ptCount - 1), pts(0), pts(1)) Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region " Collapse all faces less than a given length"


    ''' <summary>
    ''' Checks all faces and gets those satifsfying the min face length collapse criteria.
    ''' </summary>
    ''' <param name="needsAnotherPass"></param>
    ''' <param name="heuristicFactor">heuristic safety factor to be applied to the collapse length. This is used for after facepoint move</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAllCollapsibleFaces(ByRef needsAnotherPass As Boolean, Optional heuristicFactor As Single = 1) As Generic.List(Of Integer)
        Dim faceIndexesToCollapse As New Generic.List(Of Integer)
        needsAnotherPass = False
        For i As Integer = 0 To Me.Faces.Count - 1
            ' Perimeter faces are skipped before both of their cells are looked up.
            If FaceIsPerimeter(i) Then Continue For
            Dim inFace As Face = Me.Faces(i)
            Dim fpA As FacePoint = Me.FacePoints(inFace.fpA), fpB As FacePoint = Me.FacePoints(inFace.fpB)
            Dim cellA As Cell = Me._cells(inFace.cellA), cellB As Cell = Me._cells(inFace.cellB)
            Dim faceLen As Single = CSng(fpA.Point.DistanceTo(fpB.Point))
            Dim cellDist As Single = CSng(cellA.Point.DistanceTo(cellB.Point))

            ' A face collapses when it is shorter than the cell-centre distance times
            ' ActualMinFaceLengthRatio times heuristicFactor. With centres 10 apart, a ratio of
            ' 0.2 and a factor of 1, faces under 2 qualify.
            If faceLen < cellDist * ActualMinFaceLengthRatio * heuristicFactor Then
                '' Face is less than min length set face ID for collapse
                '' TEST: First test that both cells of the collapsing face have more than 3 faces. If not, the face
                ''       is not collapsed
                If cellA.Faces.Count > 3 AndAlso cellB.Faces.Count > 3 Then
                    '' Passes that test. 
                Else
                    ' A face is never taken from a triangle, since removing it would leave a
                    ' two-sided cell. This case does not set needsAnotherPass.
                    Continue For
                End If
                '' Does a face of either cell already collapse in this pass?
                If Not cellA.Faces.Any(Function(fi As Integer) faceIndexesToCollapse.Contains(fi)) AndAlso
                   Not cellB.Faces.Any(Function(fi As Integer) faceIndexesToCollapse.Contains(fi)) Then
                    '' No neighbouring collapse
                Else
                    '' Try this face again in the next pass
                    needsAnotherPass = True
                    ' At most one collapse per cell and per facepoint is allowed in a pass, so
                    ' lower-indexed faces win and the rest wait for the next pass, signalled
                    ' through needsAnotherPass.
                    Continue For
                End If
                '' Does a face of either facepoint already collapse in this pass?
                If Not fpA.Faces.Any(Function(fi As Integer) faceIndexesToCollapse.Contains(fi)) AndAlso
                   Not fpB.Faces.Any(Function(fi As Integer) faceIndexesToCollapse.Contains(fi)) Then
                    '' No neighbouring collapse
                Else
                    '' Try this face again in the next pass
                    needsAnotherPass = True
                    Continue For
                End If

                '' Otherwise add it to the faceIndexes to be collapsed list
                faceIndexesToCollapse.Add(i)

            End If
        Next

        Return faceIndexesToCollapse
    End Function

    ''' <summary>
    ''' Preferred method for getting collapsible faces. Will only grab all collapsible faces that are attached to some predefined list of input facepoints
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCollapsibleFaces(connectedToFacepoints As Generic.List(Of Integer), Optional heuristicFactor As Single = 1) As Generic.List(Of Integer)
        '' Get all the faces attached to all the input facepoints
        '' Do not include perim faces
        Dim prelimFaces As Generic.List(Of Integer) = (From fpi As Integer In connectedToFacepoints From fi As Integer In FacePoints(fpi).Faces Select fi).Distinct.ToList

        Dim faceIndexesToCollapse As New Generic.List(Of Integer)

        ' Only faces touching the given facepoints are checked, each once after Distinct. A face
        ' blocked by a neighbouring collapse is dropped without any flag, unlike in
        ' GetAllCollapsibleFaces.
        For Each faceIdx As Integer In prelimFaces
            If FaceIsPerimeter(faceIdx) Then Continue For
            Dim inFace As Face = Me.Faces(faceIdx)
            Dim fpA As FacePoint = Me.FacePoints(inFace.fpA), fpB As FacePoint = Me.FacePoints(inFace.fpB)
            Dim cellA As Cell = Me._cells(inFace.cellA), cellB As Cell = Me._cells(inFace.cellB)
            Dim faceLen As Single = CSng(fpA.Point.DistanceTo(fpB.Point))
            Dim cellDist As Single = CSng(cellA.Point.DistanceTo(cellB.Point))

            If faceLen < cellDist * ActualMinFaceLengthRatio * heuristicFactor Then
                '' Face is less than min length set face ID for collapse
                '' TEST: First test that both cells of the collapsing face have more than 3 faces
                If cellA.Faces.Count > 3 AndAlso cellB.Faces.Count > 3 Then
                    '' Passes that test 1.
                Else
                    Continue For

                End If
                '' Skip the face if a neighbouring face of its cells or facepoints already collapses
                If Not cellA.Faces.Any(Function(fi As Integer) faceIndexesToCollapse.Contains(fi)) AndAlso
                   Not cellB.Faces.Any(Function(fi As Integer) faceIndexesToCollapse.Contains(fi)) AndAlso
                   Not fpA.Faces.Any(Function(fi As Integer) faceIndexesToCollapse.Contains(fi)) AndAlso
                   Not fpB.Faces.Any(Function(fi As Integer) faceIndexesToCollapse.Contains(fi)) Then
                    '' Otherwise add it to the faceIndexes to be collapsed list
                    faceIndexesToCollapse.Add(faceIdx)
                End If

            End If
        Next

        Return faceIndexesToCollapse
    End Function

#End Region

#Region " Face Collapsing Operations "

    ''' <summary>
    ''' Collapses this list of faces and then squeezes out the resultant NullFace and NullFacepoint objects. Returns True on success
    ''' </summary>
    ''' <param name="faceList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CollapseFaces(faceList As Generic.List(Of Integer)) As Boolean
        ' CollapseFace leaves null entries in place instead of removing items, so the indices in
        ' faceList stay valid through the loop and compaction happens once at the end. The
        ' collectors build lists in which no two faces share a cell or facepoint.
        For Each f As Integer In faceList
            CollapseFace(f, Nothing, Nothing)
        Next

        Return SqueezeNullFFP()
    End Function

    ''' <summary>
    ''' Collapses this face index on the Mesh's data structures and replaces it with a NullFace, updating other facepoint objects.
    ''' </summary>
    ''' <param name="fCollapseIdx"></param>
    ''' <remarks></remarks>
    Private Sub CollapseFace(fCollapseIdx As Integer, Optional collapseToPoint As Point2Double? = Nothing, Optional ByRef newFpIdx As Integer = 0)

        '' At this point we can make a major assumption that we are not collapsing any line on the perimeter
        ''  Such instances - of two perimeter facepoints - would be of a one-sided cell in a corner. 
        ''   These cases should have already been compromised
        '' Get face, facepoint array indexes
        Dim fa As Face = Me.Faces(fCollapseIdx)
        Dim ca As Cell = Me._cells(fa.cellA)
        Dim bound As Boolean = fa.cellB = -1
        Dim cb As New Cell
        If Not bound Then
            cb = Me._cells(fa.cellB)
        End If
        Dim fpAA As Integer = fa.fpA
        Dim fpBB As Integer = fa.fpB
        Dim fpA As FacePoint = Me.FacePoints(fpAA)
        Dim fpB As FacePoint = Me.FacePoints(fpBB)

        '' Is either of the facepoint perimeters?
        Dim isPer As Boolean = FacePointIsPerimeter(fpAA) OrElse FacePointIsPerimeter(fpBB)

        '' Run through fa and cells, removing that face index 
        '' Take all of the faces associated with fpB, run through their lists and replace the fpB index with fpA index and replace the face with that new face value on it's cells.

        '' We must modify golden duplicates of the Cell Face Lists so that it is an integer array and the Set methods
        '' are not essentially doing nothing. So, Check to see that there are no golden duplicates getting in the way
        If TypeOf ca.Faces Is Int32() Then
            ' Remove on a fixed-size Int32 array throws NotSupportedException, so an array face
            ' list is replaced by a List and the cell stored back before any face is removed.
            ca.Faces = ca.Faces.ToList
            _cells(fa.cellA) = ca
        End If
        If Not bound Then
            If TypeOf cb.Faces Is Int32() Then
                cb.Faces = cb.Faces.ToList
                _cells(fa.cellB) = cb
            End If
        End If

        '' Remove that face from the cell face lists (doesn't rebuild arrays internally each time)
        ca.Faces.Remove(fCollapseIdx)
        If Not bound Then
            cb.Faces.Remove(fCollapseIdx)
        End If

        '' Create a facepoint object
        Dim fpC As FacePoint
        ' A point supplied by the caller wins. Otherwise a perimeter facepoint keeps its position
        ' so the perimeter does not move, and two interior points meet at their midpoint: (0,0)
        ' and (2,4) give (1,2).
        If Not collapseToPoint.HasValue OrElse Not collapseToPoint.HasValue Then
            If FacePointIsPerimeter(fpAA) Then
                fpC = New FacePoint(fpA.Point)
            ElseIf FacePointIsPerimeter(fpBB) Then
                '' Whether tightly or loosely, collapse to the perimeter node
                fpC = New FacePoint(fpB.Point)
            Else
                fpC = New FacePoint(fpA.Point.MidPoint(fpB.Point))
            End If
        Else
            fpC = New FacePoint(collapseToPoint.Value)
        End If

        '' For rotating face lists, instead of using 'Contains' (twice as long) and IndexOf (as long) use
        '' IndexOf as a contains test. Removing all faceIndex between, excluding the face index of fpA
        ''  We want to make sure that we add the faces in clockwise order to the fpC face list. Checking
        ''  that the first face of fpA = first face of fpC ensures clockwise ordering
        '' Get an updated face list based on CW ordering of fpA faces. Add these faces to our new list
        ''   Do not add face fCollapseIdx
        Dim faceList As New Generic.List(Of Integer)
        ' Builds the merged face list by walking fpA's faces in order and, at the collapsing face,
        ' splicing in fpB's other faces, stepping with CCWFaceByLocalIndex from the collapsing
        ' face. The collapsing face itself is left out from both sides.
        For Each fval As Integer In fpA.Faces
            If fval = fCollapseIdx Then
                '' Add fpB faces to list
                '' Get the index of the start face
                Dim indStart As Integer = fpB.Faces.IndexOf(fCollapseIdx)
                ' Add all the faces in fpB, starting from indStart after fCollapseIdx, 
                For i As Integer = 0 To fpB.Faces.Count - 2
                    ' The loop runs fpB.Faces.Count - 1 times, so each face of fpB except the
                    ' collapsing one is added once. With four faces on fpB, three are spliced in.
                    Dim bFaceInd As Integer = fpB.CCWFaceByLocalIndex(indStart)
                    faceList.Add(fpB.Faces(bFaceInd))
                    indStart = bFaceInd
                Next
            Else
                '' Add face if it isn't the collapsing face
                faceList.Add(fval)
            End If
        Next
        '' Set the fpC face list
        fpC.Faces = faceList

        ' Replace spot fpA in the array with fpC
        ' Replace spot fpB with the NullFacepoint
        FacePoints(fpAA) = fpC
        ' The merged point keeps fpA's index and fpB's slot becomes a null facepoint, so no index
        ' shifts until SqueezeNullFFP. newFpIdx reports fpA's index even when the caller started
        ' from fpB.
        FacePoints(fpBB) = FacePoint.NullFacePoint

        '' Go through fpC face list and for every face reference to fpB, replace it with fpA
        newFpIdx = fpAA
        For Each fval As Integer In fpC.Faces
            Dim f As Face = Faces(fval)
            ' Only the collapsing face referenced both points, and it is excluded, so at most one
            ' end of each face needs repointing.
            If f.fpA = fpBB Then
                f.fpA = fpAA
            ElseIf f.fpB = fpBB Then
                f.fpB = fpAA
            End If
            '' Assign
            Faces(fval) = f
        Next

        ''' If our collapsing face touches the perimeter, rotate the faces of fpC
        If isPer Then
            '' Rotate every face around fpC until both the first and last face are boundary faces or connect to virtual cells
            Dim faceIsBoundaryOrVirtual As Func(Of Integer, Boolean) = Function(fi As Integer) As Boolean
                                                                           ' Only cellB is tested; a face counts as boundary
                                                                           ' when its cellB is -1.
                                                                           Dim otherCellIdx As Integer = Faces(fi).cellB
                                                                           If otherCellIdx = -1 Then
                                                                               Return True
                                                                           ElseIf CellIsVirtual(otherCellIdx) Then
                                                                               Return True
                                                                           Else
                                                                               Return False
                                                                           End If
                                                                       End Function
            Dim iterationCount As Integer = 0
            ' The rotation stops after one full turn, so when no boundary or virtual pair can sit
            ' at both ends, the list comes back to its starting order instead of looping forever.
            Do Until (faceIsBoundaryOrVirtual(faceList.First) AndAlso faceIsBoundaryOrVirtual(faceList.Last)) OrElse iterationCount = faceList.Count

                faceList.Add(faceList.First)
                faceList.RemoveAt(0)

                iterationCount += 1
            Loop
        End If

        '' Set the face list of the collapsing face to nothing, updating the 'version' of the face
        Faces(fCollapseIdx) = Face.NullFace

    End Sub


    ''' <summary>
    ''' Compacts Faces and FacePoints by dropping null entries and renumbering every reference in
    ''' cells, facepoints and faces. Returns False when ValidateSqueezeErrors rejects the recorded
    ''' cells, in which case Faces and FacePoints are not replaced.
    ''' </summary>
    Private Function SqueezeNullFFP() As Boolean
        '' Squeeze every null face out of the 1D face and facepoint lists on this mesh
        '' Map the old face list to the new face list, map the old facepoint list to the new facepoint list
        '' Then, pipe these changes to every facepoint, face, and cell object on the mesh
        ''  Redefine the 1D facepoint and face lists on the mesh

        '' Enumerate the indexes of cells that have some sort of error in their mapping to the 1D lists.
        Dim errorList As New Generic.List(Of Integer)

        Dim nullFaceCount As Integer = Me.Faces.Where(Function(f) f.IsNull).Count
        Dim nullFPCount As Integer = Me.FacePoints.Where(Function(fp) fp.IsNull).Count
        ' The output arrays are sized to the non-null counts. Each surviving entry lands at its
        ' old index minus the number of nulls before it: with null faces at 2 and 5, face 6 moves
        ' to 4.
        Dim fOut(Me.Faces.Count - nullFaceCount - 1) As Face
        Dim fpOut(Me.FacePoints.Count - nullFPCount - 1) As FacePoint

        '' Squeeze non-null faces into output vector. Update connected cells for new face index
        ''  and new face index for each face
        Dim iOffset As Integer = 0
        For i As Integer = 0 To Me.Faces.Count - 1
            Dim curFace As Face = Me.Faces(i)
            If curFace.IsNull Then
                iOffset += 1
                Continue For
            End If
            '' Again, we are dealing with golden duplicate pass by values
            '' Face value updating is a necessary task here if there is no iOffset
            If iOffset = 0 Then
                ' With no nulls seen yet, the face keeps its index, so its cells and facepoints
                ' need no update.
                fOut(i) = curFace

                Continue For
            End If
            Dim newIndex As Integer = i - iOffset


            '' with the new face key, then iterate through the cells, updating the face pointer for any cells
            '' that have the oldFace index (i) in their face list.
            '' This is a bit of an arduous task, going through the face's changed cells and their lists
            Dim curCell As Cell = Me._cells(curFace.cellA)
            ' Faces are processed in ascending order and each new index is below its old one, so
            ' an entry already renumbered can never be mistaken by a later IndexOf for an old
            ' index still waiting to be replaced.
            Dim listIndex As Integer = curCell.Faces.IndexOf(i)
            If listIndex = -1 Then
                errorList.Add(curFace.cellA)
                ' The first broken reference stops the face pass; the cell is recorded for
                ' ValidateSqueezeErrors.
                Exit For
            Else
                curCell.Faces(listIndex) = newIndex
            End If

            If curFace.cellB <> -1 Then
                ' This is a full real face, 2 cells. Else, this is a boundary face with only 1 real cell.
                curCell = Me._cells(curFace.cellB)
                listIndex = curCell.Faces.IndexOf(i)
                If listIndex = -1 Then
                    errorList.Add(curFace.cellB)
                    Exit For
                Else
                    curCell.Faces(listIndex) = newIndex
                End If
            End If

            '' Same facepoint process for the proper face pointer
            Dim fp As FacePoint = Me.FacePoints(curFace.fpA)
            ' A null facepoint has no face list to renumber.
            If Not fp.IsNull Then
                Dim fpListIndex As Integer = fp.Faces.IndexOf(i)
                If fpListIndex = -1 Then
                    '' Sanity test, should never occur here
                    errorList.Add(curFace.cellA)
                    errorList.Add(curFace.cellB)
                    Exit For
                End If
                fp.Faces(fpListIndex) = newIndex
            End If

            '' Do face b
            fp = Me.FacePoints(curFace.fpB)
            If Not fp.IsNull Then
                Dim fpListIndex As Integer = fp.Faces.IndexOf(i)
                If fpListIndex = -1 Then
                    '' Sanity test, should never occur here
                    errorList.Add(curFace.cellA)
                    errorList.Add(curFace.cellB)
                    Exit For
                End If
                fp.Faces(fpListIndex) = newIndex
            End If

            fOut(newIndex) = curFace
        Next

        If Not ValidateSqueezeErrors(errorList) Then
            Return False
        End If

        '' Do almost exactly the same thing with the Facepoints. Only iterate through the Faces that are
        '' attached to every facepoint.
        iOffset = 0
        For i As Integer = 0 To Me.FacePoints.Count - 1
            Dim fp As FacePoint = Me.FacePoints(i)
            If fp.IsNull Then
                iOffset += 1
                Continue For
            End If
            '' Again, we are dealing with golden duplicate pass by values
            '' Face value updating is a necessary task here
            If iOffset = 0 Then
                fpOut(i) = fp
                Continue For
            End If
            Dim newIndex As Integer = i - iOffset

            ' This pass reads fOut and relies on fp.Faces already holding the new face indices
            ' written by the face pass, so the two passes cannot be swapped.
            For Each f As Integer In fp.Faces
                '' Update the face for the updated fp index of the associated faces
                Dim outFace As Face = fOut(f)
                If outFace.fpA = i Then
                    outFace.fpA = newIndex
                ElseIf outFace.fpB = i Then
                    outFace.fpB = newIndex
                Else
                    '' IF there is no reference to the original facepoint list of that face, throw an exception -- something is disastrously wrong.
                    '' We did something to this facepoint's face list item that is wrong in the previous Face pass.
                    Throw New Exception("Bad Face/FacePoint pointer agreement")
                End If
                fOut(f) = outFace
            Next

            '' We are confident that we want to update the facepoint to this position 'newIndex' in the output facepoint array
            fpOut(newIndex) = fp

        Next

        If Not ValidateSqueezeErrors(errorList) Then
            Return False
        End If

        '' Redefine facepoints, faces lists
        Me.FacePoints = fpOut.ToList
        ' The lists are replaced only after both passes pass validation.
        Me.Faces = fOut.ToList

        Return True
    End Function

#End Region


End Class
