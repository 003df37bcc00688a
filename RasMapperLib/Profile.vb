Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Station/elevation points with X as station and Y as elevation. Most methods assume stations
''' ascend in list order.
''' </summary>
<ComVisible(False)> _
Public Class Profile
    Inherits Point2DCollection

    Public Sub New(ByVal XUnits As String, ByVal YUnits As String)
        MyBase.New("Station", XUnits, "Elevation", YUnits, "")
    End Sub

    Public Sub New(ByVal XUnits As String, ByVal YUnits As String, ByVal spaceAndCommaDelimetedData As String)
        MyBase.New("Station", XUnits, "Elevation", YUnits, spaceAndCommaDelimetedData)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    ''' <summary>
    ''' Cut line the profile lies along (RASXS.GetProfile sets it). Its stations are read as the
    ''' distance along this line from its start.
    ''' </summary>
    Public Property MainCutLine As Polyline

    ''' <summary>Length of the cut line from end to end.</summary>
    Public Function GetObsveredXSEndToEndDistanceFromInterpolatedPoint(pt As PointM) As Double
        Return MainCutLine.CumulativeSegmentLengths().Last()
    End Function

    ''' <summary>Elevation of the profile at the station of the cut line's point nearest pt.</summary>
    Public Function GetHeightOnLeafs(pt As PointM) As Double
        Return InterpolateY(MainCutLine.DistanceAlong(MainCutLine.NearestPointOnPolyline(pt)))
    End Function

    ''' <summary>Distance from pt to the cut line.</summary>
    Public Function GetDistanceOnLeaf(pt As PointM) As Double
        Return BreakLine.Offset(MainCutLine, pt)
    End Function

    Public Overloads Function MinElevation() As Single
        Return MinY()
    End Function

    Public Overloads Function MaxElevation() As Single
        Return MaxY()
    End Function

    ''' <summary>
    ''' Returns 0 for an empty profile and LastStation minus FirstStation otherwise, which is also 0
    ''' for a single point.
    ''' </summary>
    Public Overloads Function Length() As Single
        If Me.Count = 0 Then
            Return 0
        Else
            Return Me.LastStation() - Me.FirstStation()
        End If
    End Function

    Public Function FirstStation() As Single
        Return Me(0).X
    End Function

    Public Function LastStation() As Single
        Return Me(Me.Count - 1).X
    End Function

#Region " Copy "

    ''' <summary>
    ''' Copy the subsection of this profile between the min and max X values (inclusive) into the passed profile object.
    ''' </summary>
    Public Function CopyRange(ByVal minX As Single, ByVal maxX As Single, ByVal profile As Profile) As Boolean
        ' Points are appended to the passed profile, so any points it already holds are kept.
        ' Stations are assumed ascending.
        Dim origProfileCount As Integer = profile.Count

        If Me.Count > 0 Then
            If Me(0).X >= minX Then profile.Add(Me(0))

            For i As Integer = 1 To Me.Count - 1
                ' dx cannot be zero here because minX lies strictly between the two stations. A
                ' point exactly at minX is added by the next branch instead.
                If Me(i - 1).X < minX AndAlso Me(i).X > minX Then
                    ' Create an interpolated point and add it.
                    Dim dy As Single = Me(i).Y - Me(i - 1).Y
                    Dim dx As Single = Me(i).X - Me(i - 1).X
                    Dim y As Single = Me(i - 1).Y + (dy / dx) * (minX - Me(i - 1).X)

                    profile.Add(minX, y)
                End If
                If Me(i).X >= minX AndAlso Me(i).X <= maxX Then
                    ' Point is in range, add it.
                    profile.Add(Me(i))
                ElseIf Me(i).X > maxX Then
                    If Me(i - 1).X < maxX Then
                        ' Create an interpolated point and add it as the last point.
                        Dim dy As Single = Me(i).Y - Me(i - 1).Y
                        Dim dx As Single = Me(i).X - Me(i - 1).X
                        Dim y As Single = Me(i - 1).Y + (dy / dx) * (maxX - Me(i - 1).X)

                        profile.Add(maxX, y)
                    End If
                    ' The first station beyond maxX ends the copy; later points are never checked.
                    Exit For
                End If
            Next
        End If

        ' Return true if indeed data was copied.
        Return (profile.Count > origProfileCount)
    End Function

    Public Function Clone() As Profile
        Dim newP As New Profile(Me.XUnits, Me.YUnits)
        newP.Capacity = Me.Count
        For Each pt As Point2D In Me
            newP.Add(pt)
        Next
        Return newP
    End Function

    Public Function CloneDedupe(Optional minDXDY As Double = 0.000001) As Profile
        Dim newP As New Profile(Me.XUnits, Me.YUnits)
        newP.Capacity = Me.Count

        ' Starting at negative infinity makes the first point always kept. Each point is compared
        ' with the point just before it in the source, whether or not that point was kept.
        Dim prevPt As New Point2D(Single.NegativeInfinity, Single.NegativeInfinity)
        For Each pt In Me
            If Math.Abs(pt.X - prevPt.X) > minDXDY OrElse Math.Abs(pt.Y - prevPt.Y) > minDXDY Then
                newP.Add(pt)
            End If
            prevPt = pt
        Next

        Return newP
    End Function

#End Region

    Public Function AsPolyline() As Polyline
        Dim pts As New PointMs
        For i As Integer = 0 To Me.Count - 1
            pts.Add(Me(i).ToPointM)
        Next
        Return New Polyline(pts)
    End Function

