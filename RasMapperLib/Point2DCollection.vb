''' <summary>
''' List of Point2D values with XY helpers.
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class Point2DCollection
    Inherits List(Of Point2D)

    Implements IComparer(Of Point2D)

    ''' <summary>
    ''' Axis labels and units carried with the data; no computation reads them, but
    ''' CloneP2DCollection copies them, and the named constructor and AssignNamesUnits set them.
    ''' </summary>
    Public XName, XUnits As String, YName, YUnits As String

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(capacity As Integer)
        MyBase.New(capacity)
    End Sub
    ''' <summary>
    ''' A null or empty list leaves the collection empty; otherwise capacity is set to the input
    ''' count before the points are copied.
    ''' </summary>
    Public Sub New(pts As IList(Of Point2D))
        If pts Is Nothing OrElse (pts.Count = 0) Then Exit Sub
        Me.Capacity = pts.Count
        Me.AddRange(pts)
    End Sub
    ''' <summary>
    ''' Each row of the 2D array becomes one point, with X taken from column xcol and Y from column
    ''' ycol.
    ''' </summary>
    Public Sub New(values As Single(,), xcol As Integer, ycol As Integer)
        AddRange(values, xcol, ycol)
    End Sub

    ''' <summary>
    ''' Data, if given, is parsed by AddRange(String), so it must be space-separated "x,y" tokens
    ''' like those ExportToCSV writes.
    ''' </summary>
    Public Sub New(XName As String, XUnits As String, YName As String, YUnits As String, Optional spaceAndCommaDelimetedData As String = "")
        Me.XName = XName : Me.XUnits = XUnits : Me.YName = YName : Me.YUnits = YUnits
        AddRange(spaceAndCommaDelimetedData)
    End Sub

    Public Sub AssignNamesUnits(XName As String, XUnits As String, YName As String, YUnits As String)
        Me.XName = XName : Me.XUnits = XUnits : Me.YName = YName : Me.YUnits = YUnits
    End Sub

    ''' <summary>
    ''' Builds one SegmentM per consecutive pair, so n points give n - 1 segments; e.g. three points
    ''' give segments 0-1 and 1-2, and fewer than two points give an empty list.
    ''' </summary>
    Public Function GetSegmentList() As List(Of SegmentM)
        Dim ls As New List(Of SegmentM)
        Dim p0, p1 As PointM
        p0 = New PointM() : p1 = New PointM()
        For i As Integer = 0 To Me.Count - 2
            p0.X = Me.Item(i).X : p0.Y = Me.Item(i).Y
            p1.X = Me.Item(i + 1).X : p1.Y = Me.Item(i + 1).Y
            ls.Add(New SegmentM(p0, p1))
        Next
        Return ls
    End Function
    Public Overloads Sub Add(x As Single, y As Single)
        MyBase.Add(New Point2D(x, y))
    End Sub
    ''' <summary>
    ''' The Double values are passed to the Single-typed Point2D constructor, so they are narrowed
    ''' to single precision.
    ''' </summary>
    Public Overloads Sub Add(x As Double, y As Double)
        MyBase.Add(New Point2D(x, y))
    End Sub

    ''' <summary>
    ''' Appends only when the point differs exactly from the current last point, so consecutive
    ''' duplicates are dropped while a repeat further back is still added; a point with NaN is
    ''' always appended because Equal is never True for it.
    ''' </summary>
    Public Sub AddNew(x As Single, y As Single)
        If Me.Count = 0 Then
            MyBase.Add(New Point2D(x, y))
        ElseIf Not (Me.Last.Equal(x, y)) Then
            MyBase.Add(New Point2D(x, y))
        End If
    End Sub

    Public Sub AddNew(pt As Point2D)
        If Me.Count = 0 Then
            MyBase.Add(pt)
        ElseIf Not (Me.Last.Equal(pt)) Then
            MyBase.Add(pt)
        End If
    End Sub

    ''' <summary>
    ''' Both endpoints go through AddNew, so chaining segments that share an endpoint stores that
    ''' endpoint once: (0,0)-(1,1) then (1,1)-(2,0) yields three points.
    ''' </summary>
    Public Sub AddNewSegment(ptA As Point2D, ptB As Point2D)

        AddNew(ptA)
        AddNew(ptB)
    End Sub

    ''' <summary>
    ''' Trims the ends, splits on single spaces and parses each token with the comma constructor; an
    ''' empty token from doubled spaces, or a token that is not a number pair, adds a point with NaN
    ''' coordinates.
    ''' </summary>
    Public Overloads Sub AddRange(spaceAndCommaDelimetedData As String)
        If (spaceAndCommaDelimetedData.Length = 0) Then Exit Sub
        For Each s As String In spaceAndCommaDelimetedData.Trim.Split(" ")
            Dim p As New Point2D(s)
            MyBase.Add(p)
        Next
    End Sub

    ''' <summary>
    ''' Reads count entries from the parallel arrays starting at offset; both arrays must hold at
    ''' least offset + count values.
    ''' </summary>
    Public Overloads Sub AddRange(x As Single(), y As Single(), offset As Integer, count As Integer)
        Dim i As Integer = offset
        For j As Integer = 0 To count - 1
            MyBase.Add(New Point2D(x(i), y(i)))
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' Skips null input and arrays that are not two-dimensional; GetUpperBound(0) + 1 is the number
    ''' of rows, and each row is added as one point.
    ''' </summary>
    Public Overloads Sub AddRange(values As Single(,), xcol As Integer, ycol As Integer)
        If values Is Nothing OrElse values.Rank <> 2 Then Exit Sub
        Me.Capacity = values.GetUpperBound(0) + 1
        For iRow As Integer = 0 To values.GetUpperBound(0)
            Add(values(iRow, xcol), values(iRow, ycol))
        Next
    End Sub
    ''' <summary>
    ''' Removes everything from the given index to the end of the list.
    ''' </summary>
    Public Overloads Sub RemoveRange(ByVal indexToStartRemoving As Int32)
        Me.RemoveRange(indexToStartRemoving, Me.Count - indexToStartRemoving)
    End Sub

    ''' <summary>
    ''' Copies the labels and each point into a new collection; Point2D is a structure, so later
    ''' edits to either collection do not affect the other.
    ''' </summary>
    Public Function CloneP2DCollection() As Point2DCollection
        Dim s As New Point2DCollection(XName, XUnits, YName, YUnits)
        s.Capacity = Me.Count
        For Each pt In Me
            s.Add(pt)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Item returns a copy of the Point2D structure, so the changed copy must be written back
    ''' through Item; the other Assign, AddTo, Translate and Ratio methods follow the same
    ''' read-modify-write pattern.
    ''' </summary>
    Public Sub AssignX(index As Integer, x As Single)
        Dim pt = Me.Item(index)
        pt.X = x
        Me.Item(index) = pt
    End Sub

    Public Sub AssignY(index As Integer, y As Single)
        Dim pt = Me.Item(index)
        pt.Y = y
        Me.Item(index) = pt
    End Sub
    Public Sub AssignXY(index As Integer, x As Single, y As Single)
        Dim pt = Me.Item(index)
        pt.X = x
        pt.Y = y
        Me.Item(index) = pt
    End Sub

    Public Sub AddToX(index As Integer, x As Single)
        Dim pt = Me.Item(index)
        pt.X += x
        Me.Item(index) = pt
    End Sub

    Public Sub AddToY(index As Integer, y As Single)
        Dim pt = Me.Item(index)
        pt.Y += y
        Me.Item(index) = pt
    End Sub
    ''' <summary>
    ''' Shifts every point by (dX, dY) in place.
    ''' </summary>
    Public Sub Translate(dX As Single, dY As Single)
        For i As Integer = 0 To Me.Count - 1
            Dim pt = Me.Item(i)
            pt.X += dX
            pt.Y += dY
            Me.Item(i) = pt
        Next
    End Sub
    Public Sub RatioX(ratio As Single)
        For i As Integer = 0 To Me.Count - 1
            Dim pt = Me.Item(i)
            pt.X *= ratio
            Me.Item(i) = pt
        Next
    End Sub
    Public Sub RatioY(ratio As Single)
        For i As Integer = 0 To Count - 1
            Dim pt = Item(i)
            pt.Y *= ratio
            Item(i) = pt
        Next
    End Sub

    ''' <summary>
    ''' Always reallocates both arrays to Count, discarding their previous contents; an empty
    ''' collection yields zero-length arrays.
    ''' </summary>
    Public Sub GetXYVals(ByRef xVals As Single(), ByRef yVals As Single())
        ReDim xVals(Me.Count - 1)
        ReDim yVals(Me.Count - 1)
        For i As Integer = 0 To Me.Count - 1
            xVals(i) = Me.Item(i).X
            yVals(i) = Me.Item(i).Y
        Next
    End Sub
    ''' <summary>
    ''' Replaces the contents with points at X = 0 whose Y steps from minY toward maxY. Example: 0
    ''' to 10 with count 3 gives Y = 0, 5, 10.
    ''' </summary>
    Public Sub CreateEvenIntervalY(minY As Single, maxY As Single, count As Integer, tol As Single)
        Dim currY As Single = minY, tempStep As Single
        tempStep = (maxY - minY) / (count - 1)
        Me.Clear()
        ' When minY equals maxY the step is zero, so a single point at minY is stored.
        If tempStep = 0 Then Me.Add(0, currY) : Exit Sub
        ' When the even step would be finer than tol, tol becomes the step and points are added
        ' until Y passes maxY, so the last Y exceeds maxY: 0 to 1 with count 11 and tol 0.5 gives
        ' 0, 0.5, 1, 1.5.
        If tempStep < tol Then
            Me.Add(0, currY)
            Do
                currY += tol
                Me.Add(0, currY)
            Loop Until currY > maxY
            Exit Sub
        End If
        For i As Integer = 0 To count - 1
            Me.Add(0, currY)
            currY += tempStep
        Next
    End Sub

    Public Function ExportToCSV() As String
        Return ExportToCSV("", "")
    End Function
    ''' <summary>
    ''' Writes each point as "x,y" in the invariant culture, joined by single spaces, e.g. "0,1
    ''' 2,3", which is the format AddRange(String) reads.
    ''' </summary>
    Public Function ExportToCSV(xFormat As String, yFormat As String) As String
        Dim s As New System.Text.StringBuilder
        For i As Integer = 0 To Me.Count - 1
            s.Append(Me.Item(i).ConvertToCSV(xFormat, yFormat))
            If i < Me.Count - 1 Then s.Append(" ")
        Next
        Return s.ToString
    End Function
    ''' <summary>
    ''' Writes X into row 0 and Y into row 1 of the array, in columns offset through offset + Count
    ''' - 1; the array is not resized, so the caller must size its second dimension.
    ''' </summary>
    Public Sub ExportToArray(offset As Integer, xy(,) As Single)
        Dim i As Integer = offset
        For j As Integer = 0 To Me.Count - 1
            Dim pt = Me.Item(j)
            xy(0, i) = pt.X
            xy(1, i) = pt.Y
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Reuses arrays whose length already equals Count and reallocates them otherwise.
    ''' </summary>
    Public Sub ExportToArrays(ByRef x As Single(), ByRef y As Single())
        If x Is Nothing OrElse x.Count <> Me.Count Then ReDim x(Me.Count - 1)
        If y Is Nothing OrElse y.Count <> Me.Count Then ReDim y(Me.Count - 1)
        For i As Integer = 0 To Me.Count - 1
            Dim pt = Me.Item(i)
            x(i) = pt.X
            y(i) = pt.Y
        Next
    End Sub
    ''' <summary>
    ''' Reallocates an array only when it is shorter than offset + Count; ReDim without Preserve
    ''' clears it, so values stored before offset are lost in that case, while longer arrays keep
    ''' their extra entries.
    ''' </summary>
    Public Sub ExportToArrays(offset As Integer, ByRef x As Single(), ByRef y As Single())
        If x Is Nothing OrElse (x.Count < Me.Count + offset) Then ReDim x(offset + Me.Count - 1)
        If y Is Nothing OrElse (y.Count < Me.Count + offset) Then ReDim y(offset + Me.Count - 1)
        For i As Integer = 0 To Me.Count - 1
            Dim pt = Me.Item(i)
            x(offset + i) = pt.X
            y(offset + i) = pt.Y
        Next
    End Sub
    ''' <summary>
    ''' Skips undefined points (NaN in X or Y); if no defined point remains, the start value is
    ''' unchanged and NaN is returned. MinX, MaxY and MinY follow the same rule.
    ''' </summary>
    Public Function MaxX() As Single
        Dim tV As Single = Single.MinValue
        For Each pt In Me
            If (Not pt.IsUndefined) AndAlso (pt.X > tV) Then tV = pt.X
        Next
        If (tV > Single.MinValue) Then Return tV
        Return Single.NaN

    End Function
    Public Function MinX() As Single
        Dim tV As Single = Single.MaxValue
        For Each pt In Me
            If (Not pt.IsUndefined) AndAlso (pt.X < tV) Then tV = pt.X
        Next
        If (tV < Single.MaxValue) Then Return tV
        Return Single.NaN
    End Function
    Public Function MaxY() As Single
        Dim tV As Single = Single.MinValue
        For Each pt In Me
            If (Not pt.IsUndefined) AndAlso (pt.Y > tV) Then tV = pt.Y
        Next
        If (tV > Single.MinValue) Then Return tV
        Return Single.NaN
    End Function

    Public Function MinY() As Single
        Dim tV As Single = Single.MaxValue
        For Each pt In Me
            If (Not pt.IsUndefined) AndAlso (pt.Y < tV) Then tV = pt.Y
        Next
        If (tV < Single.MaxValue) Then Return tV
        Return Single.NaN
    End Function

    ''' <summary>
    ''' Rise over run of the segment ending at index, so index must be at least 1; equal X values
    ''' give an infinite or NaN result. Example: (0,0) and (2,4) give Slope(1) = 2.
    ''' </summary>
    Public Function Slope(index As Integer) As Single
        Return (Me.Item(index).Y - Me.Item(index - 1).Y) / (Me.Item(index).X - Me.Item(index - 1).X)
    End Function
    ''' <summary>
    ''' Run over rise, the reciprocal of Slope for the same segment.
    ''' </summary>
    Public Function InverseSlope(index As Integer) As Single
        Return (Me.Item(index).X - Me.Item(index - 1).X) / (Me.Item(index).Y - Me.Item(index - 1).Y)
    End Function

    ''' <summary>
    ''' List.Sort is not stable, so points with equal X may change their relative order.
    ''' </summary>
    Public Sub SortX()
        Me.Sort(AddressOf Point2D.CompareX)
    End Sub

    Public Sub SortY()
        Me.Sort(AddressOf Point2D.CompareY)
    End Sub
    ''' <summary>
    ''' The flags are passed as literals, so VB hands temporary copies to the ByRef parameters, and
    ''' the before-start and past-end results are discarded.
    ''' </summary>
    Public Function Query(xVal As Single) As Single
        Return Query(xVal, False, False)
    End Function

    ''' <summary>
    ''' Scans from the start for the first point whose X exceeds xVal and interpolates against the
    ''' point before it, so points must be in ascending X. Example: (0,0),(10,20) and xVal 5 give
    ''' 10.
    ''' </summary>
    Public Function Query(xVal As Single, ByRef beforeStart As Boolean, ByRef exceededFinal As Boolean) As Single

        exceededFinal = False
        beforeStart = False

        For i As Integer = 0 To Me.Count - 1
            Dim pt = Me.Item(i)
            ' The test is strict, so an xVal equal to a point's X is bracketed by that point and
            ' the next, and interpolation returns that point's Y; an xVal equal to the last X
            ' falls through to the past-end case.
            If xVal < pt.X Then
                'Return the YValue of the first point
                If (i = 0) Then
                    beforeStart = True
                    Return pt.Y
                End If

                'Return the YValue of the selected 
                '  station interpolated against the 
                '  prior point
                Dim ptB4 = Me.Item(i - 1)
                Return YBetweenPoints(xVal, ptB4, pt)

            End If
        Next

        'Reaches here if the value was not between
        '  any of the values - return last y
        exceededFinal = True
        ' On an empty collection, Last throws InvalidOperationException.
        Return Me.Last.Y

    End Function

    ''' <summary>
    ''' Interpolates linearly between two points; it throws ArgumentException when station lies
    ''' outside [firstPt.X, secondPt.X], and two points with equal X make the slope infinite or NaN.
    ''' </summary>
    Public Shared Function YBetweenPoints(station As Single, firstPt As Point2D, secondPt As Point2D) As Single
        If station < firstPt.X OrElse station > secondPt.X Then Throw New System.ArgumentException
        Dim slope = (secondPt.Y - firstPt.Y) / (secondPt.X - firstPt.X)
        Dim delX = station - firstPt.X
        Return firstPt.Y + slope * delX
    End Function
    ''' <summary>
    ''' Uses the same scan and bracketing as Query, but if either bracketing Y is -9999, -9999 is
    ''' returned instead of an interpolated value. The before-start and past-end cases return the
    ''' end point's Y unchanged, and there is no range check like the one in YBetweenPoints.
    ''' </summary>
    Public Function QueryWithNodataAwareness(xVal As Single, ByRef beforeStart As Boolean, ByRef exceededFinal As Boolean) As Single
        Dim i As Integer
        Dim pt As Point2D

        exceededFinal = False
        beforeStart = False

        For i = 0 To Count - 1
            pt = Me.Item(i)
            If xVal < pt.X Then
                'Return the YValue of the first point
                If (i = 0) Then
                    beforeStart = True
                    Return pt.Y
                End If

                'Return the YValue of the selected 
                '  station interpolated against the 
                '  prior point
                Dim ptB4 As Point2D = Me.Item(i - 1)
                If ptB4.Y = -9999 OrElse pt.Y = -9999 Then Return -9999
                Dim slope = (pt.Y - ptB4.Y) / (pt.X - ptB4.X)
                Dim delX = xVal - ptB4.X
                Return ptB4.Y + slope * delX
            End If
        Next

        'Reaches here if the value was not between
        '  any of the values - return last y
        exceededFinal = True
        Return Me.Last.Y
    End Function

    ''' <summary>
    '''  If the query station is past the end of the point collection
    '''  then the curve will be extrapolated using the last point
    '''  and the slope factor.  The additional value will be computed
    '''  extrapolationFactor * (queryX - lastX)
    '''  The extrapolationFactor is normally the slope of the line
    '''  between the last two points in the collection. Return value is
    '''  lastY + ((queryX - lastX) * ExtrapolationFactor)
    ''' </summary>
    ''' <param name="xInput"></param>
    ''' <param name="extrapolationFactor"></param>
    ''' <remarks></remarks>
    Public Function QueryWithLinearExtrapolation(xInput As Single, extrapolationFactor As Single) As Single
        Dim beforeStart As Boolean, exceeded As Boolean

        ' Points before the first X are not supported and raise NotImplementedException. Past the
        ' end, the last Y is extended along extrapolationFactor: points (0,0),(10,20), factor 2
        ' and xInput 15 give 20 + 5 * 2 = 30, and an xInput equal to the last X adds nothing.
        Dim y = Me.Query(xInput, beforeStart, exceeded)
        If beforeStart Then Throw New System.NotImplementedException
        If exceeded Then
            Dim lastX = Me.Last.X
            Dim delX = xInput - lastX
            y += delX * extrapolationFactor
        End If
        Return y
    End Function
    ''' <summary>
    ''' Swaps X and Y of every point in place.
    ''' </summary>
    Public Sub InvertXY()
        For i As Integer = 0 To Me.Count - 1
            Dim pt = Me.Item(i)
            Me.Item(i) = New Point2D(pt.Y, pt.X)
        Next
    End Sub
    ''' <summary>
    ''' Returns a new collection of the points kept by FilterKeepList, in ascending index order;
    ''' when indexBuffer is given, it is cleared and left holding those indexes for the caller.
    ''' </summary>
    Public Function Filter(filterTol As Single, Optional indexBuffer As List(Of Integer) = Nothing) _
        As Point2DCollection
        Dim ndx As List(Of Integer)
        If (indexBuffer Is Nothing) Then ndx = New List(Of Integer) Else ndx = indexBuffer
        FilterKeepList(filterTol, ndx)
        Dim filteredPIs As New Point2DCollection
        filteredPIs.Capacity = ndx.Count
        For i As Integer = 0 To ndx.Count - 1
            filteredPIs.Add(Me.Item(ndx(i)))
        Next
        Return filteredPIs
    End Function

    ''' <summary>
    ''' Works like Filter but uses the variant whose outermost split is computed in Double.
    ''' </summary>
    Public Function Filter_UPSCALEDOUBLE(filterTol As Single, Optional indexBuffer As List(Of Integer) = Nothing) _
        As Point2DCollection
        Dim ndx As List(Of Integer)
        If (indexBuffer Is Nothing) Then ndx = New List(Of Integer) Else ndx = indexBuffer
        FilterKeepList_UPSCALEDOUBLE(filterTol, ndx)
        Dim filteredPIs As New Point2DCollection
        filteredPIs.Capacity = ndx.Count
        For i As Integer = 0 To ndx.Count - 1
            filteredPIs.Add(Me.Item(ndx(i)))
        Next
        Return filteredPIs
    End Function

    ''' <summary>
    ''' Seeds the list with the end indexes, which are kept whenever present, lets the recursion add
    ''' interior indexes in depth-first order, then sorts them. A single point gives [0]; an empty
    ''' collection gives an empty list, and the recursive call does nothing because last - first is
    ''' -1.
    ''' </summary>
    Public Sub FilterKeepList(filterTol As Single, indexes As List(Of Integer))
        indexes.Clear()
        Dim iFirst = 0, iLast = Me.Count - 1
        If (Me.Count > 0) Then indexes.Add(iFirst)
        If (Me.Count > 1) Then indexes.Add(iLast)
        FilterDouglasPeucker(iFirst, iLast, filterTol, indexes)
        indexes.Sort()
    End Sub

    ''' <summary>
    ''' Only the outermost split runs in the Double routine; its recursive calls go to
    ''' FilterDouglasPeucker, which works in Single.
    ''' </summary>
    Public Sub FilterKeepList_UPSCALEDOUBLE(filterTol As Single, indexes As List(Of Integer))
        indexes.Clear()
        Dim iFirst = 0, iLast = Me.Count - 1
        If (Me.Count > 0) Then indexes.Add(iFirst)
        If (Me.Count > 1) Then indexes.Add(iLast)
        FilterDouglasPeucker_UPSCALEDOUBLE(iFirst, iLast, filterTol, indexes)
        indexes.Sort()
    End Sub

    ''' <summary>
    ''' Works like the other FilterKeepList overload but returns a new list.
    ''' </summary>
    Public Function FilterKeepList(filterTol As Single) As List(Of Integer)
        Dim indexes As New List(Of Integer)
        Dim iFirst = 0, iLast = Me.Count - 1
        If (Me.Count > 0) Then indexes.Add(iFirst)
        If (Me.Count > 1) Then indexes.Add(iLast)
        FilterDouglasPeucker(iFirst, iLast, filterTol, indexes)
        indexes.Sort()
        Return indexes
    End Function

    ''' <summary>
    ''' Douglas-Peucker line simplification.
    ''' Adds the indexes of the points between first and last that are kept.
    ''' </summary>
    ''' <param name="first"></param>
    ''' <param name="last"></param>
    ''' <param name="Tolerance"></param>
    ''' <param name="keepIndex"></param>
    ''' <remarks></remarks>
    Private Sub FilterDouglasPeucker(first As Integer, last As Integer, Tolerance As Single, keepIndex As List(Of Integer))
        ' Needs at least one interior point; adjacent indexes end the recursion.
        If (last - first) > 1 Then
            'there are more points between the first and last of the route so continue simplifying

            Dim bestIndex = 0, bestDist As Single = 0

            ' These hold the end points themselves, not their indexes.
            Dim iLast = Me.Item(last), iFirst = Me.Item(first)
            ' Chord length, used as the divisor below. If the end points coincide, it is zero and
            ' the numerator is also zero for every q, so each distance is NaN, no point beats
            ' bestDist, and only the ends are kept.
            Dim lastToFirstDist = (iFirst.DistanceTo(iLast))

            ' find the furtherst point from the line between first and last, which is the best candidate for insertion.
            For q As Integer = first + 1 To last - 1
                Dim q_pt = Me.Item(q)
                ' The numerator is the shoelace determinant of triangle (first, last, q), which is
                ' twice its area; dividing by the base gives q's perpendicular distance to the
                ' line through the ends. Example: first (0,0), last (4,0) and q (2,3) give 12 / 4
                ' = 3.
                Dim q_dist As Single = Math.Abs(iFirst.X * iLast.Y + iLast.X * q_pt.Y + q_pt.X * iFirst.Y - iLast.X * iFirst.Y - q_pt.X * iLast.Y - iFirst.X * q_pt.Y) / lastToFirstDist
                ' The comparison is strict and starts from zero, so ties keep the earliest index
                ' and points exactly on the chord are never chosen.
                If q_dist > bestDist Then
                    bestDist = q_dist
                    bestIndex = q
                End If
            Next
            ' Keeps the farthest point when it lies beyond Tolerance, in coordinate units, and
            ' recurses on both halves, which share bestIndex as an end.
            If bestDist > Tolerance Then
                keepIndex.Add(bestIndex)
                FilterDouglasPeucker(first, bestIndex, Tolerance, keepIndex)
                FilterDouglasPeucker(bestIndex, last, Tolerance, keepIndex)
            End If
        End If
    End Sub

    Private Sub FilterDouglasPeucker_UPSCALEDOUBLE(first As Integer, last As Integer, Tolerance As Single, keepIndex As List(Of Integer))
        If (last - first) > 1 Then 'there are more points between the first and last of the route so continue simplifying

            Dim bestIndex = 0, bestDist As Single = 0

            Dim iLast = Me.Item(last), iFirst = Me.Item(first)
            Dim iFirst_x As Double = iFirst.X
            Dim iFirst_y As Double = iFirst.Y
            Dim iLast_x As Double = iLast.X
            Dim iLast_y As Double = iLast.Y

            Dim pt_first As New PointM(iFirst_x, iFirst_y)
            Dim pt_last As New PointM(iLast_x, iLast_y)
            Dim lastToFirstDist = pt_first.DistanceTo(pt_last)

            ' find the furtherst point from the line between first and last, which is the best candidate for insertion.
            For q As Integer = first + 1 To last - 1
                Dim q_pt = Me.Item(q)
                Dim q_x As Double = q_pt.X
                Dim q_y As Double = q_pt.Y
                ' Uses the same determinant as the Single routine, but with coordinates widened to
                ' Double first, so products of large coordinates lose less precision.
                Dim q_dist As Double = Math.Abs(iFirst_x * iLast_y + iLast_x * q_y + q_x * iFirst_y - iLast_x * iFirst_y - q_x * iLast_y - iFirst_x * q_y) / lastToFirstDist
                If q_dist > bestDist Then
                    ' Narrowed back to Single for the comparison with Tolerance.
                    bestDist = CSng(q_dist)
                    bestIndex = q
                End If
            Next
            If bestDist > Tolerance Then
                keepIndex.Add(bestIndex)
                FilterDouglasPeucker(first, bestIndex, Tolerance, keepIndex)
                FilterDouglasPeucker(bestIndex, last, Tolerance, keepIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Debug.Print is compiled only into debug builds, so nothing is written in release builds.
    ''' </summary>
    Public Sub DebugPrint()
        For i As Integer = 0 To Me.Count - 1
            Debug.Print(Me.Item(i).ToString)
        Next
    End Sub

    ''' <summary>
    ''' Clamps to the end Y values outside the X range, then binary-searches by X with this
    ''' collection as the comparer, so points must be sorted by ascending X; on an empty collection
    ''' First throws InvalidOperationException. Example: (0,0),(10,20) and x 2.5: the search misses,
    ''' Not gives index 1, frac = (10 - 2.5) / 10 = 0.75, and the result is 0 * 0.75 + 20 * 0.25 =
    ''' 5.
    ''' </summary>
    Public Function InterpolateY(x As Double) As Double
        If x <= Me.First.X Then Return Me.First.Y
        If x >= Me.Last.X Then Return Me.Last.Y

        Dim fakePoint As New Point2D(x, 0)
        Dim idx As Integer = Me.BinarySearch(fakePoint, Me)
        ' A positive result is an exact X match, and that point's Y is returned directly.
        If idx > 0 Then Return Me(idx).Y
        ' A miss returns the bitwise complement of the first index whose X is greater, so Not
        ' recovers it; that point and its predecessor bracket x.
        idx = Not idx
        ' frac is the weight of the earlier point: 1 at its X and 0 at the later point's X.
        Dim frac As Double = (Me(idx).X - x) / (Me(idx).X - Me(idx - 1).X)
        Return Me(idx - 1).Y * frac + Me(idx).Y * (1 - frac)

    End Function

    ''' <summary>
    ''' Intersects the infinite line through a and b with the line through each consecutive pair of
    ''' points; results are not limited to either segment's extent, and parallel pairs are skipped.
    ''' </summary>
    Public Function GetPointsOfIntersection(a As Point2D, b As Point2D) As List(Of PointM)
        Dim ls As New List(Of PointM)
        Dim segA As SegmentM = New SegmentM(a, b)

        For i As Integer = 0 To Count - 2 'number of line segments = number of points -1
            Dim segB As New SegmentM(Me(i), Me(i + 1))
            Dim pt = LineM.LineLineIntersection(segA, segB)
            ' Parallel or collinear pairs produce infinite or NaN coordinates; because the check
            ' runs after narrowing to Single, Double results too large for Single are skipped as
            ' well.
            If Single.IsInfinity(CType(pt.X, Single)) _
                OrElse Single.IsNaN(CType(pt.X, Single)) OrElse
                Single.IsInfinity(CType(pt.Y, Single)) OrElse
                Single.IsNaN(CType(pt.Y, Single)) Then Continue For
            ls.Add(pt)
        Next

        Return ls

    End Function

    ''' <summary>
    ''' Orders by X only; InterpolateY passes this collection as the comparer for BinarySearch.
    ''' </summary>
    Public Function Compare(a As Point2D, b As Point2D) As Integer Implements IComparer(Of Point2D).Compare
        If (a.X < b.X) Then Return -1
        If (a.X = b.X) Then Return 0
        Return 1
    End Function
    Public Function AreaUnderCurveNormalized() As Single
        Dim minYValue = Me.MinY
        Throw New NotImplementedException
    End Function

    Public Sub ToImmediateWindow(Optional headerline As String = "")

        ' The header line is printed only when it is not null or empty.
        If (String.IsNullOrEmpty(headerline) = False) Then Debug.Print(headerline)

        For i As Integer = 0 To Me.Count - 1
            Debug.Print(Me.Item(i).ConvertToCSV)
        Next

    End Sub

    ''' <summary>
    ''' Summarises the collection by its count, e.g. "(3 Points)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "(" & Me.Count.ToString & " Points)"
    End Function
End Class
