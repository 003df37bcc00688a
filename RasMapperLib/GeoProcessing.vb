' Converts geometry between floating-point PointM coordinates and the Clipper library's integer
' IntPoint paths, runs Clipper boolean operations and offsets, and converts the results back to
' Polygon. Each operation scales X and Y by precisionShift (default 1000) on the way in and
' multiplies by its reciprocal on the way out, so the same precisionShift must be passed at both
' ends. Input rings go into Clipper in reverse point order, and output rings are appended reversed
' again, which keeps orientation consistent. Union, difference, XOR and intersection use the
' nonzero fill rule for subject and clip, and most operations return Nothing when Clipper throws
' or no ring survives.
Imports Geospatial.GDALAssist
Imports Utility.Extensions

Public Module GeoProcessing


    'Merge the triangles together in a TIN to form a single polygon
    'The output polygon orientation is opposite from convention
    '(the opposite direction of this merge produces the correct convention).
    'For procedure to work, need to give the outer border first so it becomes reverse oriented when merged.
    'Done this way to reduce need for sorting
    Public Function MergeTin(tin As Tin, Optional filterTolerance As Double = Double.NaN, Optional precisionShift As Double = 1000) As Polygon
        Dim intPoly As IntPoint()
        ' ReDim takes an upper bound, so the array holds tin.Count + 1 entries; indices 0 to
        ' tin.Count - 1 are filled, and TrianglePoints indices address them.
        ReDim intPoly(tin.Count)
        Dim mergedClip As List(Of IntPoint)
        Dim clipper As Clipper
        Dim ptM As PointM

        For i = 0 To tin.Count - 1
            ptM = tin.PointM(i)
            ' CLng rounds to the nearest whole number, so with the default shift of 1000 an X of
            ' 12.3456 becomes 12345.6 and then 12346; detail finer than 1/precisionShift is lost.
            intPoly(i).X = CLng(ptM.X * precisionShift)
            intPoly(i).Y = CLng(ptM.Y * precisionShift)
        Next i

        mergedClip = New List(Of IntPoint)
        clipper = New Clipper()
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer

        ' Triangle corners are looked up by point index in intPoly, so a shared vertex maps to the
        ' identical integer point and adjacent triangles share exact edges in the union.
        For t = 0 To tin.TriangleCount - 1
            tin.TrianglePoints(t, i1, i2, i3)

            mergedClip.Clear()
            mergedClip.Add(intPoly(i1))
            mergedClip.Add(intPoly(i2))
            mergedClip.Add(intPoly(i3))
            mergedClip.Add(intPoly(i1)) 'Add on the first point again to close the polygon

            If t = 0 Then 'Has to be first
                clipper.AddPath(mergedClip, PolyType.ptSubject, True)
            Else
                clipper.AddPath(mergedClip, PolyType.ptClip, True)
            End If
        Next t

        ' The union runs with nonzero fill over subject and clip together; an exception gives
        ' Nothing from MergeClipperPoints and then Nothing from the conversion.
        Return GeoProcessing.ConvertClipperPointsToPolygon(GeoProcessing.MergeClipperPoints(clipper), filterTolerance, precisionShift)
    End Function

    ''' <summary>
    ''' Uses the same scaling and CLng rounding as MergeTin; an X of -0.0004 with shift 1000 gives
    ''' -0.4, which rounds to 0.
    ''' </summary>
    Public Function MakeIntPoint(ptM As PointM, Optional precisionShift As Double = 1000) As IntPoint
        Dim intPt As IntPoint
        intPt.X = CLng(ptM.X * precisionShift)
        intPt.Y = CLng(ptM.Y * precisionShift)

        Return intPt
    End Function

    ''' <summary>
    ''' Appends to intPoints without clearing it, so a caller reusing one list, as ContourTIN does,
    ''' clears it first.
    ''' </summary>
    Public Sub PointMsToIntPoints(pts As PointMs, intPoints As List(Of IntPoint), Optional precisionShift As Double = 1000)
        For p = 0 To pts.Count - 1
            intPoints.Add(GeoProcessing.MakeIntPoint(pts(p), precisionShift))
        Next
    End Sub

    ''' <summary>
    ''' Contours on the M value of each point, while ContourTINZ below does the same on Z; both pass
    ''' through to ContourTIN.
    ''' </summary>
    Public Function ContourTINM(tin As Tin, minM As Single, maxM As Single, Optional filterTolerance As Double = Double.NaN, Optional precisionShift As Double = 1000) As Polygon
        Return GeoProcessing.ContourTIN(tin, minM, maxM, Function(ptm As PointM) ptm.M, filterTolerance, precisionShift)
    End Function

    Public Function ContourTINZ(tin As Tin, minZ As Single, maxZ As Single, Optional filterTolerance As Double = Double.NaN, Optional precisionShift As Double = 1000) As Polygon
        Return GeoProcessing.ContourTIN(tin, minZ, maxZ, Function(ptm As PointM) ptm.Z, filterTolerance, precisionShift)
    End Function

    ''' <summary>
    ''' V picks the value compared with minV and maxV for each point, which lets one routine serve
    ''' both the M and Z variants.
    ''' </summary>
    Public Function ContourTIN(tin As Tin, minV As Single, maxV As Single, V As System.Func(Of PointM, Double), Optional filterTolerance As Double = Double.NaN, Optional precisionShift As Double = 1000) As Polygon
        'Contour all of the triangles in the tin and then merge them together to form a polygon
        Dim clipper As Clipper = New Clipper()

        Dim pms As New PointMs()
        Dim pntsToMerge As New List(Of IntPoint)
        ' Despite its name, this flag becomes True once the first subject path is added; until
        ' then the next non-empty contour becomes the subject.
        Dim needsInitialization As Boolean = False

        For t = 0 To tin.TriangleCount - 1
            ' Triangles whose contour yields no points are skipped, so the subject is the first
            ' triangle with any contour, not necessarily triangle 0.
            tin.TriangleContour(t, minV, maxV, V, pms)
            If pms.Count <> 0 Then
                pntsToMerge.Clear()
                PointMsToIntPoints(pms, pntsToMerge, precisionShift)
                If needsInitialization = False Then
                    'This initializes the clipper with the first triangle added to it that constours
                    needsInitialization = True
                    clipper.AddPath(pntsToMerge, PolyType.ptSubject, True)
                Else
                    'All others are clips that are unioned with the "subject path is present"
                    clipper.AddPath(pntsToMerge, PolyType.ptClip, True)
                End If
            End If
        Next t

        ' If no triangle produced points the union has nothing to merge, and an empty result
        ' converts to Nothing.
        Return GeoProcessing.ConvertClipperPointsToPolygon(GeoProcessing.MergeClipperPoints(clipper), filterTolerance, precisionShift)
    End Function

    ''' <summary>
    ''' polygons(0) is read for an offset, so the list must hold at least one polygon even though
    ''' the offset is then reset to zero.
    ''' </summary>
    Public Function MergePolygons(polygons As IList(Of Polygon), Optional precisionShift As Double = 1000) As Polygon
        Dim intPolygon As List(Of IntPoint)
        intPolygon = New List(Of IntPoint)
        Dim clipper As New Clipper
        Dim polyOffsetX As Double = polygons(0).FirstPointM.X
        Dim polyOffsetY As Double = polygons(0).FirstPointM.Y
        polyOffsetX = 0 'This removes the offset for the entire raster effort
        polyOffsetY = 0
        ' intPolygon is cleared and refilled for each polygon before AddPath; the first polygon is
        ' the subject and every later one is a clip, and the union merges them all.
        For i = 0 To polygons.Count - 1
            ConvertSimpleFeatureToClipperPoints(polygons(i), intPolygon, precisionShift, polyOffsetX, polyOffsetY)
            If i = 0 Then
                clipper.AddPath(intPolygon, PolyType.ptSubject, True)
            Else
                clipper.AddPath(intPolygon, PolyType.ptClip, True)
            End If
        Next

        ' With zero offsets ConvertClipperPointsToPolygon2 yields the same coordinates as
        ' ConvertClipperPointsToPolygon; no filter tolerance is applied.
        Return ConvertClipperPointsToPolygon2(MergeClipperPoints(clipper), Double.NaN, precisionShift, polyOffsetX, polyOffsetY)
    End Function


    Public Function ClipPolygon(preservePgon As Polygon, trimPgon As Polygon, Optional precisionShift As Double = 1000) As Polygon
        Dim intPolygon As List(Of IntPoint)
        intPolygon = New List(Of IntPoint)
        Dim clipper As New Clipper

        Dim polyOffsetX As Double = preservePgon.FirstPointM.X
        Dim polyOffsetY As Double = preservePgon.FirstPointM.Y
        polyOffsetX = 0 'This removes the offset for the entire raster effort
        polyOffsetY = 0
        ConvertSimpleFeatureToClipperPoints(preservePgon, intPolygon, precisionShift, polyOffsetX, polyOffsetY)
        clipper.AddPath(intPolygon, PolyType.ptClip, True)
        ConvertSimpleFeatureToClipperPoints(trimPgon, intPolygon, precisionShift, polyOffsetX, polyOffsetY)
        clipper.AddPath(intPolygon, PolyType.ptSubject, True)

        Dim mergedClip As List(Of List(Of IntPoint))
        mergedClip = New List(Of List(Of IntPoint))
        ' Difference computes subject minus clip, and trimPgon is the subject here, so the result
        ' is the part of trimPgon lying outside preservePgon.
        Try
            clipper.Execute(ClipType.ctDifference, mergedClip, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Catch ex As Exception
            ' Any Clipper exception becomes a Nothing result instead of propagating.
            Return Nothing
        End Try

        Return ConvertClipperPointsToPolygon(mergedClip,, precisionShift)
    End Function

    Public Function XORPolygon(preservePgon As Polygon, trimPgon As Polygon, Optional precisionShift As Double = 1000) As Polygon
        Dim intPolygon As List(Of IntPoint)
        intPolygon = New List(Of IntPoint)
        Dim clipper As New Clipper

        Dim polyOffsetX As Double = preservePgon.FirstPointM.X
        Dim polyOffsetY As Double = preservePgon.FirstPointM.Y
        polyOffsetX = 0 'This removes the offset for the entire raster effort
        polyOffsetY = 0
        ConvertSimpleFeatureToClipperPoints(preservePgon, intPolygon, precisionShift, polyOffsetX, polyOffsetY)
        clipper.AddPath(intPolygon, PolyType.ptClip, True)
        ConvertSimpleFeatureToClipperPoints(trimPgon, intPolygon, precisionShift, polyOffsetX, polyOffsetY)
        clipper.AddPath(intPolygon, PolyType.ptSubject, True)

        Dim mergedClip As List(Of List(Of IntPoint))
        mergedClip = New List(Of List(Of IntPoint))
        ' XOR keeps the area covered by exactly one of the two polygons, so swapping subject and
        ' clip would not change the result.
        Try
            clipper.Execute(ClipType.ctXor, mergedClip, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try

        Return ConvertClipperPointsToPolygon(mergedClip,, precisionShift)
    End Function


    Public Function ClipPolygon(preservePgons As List(Of Polygon), trimPgon As Polygon, Optional precisionShift As Double = 1000) As Polygon
        Dim intPolygon As List(Of IntPoint)
        intPolygon = New List(Of IntPoint)
        Dim clipper As New Clipper

        Dim polyOffsetX As Double = trimPgon.FirstPointM.X
        Dim polyOffsetY As Double = trimPgon.FirstPointM.Y
        polyOffsetX = 0 'This removes the offset for the entire raster effort
        polyOffsetY = 0
        ' Every preserve polygon is a clip path; under nonzero fill their overlaps count once, so
        ' the difference removes their combined area from trimPgon.
        For i = 0 To preservePgons.Count - 1
            ConvertSimpleFeatureToClipperPoints(preservePgons(i), intPolygon, precisionShift, polyOffsetX, polyOffsetY)
            clipper.AddPath(intPolygon, PolyType.ptClip, True)
        Next i
        ConvertSimpleFeatureToClipperPoints(trimPgon, intPolygon, precisionShift, polyOffsetX, polyOffsetY)
        clipper.AddPath(intPolygon, PolyType.ptSubject, True)

        Dim mergedClip As List(Of List(Of IntPoint))
        mergedClip = New List(Of List(Of IntPoint))
        Try
            clipper.Execute(ClipType.ctDifference, mergedClip, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try

        Return ConvertClipperPointsToPolygon(mergedClip,, precisionShift)
    End Function

    Public Function BufferLine(line As Polyline, bufDistance As Double, Optional precisionShift As Double = 1000, Optional withEndCap As Boolean = True) As Polygon
        Dim clipper As New ClipperOffset()

        Dim polyOffsetX As Double = line.FirstPointM.X
        Dim polyOffsetY As Double = line.FirstPointM.Y
        polyOffsetX = 0 'This removes the offset for the entire raster effort
        polyOffsetY = 0
        Dim intPolyline As New List(Of IntPoint)
        ConvertSimpleFeatureToClipperPoints(line, intPolyline, precisionShift, polyOffsetX, polyOffsetY)

        If withEndCap Then
            clipper.AddPath(intPolyline, PolyType.ptClip, False) 'This will add an endcap
        Else
            clipper.AddPath(intPolyline, PolyType.ptClip, True) 'This will not add an endcap
        End If

        Dim output As New List(Of List(Of IntPoint))
        output.Add(intPolyline)

        Try
            ' The distance is scaled like the coordinates, so a bufDistance of 2.5 with shift 1000
            ' offsets by 2500 integer units.
            clipper.Execute(output, bufDistance * precisionShift)
        Catch ex As Exception
            Return Nothing
        End Try

        ' No filter tolerance is passed, so the outline's rings face only the area-to-perimeter
        ' check in the converter.
        Return ConvertClipperPointsToPolygon(output,, precisionShift)
    End Function

    ''' <summary>
    ''' Takes any MultiPoint, so it serves polylines as well as polygons, and it clears the list
    ''' first so one list can be reused across calls. Subtracting the offset before scaling keeps
    ''' the integers small: (500123.4 - 500000) * 1000 gives 123400.
    ''' </summary>
    Public Sub ConvertSimpleFeatureToClipperPoints(pts As MultiPoint, intPolygon As List(Of IntPoint), precisionShift As Double, offsetX As Double, offsetY As Double)
        intPolygon.Clear()
        ' Growing Capacity once up front avoids repeated reallocation while the pts.Count points
        ' are added.
        If pts.Count > intPolygon.Capacity Then
            intPolygon.Capacity = pts.Count
        End If
        Dim pt As PointM

        For t = pts.Count - 1 To 0 Step -1 'Going backwards is intentional and produces the correct orientation
            pt = pts.PointM(t)
            ' The doubles go straight to the IntPoint constructor here, whereas MakeIntPoint
            ' rounds explicitly with CLng.
            intPolygon.Add(New IntPoint((pt.X - offsetX) * precisionShift, (pt.Y - offsetY) * precisionShift))
        Next t
    End Sub

    ''' <summary>
    ''' Follows the same steps as ConvertClipperPointsToPolygon but adds offsetX and offsetY back
    ''' after unscaling, undoing the subtraction in ConvertSimpleFeatureToClipperPoints; both ends
    ''' must use the same offsets.
    ''' </summary>
    Public Function ConvertClipperPointsToPolygon2(mergedClip As List(Of List(Of IntPoint)), Optional filterTolerance As Double = Double.NaN, Optional precisionShift As Double = 1000, Optional offsetX As Double = 0, Optional offsetY As Double = 0) As Polygon
        If mergedClip Is Nothing OrElse mergedClip.Count = 0 Then Return Nothing

        Dim reciprocalPrecisionShift As Double = 1 / precisionShift

        Dim totalPoints As Integer = 0
        For Each clipPoints As List(Of IntPoint) In mergedClip
            If clipPoints IsNot Nothing Then
                ' The +1 reserves room for the closing point that repeats the first point of each
                ' ring.
                totalPoints += clipPoints.Count + 1
            End If
        Next

        Dim allPoints As New PointMs()
        allPoints.Capacity = totalPoints
        Dim polyPoints As New PointMs()
        Dim pOffsets As New List(Of Integer)

        For Each clipPoints As List(Of IntPoint) In mergedClip
            If clipPoints.Count = 0 Then Continue For
            polyPoints.Clear()

            If polyPoints.Capacity < clipPoints.Count Then
                polyPoints.Capacity = clipPoints.Count
            End If

            For i = 0 To clipPoints.Count - 1
                With clipPoints(i)
                    polyPoints.Add(.X * reciprocalPrecisionShift + offsetX, .Y * reciprocalPrecisionShift + offsetY)
                End With
            Next

            If Not Double.IsNaN(filterTolerance) Then
                polyPoints.FilterXY(filterTolerance)
            End If
            polyPoints.Add(polyPoints.First)

            Dim addPolygon As Boolean = True
            Dim area As Double = polyPoints.ComputeArea()
            If area < 0.0 Then
                'This is a wee thing that could choose whether or not to keep the polygons.
                'Min poly area is area*reciprocalPrecisionSHift**2 * precisionShift**2
                'Fold in preciions shift into total so this is simply total area
                Dim perimeter As Double = polyPoints.ComputeLength()
                Dim maxAreaRemoved As Double = Math.Abs(area / perimeter)
                addPolygon = maxAreaRemoved > reciprocalPrecisionShift
            End If

            If addPolygon Then
                pOffsets.Add(allPoints.Count)
                allPoints.AddRangeReverse(polyPoints)  'Add points in decreasing order
            End If
        Next

        If allPoints.Count > 0 Then
            Return New Polygon(allPoints, pOffsets.ToArray())
        Else
            Return Nothing
        End If

    End Function

    Public Function MergePolygons(a As Polygon, b As Polygon, Optional precisionShift As Double = 1000) As Polygon
        'Combine two polygons. 
        If a Is Nothing And b Is Nothing Then Return Nothing
        ' When only one side is present, it is returned as is without passing through Clipper.
        If a Is Nothing Then Return b
        If b Is Nothing Then Return a

        Dim intPolygon As List(Of IntPoint)
        intPolygon = New List(Of IntPoint)
        Dim clipper As New Clipper
        Dim mergedClip As List(Of List(Of IntPoint))
        ' ConvertSimplePolygonToClipperPoints applies no offset, unlike the list overload of
        ' MergePolygons.
        ConvertSimplePolygonToClipperPoints(a, intPolygon, precisionShift)
        clipper.AddPath(intPolygon, PolyType.ptSubject, True)
        ConvertSimplePolygonToClipperPoints(b, intPolygon, precisionShift)
        clipper.AddPath(intPolygon, PolyType.ptClip, True)
        mergedClip = MergeClipperPoints(clipper)
        ' The rings from the first union are fed as subjects into a fresh Clipper and unioned
        ' again, so the result passes through a second nonzero union on its own before conversion.
        clipper = New Clipper
        clipper.AddPaths(mergedClip, PolyType.ptSubject, True)

        Return GeoProcessing.ConvertClipperPointsToPolygon(GeoProcessing.MergeClipperPoints(clipper),, precisionShift)
    End Function
    Public Function BufferPolygon(a As Polygon, dist As Double, Optional precisionShift As Double = 1000) As Polygon
        If a Is Nothing Then Return Nothing

        Dim intPolygon As List(Of IntPoint)
        intPolygon = New List(Of IntPoint)

        Dim clipper As New ClipperOffset()

        Dim output As New List(Of List(Of IntPoint))
        ConvertSimplePolygonToClipperPoints(a, intPolygon, precisionShift)
        clipper.AddPath(intPolygon, PolyType.ptClip, True)

        ' Scaling makes the distance match the integer coordinates; a dist of 0.5 with shift 1000
        ' becomes 500.
        dist = dist * precisionShift
        ' Execute is not wrapped in Try here, so a Clipper exception reaches the caller.
        clipper.Execute(output, dist)

        Return ConvertClipperPointsToPolygon(output, Double.NaN, precisionShift)
    End Function

    Public Function IntersectPolygon(preservePgon As Polygon, clippedPgon As Polygon, Optional precisionShift As Double = 1000) As Polygon
        Dim intPolygon As List(Of IntPoint)
        intPolygon = New List(Of IntPoint)
        Dim clipper As New Clipper

        ConvertSimplePolygonToClipperPoints(preservePgon, intPolygon, precisionShift)
        clipper.AddPath(intPolygon, PolyType.ptSubject, True)
        ConvertSimplePolygonToClipperPoints(clippedPgon, intPolygon, precisionShift)
        clipper.AddPath(intPolygon, PolyType.ptClip, True)

        Dim output As New List(Of List(Of IntPoint))
        Try
            ' Only the area inside both polygons remains; an exception gives Nothing.
            clipper.Execute(ClipType.ctIntersection, output, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try

        Return ConvertClipperPointsToPolygon(output,, precisionShift)
    End Function

    ''' <summary>
    ''' Shared by MergeTin, ContourTIN and both MergePolygons overloads; returning Nothing on
    ''' failure lets the converters' null check turn it into a Nothing polygon.
    ''' </summary>
    Public Function MergeClipperPoints(clipper As Clipper) As List(Of List(Of IntPoint))
        Dim MergedClip As List(Of List(Of IntPoint))
        MergedClip = New List(Of List(Of IntPoint))
        Try
            clipper.Execute(ClipType.ctUnion, MergedClip, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try

        Return MergedClip
    End Function

    ''' <summary>
    ''' Follows the same pattern as MergeClipperPoints, with intersection in place of union.
    ''' </summary>
    Private Function IntersectClipperPoints(clipper As Clipper) As List(Of List(Of IntPoint))
        Dim MergedClip As List(Of List(Of IntPoint))
        MergedClip = New List(Of List(Of IntPoint))
        Try
            clipper.Execute(ClipType.ctIntersection, MergedClip, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try

        Return MergedClip
    End Function

    ''' <summary>
    ''' Behaves like ConvertSimpleFeatureToClipperPoints with zero offsets but takes only a Polygon;
    ''' points are read last to first, so rings enter Clipper reversed, and the converters reverse
    ''' them again on the way out.
    ''' </summary>
    Public Sub ConvertSimplePolygonToClipperPoints(polygon As Polygon, intPolygon As List(Of IntPoint), Optional precisionShift As Double = 1000)
        intPolygon.Clear()
        If polygon.Count > intPolygon.Capacity Then
            intPolygon.Capacity = polygon.Count
        End If
        Dim pt As PointM

        For t = polygon.Count - 1 To 0 Step -1 'Going backwards is intentional and produces the correct orientation
            pt = polygon.PointM(t)
            intPolygon.Add(New IntPoint(pt.X * precisionShift, pt.Y * precisionShift))
        Next t
    End Sub

    ''' <summary>
    ''' Unlike the other converters, it appends without clearing intPolygon, rounds with CLng,
    ''' closes the ring by repeating the first integer point, and then empties the source points, so
    ''' the caller's PointMs are consumed. If both lists start empty, First throws.
    ''' </summary>
    Public Sub ConvertDoublePointsToLongPoints(points As PointMs, intPolygon As List(Of IntPoint), Optional precisionShift As Double = 1000)
        For t = 0 To points.Count - 1
            Dim pt = points(t)
            Dim pointAsIntPoint As New IntPoint(CLng(pt.X * precisionShift), CLng(pt.Y * precisionShift))
            intPolygon.Add(pointAsIntPoint)
        Next t
        intPolygon.Add(intPolygon.First)

        points.Clear()
    End Sub

    Public Function ConvertClipperPointsToPolygon(mergedClip As List(Of List(Of IntPoint)), Optional filterTolerance As Double = Double.NaN, Optional precisionShift As Double = 1000) As Polygon
        ' A Nothing input, such as MergeClipperPoints gives after an exception, and an empty
        ' solution both produce Nothing.
        If mergedClip Is Nothing OrElse mergedClip.Count = 0 Then Return Nothing

        ' Multiplying by the reciprocal undoes the input scaling; with shift 1000 an X of 12346
        ' becomes 12.346.
        Dim reciprocalPrecisionShift As Double = 1 / precisionShift

        Dim totalPoints As Integer = 0
        For Each clipPoints As List(Of IntPoint) In mergedClip
            If clipPoints IsNot Nothing Then
                ' Each ring reserves one extra slot for the closing point added below, so three
                ' rings of four points reserve 15.
                totalPoints += clipPoints.Count + 1
            End If
        Next

        Dim allPoints As New PointMs()
        allPoints.Capacity = totalPoints
        Dim polyPoints As New PointMs()
        Dim pOffsets As New List(Of Integer)


        For Each clipPoints As List(Of IntPoint) In mergedClip
            If clipPoints.Count = 0 Then Continue For
            ' polyPoints is a single buffer reused and cleared for every ring; only allPoints
            ' carries data out.
            polyPoints.Clear()

            If polyPoints.Capacity < clipPoints.Count Then
                polyPoints.Capacity = clipPoints.Count
            End If

            For i = 0 To clipPoints.Count - 1
                With clipPoints(i)
                    polyPoints.Add(.X * reciprocalPrecisionShift, .Y * reciprocalPrecisionShift)
                End With
            Next

            If Not Double.IsNaN(filterTolerance) Then
                ' FilterXY runs before the ring is closed, so the closing point copies whichever
                ' first point survived the filter.
                polyPoints.FilterXY(filterTolerance)
            End If
            polyPoints.Add(polyPoints.First)

            Dim addPolygon As Boolean = True
            Dim area As Double = polyPoints.ComputeArea()
            ' Only rings with negative signed area are tested, and positive rings are always kept.
            ' Area over perimeter is compared with 1/precisionShift: at shift 1000, area -0.5 with
            ' perimeter 4 gives 0.125 and is kept, while area -0.0001 with perimeter 1 gives
            ' 0.0001 and is dropped.
            If area < 0.0 Then
                'This is a wee thing that could choose whether or not to keep the polygons.
                'Min poly area is area*reciprocalPrecisionSHift**2 * precisionShift**2
                'Fold in preciions shift into total so this is simply total area
                Dim perimeter As Double = polyPoints.ComputeLength()
                Dim maxAreaRemoved As Double = Math.Abs(area / perimeter)
                addPolygon = maxAreaRemoved > reciprocalPrecisionShift
            End If

            If addPolygon Then
                ' pOffsets records where each kept ring starts in allPoints and goes to the
                ' Polygon constructor as part start indices; appending in reverse flips Clipper's
                ' orientation back.
                pOffsets.Add(allPoints.Count)
                allPoints.AddRangeReverse(polyPoints)  'Add points in decreasing order
            End If
        Next

        ' If every ring was empty or dropped, Nothing is returned instead of an empty polygon.
        If allPoints.Count > 0 Then
            Return New Polygon(allPoints, pOffsets.ToArray())
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Follows the same steps and ring filter as ConvertClipperPointsToPolygon, but checks input
    ''' with the IsNullOrEmpty extension, presizes allPoints through the PointMs constructor, and
    ''' builds the result with Polygon.FromBuffersMutable from the offset list rather than an array.
    ''' </summary>
    Public Function ConvertClipperPointsToPolygon_MEMORYREUSE(mergedClip As List(Of List(Of IntPoint)), Optional filterTolerance As Double = Double.NaN, Optional precisionShift As Double = 1000) As Polygon
        If mergedClip.IsNullOrEmpty() Then Return Nothing

        Dim reciprocalPrecisionShift As Double = 1 / precisionShift

        Dim totalPoints As Integer = 0
        For Each clipPoints As List(Of IntPoint) In mergedClip
            If clipPoints IsNot Nothing Then
                totalPoints += clipPoints.Count + 1
            End If
        Next

        Dim allPoints As New PointMs(totalPoints)
        Dim polyPoints As New PointMs()
        Dim partOffsets As New List(Of Integer)


        For Each clipPoints As List(Of IntPoint) In mergedClip
            If clipPoints.Count = 0 Then Continue For
            polyPoints.Clear()

            If polyPoints.Capacity < clipPoints.Count Then
                polyPoints.Capacity = clipPoints.Count
            End If

            For i = 0 To clipPoints.Count - 1
                With clipPoints(i)
                    polyPoints.Add(.X * reciprocalPrecisionShift, .Y * reciprocalPrecisionShift)
                End With
            Next

            If Not Double.IsNaN(filterTolerance) Then
                polyPoints.FilterXY(filterTolerance)
            End If
            polyPoints.Add(polyPoints.First)

            Dim addPolygon As Boolean = True
            Dim area As Double = polyPoints.ComputeArea()
            ' The same area-to-perimeter limit applies, 0.001 at the default shift, and only to
            ' negatively oriented rings.
            If area < 0.0 Then
                'This is a wee thing that could choose whether or not to keep the polygons.
                'Min poly area is area*reciprocalPrecisionSHift**2 * precisionShift**2
                'Fold in preciions shift into total so this is simply total area
                Dim perimeter As Double = polyPoints.ComputeLength()
                Dim maxAreaRemoved As Double = Math.Abs(area / perimeter)
                addPolygon = maxAreaRemoved > reciprocalPrecisionShift
            End If

            If addPolygon Then
                partOffsets.Add(allPoints.Count)
                allPoints.AddRangeReverse(polyPoints)  ' Add points in decreasing order
            End If
        Next

        If allPoints.Count > 0 Then
            Return Polygon.FromBuffersMutable(allPoints, partOffsets)
        Else
            Return Nothing
        End If

    End Function

End Module