#Region " Stream "

    ''' <summary>
    ''' Writes X,Y pairs interleaved in one flat Single array; units are not written.
    ''' </summary>
    Public Sub Stream(ByVal bw As BinaryWriter)
        Dim buf(Me.Count * 2 - 1) As Single
        For i As Integer = 0 To Me.Count - 1
            buf(i * 2) = Me(i).X
            buf(i * 2 + 1) = Me(i).Y
        Next
        Utility.Systems.Pipe.WriteArray(bw, buf)
    End Sub

    Public Shared Function Stream(ByVal br As BinaryReader) As Profile
        Dim buf() As Single = Utility.Systems.Pipe.ReadArray(Of Single)(br)
        ' A stream with no values reads back as Nothing, not as an empty profile.
        If buf.Count = 0 Then Return Nothing

        Dim pts(CInt(buf.Count / 2) - 1) As Point2D
        For i = 0 To pts.Count - 1
            pts(i) = New Point2D(buf(i * 2), buf(i * 2 + 1))
        Next
        Dim prof As New Profile(pts.Count)
        prof.AddRange(pts)

        Return prof
    End Function

#End Region

    Public Sub SortByStation()
        MyBase.SortX()
    End Sub

#Region " Adjust Stationing "

    Public Sub AdjustStationing(ByVal dx As Single)
        For i As Integer = 0 To Me.Count - 1
            Me(i) = New Point2D(Me(i).X + dx, Me(i).Y)
        Next
    End Sub

    Public Sub AdjustToZeroStationing()
        ' First throws on an empty profile. Example: a first station of 125 shifts every station
        ' by -125.
        Dim curStart As Single = Me.First.X
        If curStart = 0 Then Exit Sub

        AdjustStationing(-1 * curStart)
    End Sub

#End Region

#Region " Fill Area, Wetted Perimeter "

    ''' <summary>
    ''' Compute the area of this profile below the given elevation.
    ''' Trapezoidal integration at each range of 2 coordinates
    ''' </summary>
    Public Function FillArea(ByVal elevation As Single) As Single
        ' Each segment adds the wetted area between its two points. Points at or above the
        ' elevation add no depth, and an undefined point drops both segments that touch it.
        Dim area As Single = 0
        For i As Integer = 1 To Me.Count - 1
            Dim prevPt As Point2D = Me(i - 1)
            Dim thisPt As Point2D = Me(i)

            If prevPt.IsUndefined OrElse thisPt.IsUndefined Then
                Continue For
            End If

            Dim dx As Single = thisPt.X - prevPt.X
            Dim prevDz As Single = elevation - prevPt.Y
            Dim dz As Single = elevation - thisPt.Y

            If prevDz > 0 AndAlso dz > 0 Then
                ' Regular trapezoid.
                area += dx * 0.5F * (prevDz + dz)
            ElseIf prevDz > 0 Then
                ' Only the start point is below the elevation. Add the wetted triangle.
                area += prevDz * 0.5F * dx * prevDz / (thisPt.Y - prevPt.Y)
            ElseIf dz > 0 Then
                ' Only the end point is below the elevation. Add the wetted triangle.
                area += dz * 0.5F * dx * dz / (prevPt.Y - thisPt.Y)
            End If
        Next

        Return area
    End Function

    ''' <summary>
    ''' Compute the wetted perimeter in this profile at the given elevation.
    ''' </summary>
    ''' <param name="elevation">The elevation at which wetted perimeter is computed.</param>
    ''' <returns>Wetted perimeter.</returns>
    Public Function WettedPerimeter(ByVal elevation As Single) As Single
        ' Summed in Double and returned as Single.
        Dim wp As Double = 0
        Dim seg As SegmentM
        For i As Integer = 1 To Me.Count - 1
            If Me(i - 1).IsUndefined Then
                Continue For
            End If
            If Me(i).IsUndefined Then
                Continue For
            End If
            seg.A.Assign(Me(i - 1).X, Me(i - 1).Y)
            seg.B.Assign(Me(i).X, Me(i).Y)

            ' A segment that only touches the elevation adds nothing. So the partial branch below
            ' never sees a horizontal segment, and interpolating at the elevation is always
            ' defined.
            If seg.MinY >= elevation Then Continue For

            If seg.MaxY < elevation Then
                ' The segment is fully under the elevation level. Accumulate the entire length.
                wp += seg.Length
            Else
                ' The segment is partially under the elevation level. Accumulate the length till elevation.
                Dim int As Double = seg.InterpolatedX(elevation)
                ' Measures from the submerged end to where the segment crosses the elevation. If
                ' the other end lies exactly at the elevation, the full length is counted.
                If seg.A.Y < elevation Then
                    wp += seg.A.DistanceTo(int, elevation)
                Else
                    wp += seg.B.DistanceTo(int, elevation)
                End If
            End If
        Next

        Return CSng(wp)
    End Function

#End Region

    Public Function GetSubsectionProfileRespectBounds(ByVal startStation As Single, ByVal endStation As Single) As Profile
        Dim prof As New Profile

        If startStation < Me.FirstStation() Then
            prof.Add(Me.First())
        Else
            prof.Add(New Point2D(startStation, Me.Query(startStation)))
        End If

        ' Index 0 and the last index are skipped here because the bounds branches above and below
        ' already cover the profile ends.
        For i As Integer = 1 To Me.Count - 2
            If Me(i).X >= startStation AndAlso Me(i).X <= endStation Then
                prof.Add(Me(i))
            End If
        Next

        If endStation > Me.LastStation() Then
            prof.Add(Me.Last())
        Else
            prof.Add(New Point2D(endStation, Me.Query(endStation)))
        End If

        Return prof
    End Function

    ''' <summary>
    ''' Find the highest elevation in the subsection of this profile between the given section stations.
    ''' </summary>
    Public Function GetHighestElevInSubsection(ByVal startStation As Single, ByVal endStation As Single) As Single
        ' Bounds outside the profile are not queried; the end points are then taken by the loop
        ' when in range. If no bound or point falls in range, Single.MinValue is returned.
        Dim maxElev As Single = Single.MinValue
        If startStation >= Me.FirstStation() Then
            Dim startElev As Single = Me.Query(startStation)
            If startElev > maxElev Then maxElev = startElev
        End If

        If endStation <= Me.LastStation() Then
            Dim endElev As Single = Me.Query(endStation)
            If endElev > maxElev Then maxElev = endElev
        End If

        For i As Integer = 0 To Me.Count - 1
            If Me(i).X >= startStation AndAlso Me(i).X <= endStation Then
                Dim elev As Single = Me(i).Y
                If elev > maxElev Then maxElev = elev
            End If
        Next

        Return maxElev
    End Function

    ''' <summary>
    ''' Find the lowest elevation in the subsection of this profile between the given section stations.
    ''' </summary>
    Public Function GetLowestElevInSubsection(ByVal startStation As Single, ByVal endStation As Single) As Single
        ' Bounds outside the profile are not queried; the end points are then taken by the loop
        ' when in range. If no bound or point falls in range, Single.MaxValue is returned.
        Dim minElev As Single = Single.MaxValue
        If startStation >= Me.FirstStation() Then
            Dim startElev As Single = Me.Query(startStation)
            If startElev < minElev Then minElev = startElev
        End If

        If endStation <= Me.LastStation() Then
            Dim endElev As Single = Me.Query(endStation)
            If endElev < minElev Then minElev = endElev
        End If

        For i As Integer = 0 To Me.Count - 1
            If Me(i).X >= startStation AndAlso Me(i).X <= endStation Then
                Dim elev As Single = Me(i).Y
                If elev < minElev Then minElev = elev
            End If
        Next

        Return minElev
    End Function

#Region " Compute SubSection hydraulic properties "
    Public Function ComputeSubSectionProperties(ByVal elevations() As Single, ByVal stations() As Single) _
        As ProfileHydraulicPropertiesTable.HydraulicProperties(,)

        Dim tables(elevations.Count - 1, stations.Count - 2) As ProfileHydraulicPropertiesTable.HydraulicProperties

        Dim segm As New Profile("", "")
        For i As Integer = 0 To stations.Count - 2
            Dim startStation As Single = stations(i)
            Dim endStation As Single = stations(i + 1)

            ' Get the segment list.
            segm.Clear()
            For j As Integer = 0 To Me.Count - 2
                Dim pt0 As Point2D = Me(j)
                Dim pt1 As Point2D = Me(j + 1)
                If pt0.X > endStation Then
                    ' Beyond the section. Skip the segment.
                    Continue For
                End If
                If pt1.X < startStation Then
                    ' No overlapping. Skip the segment.
                    Continue For
                End If
                ' A vertical segment on startStation is taken only when it descends, and one on
                ' endStation only when it rises.
                If pt0.X = pt1.X Then
                    ' Vertical line segment.
                    If pt0.X = startStation Then
                        If pt0.Y > pt1.Y Then
                            segm.AddNewSegment(pt0, pt1)
                        End If
                    ElseIf pt0.X = endStation Then
                        If pt0.Y < pt1.Y Then
                            segm.AddNewSegment(pt0, pt1)
                        End If
                    Else
                        segm.AddNewSegment(pt0, pt1)
                    End If
                ElseIf pt0.X >= startStation AndAlso pt1.X <= endStation Then
                    ' In between the two stations. Add segment as is.
                    segm.AddNewSegment(pt0, pt1)
                Else
                    ' Only segments that cross a station reach this branch, so pt1.X and pt0.X
                    ' differ here.
                    Dim slp As Single = (pt1.Y - pt0.Y) / (pt1.X - pt0.X)
                    If pt0.X < startStation Then
                        ' left intersection need to be computed.
                        Dim y As Single = pt0.Y + slp * (startStation - pt0.X)
                        segm.AddNew(startStation, y)
                    Else
                        ' Start point in the middle. Add as is.
                        segm.AddNew(pt0)
                    End If
                    If pt1.X > endStation Then
                        ' right intersection need to be computed.
                        Dim y As Single = pt0.Y + slp * (endStation - pt0.X)
                        segm.AddNew(endStation, y)
                    Else
                        segm.AddNew(pt1)
                    End If
                End If
            Next

            Dim prob As ProfileHydraulicPropertiesTable.HydraulicProperties() = ProfileHydraulicPropertiesTable.ComputeProfileHydraulicProperties(segm, elevations)

            For j = 0 To elevations.Count - 1
                tables(j, i) = prob(j)
            Next
        Next

        Return tables
    End Function
#End Region

    Public Function MergeTakeHigher(ByVal other As Profile) As Profile
        Return MergeTakeHL(other, True)
    End Function

    Public Function MergeTakeLower(ByVal other As Profile) As Profile
        Return MergeTakeHL(other, False)
    End Function

    ''' <summary>
    ''' Merges two station-ordered profiles into one that follows the higher (takeHigher) or lower
    ''' surface, adding crossing points where the surfaces swap. With fewer than two points there is
    ''' no segment to compare, so the other profile is cloned as is.
    ''' </summary>
    Private Function MergeTakeHL(ByVal other As Profile, ByVal takeHigher As Boolean) As Profile
        If other Is Nothing Then
            Return Me.Clone()
        ElseIf other.Count < 2 Then
            Return Me.Clone()
        ElseIf Me.Count < 2 Then
            Return other.Clone()
        End If

        Dim cmp As Func(Of Single, Single, Boolean) = Nothing
        Dim ptInside As Func(Of SegmentM, Point2D, Boolean) = Nothing
        If takeHigher Then
            cmp = Function(argA, argB) argA > argB
            ptInside = Function(seg, pt) seg.PointIsLeft(pt)
        Else
            cmp = Function(argA, argB) argA < argB
            ptInside = Function(seg, pt) seg.PointIsRight(pt)
        End If

        Dim curPrfIdx As Integer = 0
        Dim othPrfIdx As Integer = 0
        Dim mergedProfile As New Profile
        ' Keep track of where the last added point came from: 0 or 1 for this or the other profile,
        ' 2 for an intersection, 3 if both profiles matched.
        Dim prevIntersect As Byte

        ' Add the first point among the two profiles provided that 
        ' the first stations are not the same.
        If Me.First().X = other.First().X Then
            ' First station of both profile the same.
            If Me.First().Y = other.First().Y Then
                mergedProfile.Add(Me.First)
                prevIntersect = 3
            ElseIf cmp(Me.First.Y, other.First.Y) Then
                mergedProfile.Add(Me.First)
                prevIntersect = 0
            Else
                mergedProfile.Add(other.First)
                prevIntersect = 1
            End If
            curPrfIdx += 1
            othPrfIdx += 1
        ElseIf Me.First.X < other.First.X Then
            mergedProfile.Add(Me.First)
            prevIntersect = 0
            curPrfIdx += 1
        Else
            mergedProfile.Add(other.First)
            prevIntersect = 1
            othPrfIdx += 1
        End If

        ' Add the intersection of the current segments of both profiles, if any.
        Dim addIntersect As Action =
            Sub()
                Dim segCur As New SegmentM(Me(curPrfIdx - 1), Me(curPrfIdx))
                Dim segOth As New SegmentM(other(othPrfIdx - 1), other(othPrfIdx))
                Dim ix, iy, ta, tb As Double
                If segCur.IntersectPoint(segOth, ix, iy, ta, tb, 0.01) Then
                    mergedProfile.Add(New Point2D(CSng(ix), CSng(iy)))
                End If
            End Sub

        ' For the rest of the pts of each profile.
        Dim addPts As Action(Of Profile, Profile, Integer, Integer, Byte) =
            Sub(aProfile As Profile, bProfile As Profile, aIndex As Integer, bIndex As Integer, aState As Byte)
                Dim pCur As Point2D = aProfile(aIndex)

                ' bProfile has not started yet at this station, so aProfile is the only surface
                ' and its point is always kept.
                If bIndex = 0 Then
                    'bIndex is 0, the first point on b is left of a
                    mergedProfile.Add(pCur)
                    prevIntersect = aState
                    Exit Sub
                End If

                Dim pOth As Point2D = bProfile(bIndex)
                Dim p0 As Point2D = bProfile(bIndex - 1)

                Dim bSeg As New SegmentM(p0, pOth) 'Current segment on b
                If aIndex = 0 Then
                    ' aIndex = 0 mean the first point of a compares against first segment of b
                    If ptInside(bSeg, pCur) Then
                        mergedProfile.Add(pCur)
                        prevIntersect = aState
                    End If
                    Exit Sub
                End If

                Dim p1 As Point2D = aProfile(aIndex - 1)
                Dim aSeg As New SegmentM(p1, pCur) 'Current segment on a
                ' Keep track of the previous point.
                Dim prevPt As Point2D = mergedProfile.Last

                ' Still on the kept side: keep the point. Once it falls on the other side, only
                ' the crossing is added and the state moves to 2.
                If prevIntersect = aState Then
                    'last point added was the same side
                    If ptInside(bSeg, pCur) Then
                        mergedProfile.Add(pCur)
                        prevIntersect = aState
                    Else
                        'otherwise cut segment 'a' at the intersection with segment 'b'
                        addIntersect()

                        prevIntersect = 2
                    End If
                ElseIf prevIntersect = 2 Then
                    'last point added was on segment 'a'

                    If ptInside(bSeg, pCur) Then
                        'cut segment 'a' at the intersection with segment 'b'
                        If Not ptInside(bSeg, p1) Then
                            addIntersect()
                        End If

                        mergedProfile.Add(pCur)
                        prevIntersect = aState
                    End If
                ElseIf prevIntersect = 3 Then
                    'Last point exactly matched
                    'determine if there is a sign change

                    Dim ip1 As Double = aSeg.Slope
                    Dim ip2 As Double = bSeg.Slope
                    If cmp(ip1, ip2) Then
                        mergedProfile.Add(pCur)
                        prevIntersect = aState
                    Else
                        prevIntersect = 2
                    End If
                ElseIf ptInside(bSeg, pCur) Then
                    addIntersect()
                    mergedProfile.Add(pCur)
                    prevIntersect = aState
                End If
            End Sub

        While True
            ' Past the end of one profile there is nothing to compare, so the remaining points of
            ' the other are appended unchanged.
            If curPrfIdx >= Me.Count Then
                ' Current user profile ended. Add the rests of the other.
                mergedProfile.AddRange(other.GetRange(othPrfIdx, other.Count - othPrfIdx))

                Exit While
            ElseIf othPrfIdx >= other.Count Then
                ' Other profile ended. Add the rests of the current profile.
                mergedProfile.AddRange(Me.GetRange(curPrfIdx, Me.Count - curPrfIdx))

                Exit While
            End If

            ' Get 2 end-points, for each of the two profiles, for segment comparison.
            Dim pCur As Point2D = Me(curPrfIdx)
            Dim pOth As Point2D = other(othPrfIdx)

            If pCur.X = pOth.X Then
                If pCur.Y = pOth.Y Then
                    prevIntersect = 3
                    mergedProfile.Add(pCur)
                ElseIf cmp(pCur.Y, pOth.Y) Then
                    'cur is higher
                    addPts(Me, other, curPrfIdx, othPrfIdx, 0)
                Else
                    'otr is higher
                    addPts(other, Me, othPrfIdx, curPrfIdx, 1)
                End If
                curPrfIdx += 1
                othPrfIdx += 1
            ElseIf pCur.X < pOth.X Then
                addPts(Me, other, curPrfIdx, othPrfIdx, 0)
                curPrfIdx += 1
            Else
                addPts(other, Me, othPrfIdx, curPrfIdx, 1)
                othPrfIdx += 1
            End If
        End While


        Return mergedProfile
    End Function

    Public Function MergeOverrideWith(ByVal other As Profile) As Profile
        If other Is Nothing Then
            Return Me.Clone()
        ElseIf other.Count < 2 Then
            Return Me.Clone()
        ElseIf Me.Count < 2 Then
            Return other.Clone()
        End If

        Dim mergedProfile As New Profile

        ' First add all pts from A that are to the left of B to the merged profile.
        Dim i As Integer = 0
        ' This profile keeps only stations strictly outside other's first-to-last range; inside
        ' that range other's points replace its own, with no interpolated joins.
        While i < Me.Count AndAlso Me(i).X < other.First.X
            mergedProfile.Add(Me(i))
            i += 1
        End While

        ' Next add all pts from B.
        mergedProfile.AddRange(other)

        ' Finally add all pts from A that are to the right of B to the merged profile.
        For j As Integer = i To Me.Count - 1
            Dim thisPt As Point2D = Me(j)
            If thisPt.X <= other.Last().X Then
                ' Skip any point that is in the range of other's. Those points are overridden by other's points.

                Continue For
            End If

            mergedProfile.Add(thisPt)
        Next

        Return mergedProfile
    End Function

    ''' <summary>
    ''' Sums the elevations of other onto this profile station by station. Unlike the other merges,
    ''' it returns Nothing when this profile has fewer than two points, because there is no base to
    ''' add to.
    ''' </summary>
    Public Function MergeAdd(ByVal other As Profile) As Profile
        If other Is Nothing Then
            'If B is nothing, return a clone of A
            Return Me.Clone()
        ElseIf other.Count < 2 Then
            'If there are less than 2 points in B, then return a clone of A
            Return Me.Clone()
        ElseIf Me.Count < 2 Then
            'If there is less than 2 points in A, we have no l-value for profile addition
            'return nothing, 
            Return Nothing
        End If

        Dim summedProfile As New Profile

        '=====================================================================================================
        ' First, add all the same-station values for the merged profile.
        ' For locations in one that do not have a corresponding location in the other...safe assumption is that
        ' all profiles have the same resolution starting on the same station.  If one profile is offset from
        ' the other (i.e. one has values at 0,1,2,3 while the other is at 0.5,1.5,2.5,3.5) but otherwise has
        ' the same resolution, then merging should just bespoke on a case-by-case basis.

        ' Start on the first station and then iterate up the line or until we run out of values.
        Dim i As Integer = 0
        Dim j As Integer = 0
        ' Move along Me (the labeled "A"/"Existing") list until we reach the first point in the other list.
        While i < Me.Count AndAlso Me(i).X < other.First.X
            summedProfile.Add(Me(i))
            i += 1
        End While


        Dim pMe As Point2D
        Dim pOther As Point2D
        Dim pt1Other As Point2D
        Dim x As Single
        Dim dx As Single
        Dim y As Single
        Dim inQueryFlag As Boolean
        Dim exQueryFlag As Boolean
        Dim inTrpFlag As Boolean
        Dim extrpFlag As Boolean
        While True
            If i = Me.Count Then
                ' Current profile ended.
                Exit While
            End If

            pMe = Me(i)
            If j = other.Count Then
                ' New layer ended. Add the rests of the current profile.
                pt1Other = other(j - 1)

                ' Once other has ended, one point 0.01 past its last station at this profile's
                ' elevation ends the added layer there, so it does not taper off until this
                ' profile's next station. This only happens when that point lies before pMe and i
                ' is not 0.
                If pt1Other.X + 0.01F < pMe.X AndAlso i <> 0 Then
                    x = pt1Other.X + 0.01F
                    summedProfile.Add(New Point2D(x, Me.Query(x)))
                End If
                For k As Integer = i To Me.Count - 1
                    summedProfile.Add(Me(k))
                Next
                Exit While
            End If

            pOther = other(j)
            If pMe.X = pOther.X Then
                ' The first shared station gets an extra point just left of it at the unsummed
                ' elevation, so the added layer starts as a step. dx is at most half the gap to
                ' the previous point: a gap of 0.01 gives dx = 0.005.
                If j = 0 AndAlso i <> 0 Then
                    ' Add a point 0.01 unit to the left of the first point.
                    dx = Math.Min(0.01F, (pMe.X - Me(i - 1).X) / 2)
                    summedProfile.Add(New Point2D(pMe.X - dx, pMe.Y))
                End If

                summedProfile.Add(New Point2D(pMe.X, pMe.Y + pOther.Y))

                ' Both layers have the same station. Add their elevations and move to the next.
                i += 1
                j += 1
            ElseIf pMe.X < pOther.X Then
                y = other.Query(pMe.X, inQueryFlag, exQueryFlag)

                'Handle the situation where the AddProfile is crossing the highest existing data.
                If inQueryFlag OrElse exQueryFlag Then
                    summedProfile.Add(pMe)
                Else
                    summedProfile.Add(New Point2D(pMe.X, pMe.Y + y))
                End If

                ' Current-layer station is less than the new layer's. Add the new layer's elevation from the former value, if any.
                i += 1
            Else
                If j = 0 AndAlso i <> 0 Then
                    ' Add a point 0.01 unit to the left of the first point.
                    dx = Math.Min(0.01F, (pOther.X - Me(i - 1).X) / 2)
                    summedProfile.Add(New Point2D(pOther.X - dx, Me.Query(pOther.X - dx)))
                End If

                'Handle the situation where the AddProfile is crossing the last data point.
                y = Me.Query(pOther.X, inTrpFlag, extrpFlag)

                'Skip rows after the last point
                If Not inTrpFlag AndAlso Not extrpFlag Then
                    summedProfile.Add(New Point2D(pOther.X, pOther.Y + y))
                End If
                ' Current-layer station is greater than the new layer's.
                ' Add the current-layer's elevation from the new layer's value, if any.
                j += 1
            End If
        End While

        '=====================================================================================================

        Return summedProfile
    End Function

    ''' <summary>
    ''' Inject points to the profile between the given sample locations (station values) so that interpolation, 
    ''' for every point between the given stations, will honor the area computed by the current data. Sample points also are injected slightly 
    ''' outside the given stations to help the left and right boundary part of the interpolation.
    ''' </summary>
    Public Sub InjectPointsBetweenStations(startStation As Single, endStation As Single, removeCoveredPoints As Boolean)
        ' Example: a profile 500 long gives boundary points 0.5 outside each station.
        Dim offset As Single = Me.Length / 1000
        If startStation > endStation Then
            Dim temp As Single = startStation
            startStation = endStation
            endStation = temp
        End If

        ' Count means not found. firstPt is the first index at or past startStation, and lastPt is
        ' the first index at or past endStation.
        Dim firstPt, lastPt As Integer
        firstPt = Me.Count
        lastPt = Me.Count
        For i As Integer = 0 To Me.Count - 1
            Dim pt As Point2D = Me(i)
            If firstPt = Me.Count AndAlso pt.X >= startStation Then
                firstPt = i
                If endStation = Me.LastStation() Then
                    Exit For
                End If
            End If
            If pt.X >= endStation Then
                lastPt = i
                Exit For
            End If
        Next

        ' Boundary elevations are queried before any removal, so they come from the original data.
        Dim leftElev As Single = Single.NaN
        If firstPt <> 0 Then
            leftElev = Me.Query(startStation - offset)
        End If
        Dim rightElev As Single = Single.NaN
        If lastPt <> Me.Count Then
            rightElev = Me.Query(endStation + offset)
        End If
        If removeCoveredPoints AndAlso lastPt > firstPt Then
            ' Removes indices firstPt through lastPt-1. The point at lastPt is kept.
            MyBase.RemoveRange(firstPt, lastPt - firstPt)
        End If

        If Not Single.IsNaN(leftElev) Then
            MyBase.Add(New Point2D(startStation - offset, leftElev))
        End If
        If Not Single.IsNaN(rightElev) Then
            MyBase.Add(New Point2D(endStation + offset, rightElev))
        End If

        ' Injected points are appended at the end, so a sort is needed to restore station order.
        Me.SortByStation()
    End Sub

    Public Shared Function FromInfoValues(ByVal ptsXY(,) As Single, ByVal starts() As Integer,
                                             ByVal counts() As Integer) As List(Of Profile)
        ' Column 0 holds X and column 1 holds Y, so at least two columns are needed.
        If ptsXY Is Nothing OrElse ptsXY.GetLength(1) < 2 OrElse starts Is Nothing OrElse counts Is Nothing OrElse
            starts.Length <> counts.Length Then

            Throw New ArgumentException
        End If

        Dim cnt As Integer = starts.Length
        Dim profiles As New List(Of Profile)(cnt)
        For i As Integer = 0 To cnt - 1
            Dim start As Integer = starts(i)
            Dim count As Integer = counts(i)
            ' A negative start or a non-positive count still adds an empty profile, so the list
            ' stays aligned with starts.
            If start < 0 OrElse count <= 0 Then
                profiles.Add(New Profile)
                Continue For
            End If

            Dim p As New Profile(count)
            For j As Integer = start To start + count - 1
                p.Add(New Point2D(ptsXY(j, 0), ptsXY(j, 1)))
            Next

            profiles.Add(p)
        Next

        Return profiles
    End Function

    Public Shared Sub ToInfoValues(ByVal profiles As IList(Of Profile),
                                    ByRef starts() As Integer, ByRef counts() As Integer, ByRef ptsXY(,) As Single)
        ' Packs all points into one (n,2) array of X,Y rows with a start and count per profile. A
        ' Nothing entry gets count 0 at the current start. Example: sizes 3, Nothing, 2 give
        ' starts 0,3,3 and counts 3,0,2.
        Dim totalPointCount As Integer = profiles.Sum(Function(pf) If(pf Is Nothing, 0, pf.Count))
        ptsXY = New Single(totalPointCount - 1, 1) {}
        starts = New Integer(profiles.Count - 1) {}
        counts = New Integer(profiles.Count - 1) {}
        Dim curStart As Integer = 0
        For i As Integer = 0 To profiles.Count - 1
            Dim p As Profile = profiles(i)
            If p Is Nothing Then
                starts(i) = curStart
                counts(i) = 0
                Continue For
            End If

            starts(i) = curStart
            counts(i) = p.Count

            ' Write the pts to the output data.
            For j As Integer = 0 To p.Count - 1
                ptsXY(j + curStart, 0) = p(j).X
                ptsXY(j + curStart, 1) = p(j).Y
            Next

            curStart += p.Count
        Next
    End Sub

    Public Shared Sub AppendInfoValues(ByVal profile As Profile, ByVal starts As List(Of Integer),
                                        ByVal counts As List(Of Integer), ByVal ptList As List(Of Single(,)))
        ' On the first call both LastOrDefault values are 0, so the first start is 0. Each later
        ' start is the previous start plus the previous count.
        starts.Add(starts.LastOrDefault + counts.LastOrDefault)
        If profile Is Nothing OrElse profile.Count = 0 Then
            counts.Add(0)
            ' Empty entries are stored as a 0-by-2 array, so MergePointList can read GetLength(0)
            ' = 0 and skip them.
            ptList.Add(New Single(-1, 1) {})
            Exit Sub
        End If

        counts.Add(profile.Count)
        Dim pts(profile.Count - 1, 1) As Single
        For i As Integer = 0 To profile.Count - 1
            Dim pt As Point2D = profile(i)
            pts(i, 0) = pt.X
            pts(i, 1) = pt.Y
        Next
        ptList.Add(pts)
    End Sub

    ''' <summary>
    ''' BlockCopy offsets are in bytes, so index moves by bytes, not rows. Example: a block of 3
    ''' points holds 6 Singles, 6*4 = 24 bytes. Row-major layout keeps each block's X,Y pairs
    ''' together in order.
    ''' </summary>
    Public Shared Function MergePointList(ptList As List(Of Single(,))) As Single(,)
        Dim pts(ptList.Sum(Function(buf) buf.GetLength(0)) - 1, 1) As Single
        Dim index As Integer = 0
        For i As Integer = 0 To ptList.Count - 1
            Dim buf(,) As Single = ptList(i)
            If buf.GetLength(0) = 0 Then
                Continue For
            End If
            Dim byteLen As Integer = buf.Length * Len(buf(0, 0))
            Buffer.BlockCopy(buf, 0, pts, index, byteLen)
            index += byteLen
        Next
        Return pts
    End Function

#Region " Validate data "

    ''' <summary>Validates whether there is any anomolies in the data for the current layer.</summary>
    Public Function ValidateData(Optional invalidDeltaX As Double = 0) As Boolean
        ' An empty profile counts as valid.
        If Me.Count = 0 Then
            ValidateData = True
            Exit Function
        End If

        Dim prevx As Double = Double.MinValue
        For i = 0 To Me.Count - 1
            With Me(i)
                If Double.IsNaN(.X) OrElse Double.IsNaN(.Y) Then
                    ValidateData = False
                    Exit Function
                End If
                'Check to see if all X values are progressing
                If .X <= prevx + invalidDeltaX Then
                    ValidateData = False
                    Exit Function
                End If
                prevx = .X
            End With
        Next
        ValidateData = True
    End Function

#End Region

#Region " Filter "

    Public Function Filter(ByVal filterTol As Single, Optional ByVal indexBuffer As List(Of Integer) = Nothing) As Profile
        Dim toKeep As List(Of Integer)
        ' A passed list is reused as the buffer for FilterKeepList.
        If indexBuffer Is Nothing Then
            toKeep = New List(Of Integer)
        Else
            toKeep = indexBuffer
        End If

        Me.FilterKeepList(filterTol, toKeep)

        Dim filtered As New Profile(Me.XUnits, Me.YUnits)
        filtered.Capacity = toKeep.Count
        For i As Integer = 0 To toKeep.Count - 1
            filtered.Add(Me(toKeep(i)))
        Next

        Return filtered
    End Function

    ''' <summary>
    ''' Searches for a filter tolerance that gives exactly targetPointCount points. It first doubles
    ''' or halves the tolerance, starting from 1 and at most 100 times, to bracket the target, then
    ''' bisects iterationCount times. This assumes the point count drops as the tolerance grows.
    ''' </summary>
    Public Function FilterXYIterative(iterationCount As Integer, targetPointCount As Integer,
                                      Optional ByVal minDXDY As Double = 0.000001) As Profile
        Dim cloneProfile As Profile = Me.CloneDedupe(minDXDY)

        If cloneProfile.Count <= targetPointCount Then Return cloneProfile

        Dim lowerFilterVal As Single
        Dim higherFilterVal As Single
        Dim lowerPf As Profile = Nothing

        Dim filterTol As Single = 1
        Dim filteredPf As Profile = Me.Filter(filterTol, Nothing)

        If filteredPf.Count = targetPointCount Then Return filteredPf

        If filteredPf.Count < targetPointCount Then
            'We have found our lower bound.
            lowerFilterVal = filterTol
            lowerPf = filteredPf
            Dim newFilterTol As Single = filterTol
            Dim newFilteredProfile As Profile
            Dim boundsFound As Boolean = False
            For count As Integer = 0 To 99
                newFilterTol = newFilterTol / 2
                newFilteredProfile = cloneProfile.Filter(newFilterTol, Nothing)
                If newFilteredProfile.Count = targetPointCount Then Return newFilteredProfile
                If newFilteredProfile.Count < targetPointCount Then
                    lowerFilterVal = newFilterTol
                    lowerPf = newFilteredProfile
                Else
                    higherFilterVal = newFilterTol
                    'We have found our lower and upper bounds.
                    boundsFound = True
                    Exit For
                End If
            Next

            ' Even the smallest tolerance tried still gives too few points, so the deduplicated
            ' copy is returned.
            If Not boundsFound Then
                Return cloneProfile
            End If
        Else
            higherFilterVal = filterTol
            Dim newFilterTol As Single = filterTol
            Dim newFilteredProfile As Profile
            For count As Integer = 0 To 99
                newFilterTol = newFilterTol * 2
                newFilteredProfile = cloneProfile.Filter(newFilterTol, Nothing)
                If newFilteredProfile.Count = targetPointCount Then Return newFilteredProfile
                If newFilteredProfile.Count > targetPointCount Then
                    higherFilterVal = newFilterTol
                Else
                    lowerFilterVal = newFilterTol
                    lowerPf = newFilteredProfile
                    'We have found our lower and upper bounds.
                    Exit For
                End If
            Next

            If lowerPf Is Nothing Then
                Return cloneProfile.Clone
            End If
        End If

        For i As Integer = 0 To iterationCount - 1
            Dim newFilterTol As Single = (higherFilterVal + lowerFilterVal) / 2
            Dim newFilteredProfile As Profile = cloneProfile.Filter(newFilterTol, Nothing)

            If newFilteredProfile.Count = targetPointCount Then Return newFilteredProfile
            If newFilteredProfile.Count > targetPointCount Then
                higherFilterVal = newFilterTol
            Else
                lowerFilterVal = newFilterTol
                lowerPf = newFilteredProfile
            End If
        Next

        ' No exact match: returns the last tried result with fewer points than the target.
        Return lowerPf
    End Function

    ''' <summary>
    ''' Removes the point whose triangle with its neighbours has the least area, one at a time,
    ''' until at most maxPoints remain.
    ''' </summary>
    Public Function FilterByArea(maxPoints As Integer, Optional ByVal minDXDY As Double = 0.000001,
                                 Optional ByVal keepPoints As List(Of Integer) = Nothing) As Profile
        If keepPoints Is Nothing Then keepPoints = New List(Of Integer)
        Dim cloneProfile As Profile = Me.CloneDedupe(minDXDY)
        Dim areas As New List(Of Double)
        For i As Integer = 0 To cloneProfile.Count - 1
            Dim area As Double = Me.GetArea(i, cloneProfile, keepPoints)
            areas.Add(area)
        Next

        While cloneProfile.Count > maxPoints
            Dim lowestAindex As Integer = 0
            For i As Integer = 1 To cloneProfile.Count - 1
                If areas(i) < areas(lowestAindex) Then lowestAindex = i
            Next
            If areas(lowestAindex) = Double.MaxValue Then Exit While
            cloneProfile.RemoveAt(lowestAindex)
            areas.RemoveAt(lowestAindex)
            ' Neighbours already pinned at Double.MaxValue keep that value; only the others are
            ' rescored after a removal.
            If areas(lowestAindex - 1) < Double.MaxValue Then
                areas(lowestAindex - 1) = GetArea(lowestAindex - 1, cloneProfile)
            End If
            If areas(lowestAindex) < Double.MaxValue Then
                areas(lowestAindex) = GetArea(lowestAindex, cloneProfile)
            End If
        End While

        Return cloneProfile
    End Function

    Private Function GetArea(ByVal i As Integer, ByVal pf As Profile, Optional ByVal keepPoints As List(Of Integer) = Nothing) As Double
        If keepPoints Is Nothing Then keepPoints = New List(Of Integer)
        ' End points and kept indices score Double.MaxValue, so the smallest-area search never
        ' picks them.
        If i = 0 OrElse i = pf.Count - 1 Then
            GetArea = Double.MaxValue
            Exit Function
        End If
        If keepPoints.Contains(i) Then
            Return Double.MaxValue
        End If
        ' Shoelace area of the triangle made by a point and its two neighbours. Example:
        ' (0,0),(1,1),(2,0) gives |2-0|/2 = 1. A point on a straight line scores 0 and is removed
        ' first.
        GetArea = Math.Abs((pf(i - 1).Y * pf(i).X + pf(i).Y * pf(i + 1).X + pf(i + 1).Y * pf(i - 1).X _
                                     - (pf(i - 1).X * pf(i).Y + pf(i).X * pf(i + 1).Y + pf(i + 1).X * pf(i - 1).Y)) / 2)
    End Function

#End Region

#Region " CDF "

    Public Function AccumulateCDF() As Profile
        Dim cdf As New Profile(Me.Count)
        ' Running total kept in Double. Example: Y values 0.2, 0.3, 0.5 give 0.2, 0.5, 1.0.
        Dim y As Double = 0
        For i As Integer = 0 To Me.Count - 1
            y += Me(i).Y
            cdf.Add(Me(i).X, y)
        Next

        Return cdf
    End Function

#End Region

#Region " Citizen "

    ''' <summary>
    ''' Rounds in place and returns this same instance, not a copy. Math.Round sends midpoints to
    ''' the even digit.
    ''' </summary>
    Public Function RoundData(ByVal xDP As Integer, ByVal yDP As Integer) As Profile
        For i = 0 To Me.Count - 1
            Me.AssignX(i, Math.Round(Me(i).X, xDP))
            Me.AssignY(i, Math.Round(Me(i).Y, yDP))
        Next
        Return Me
    End Function

#End Region

End Class
