' Preserves a cross section's original profile while its cut line is edited, keeping either the
' channel or the overbanks from the original and filling the rest from the current terrain. The
' constructor captures the cross section's bank stations, cut line and profile. GetProfile later
' compares them with the edited line and builds a Profile lazily, caching it until
' InvalidateProfile clears it. When the preserved part's length has changed by no more than 1%,
' ComputeProfile shifts the original points along the new line. Otherwise it turns them into
' elevation control points and passes them to ComputeProfileUsingControlPoints, which blends them
' with the terrain profile along the new line.
Imports RasMapperLib.Mapping
Imports Utility

Public Class LinePreserverProfileInfo
    Implements IProfileInfo
    Private _profile As Profile
    Private _xsLayer As RASXS
    Private _xsid As Integer
    Private _xsSubset As XSSubSet
    Private _origXSProfile As Profile
    Private _origXSPolyline As Polyline
    ''' <summary>
    ''' Item1 holds the left bank station and Item2 the right bank station read at construction;
    ''' ComputeProfile treats them as the original bank distances along _origXSPolyline.
    ''' </summary>
    Private _origXSBankPointStaElev As Tuple(Of Single, Single)

    ReadOnly Property XSSubset As XSSubSet
        Get
            Return _xsSubset
        End Get
    End Property

    Sub New(xsLayer As RASXS, xsid As Integer, xsSubset As XSSubSet)
        _xsLayer = xsLayer
        _xsid = xsid
        _xsSubset = xsSubset

        ' The originals are captured here, before any edit, so later ComputeProfile calls can
        ' measure the edited line against them.
        _origXSBankPointStaElev = New Tuple(Of Single, Single)(_xsLayer.GetLeftBankStation(xsid), _xsLayer.GetRightBankStation(xsid))
        _origXSPolyline = New Polyline(_xsLayer(xsid).CopyPoints())

        Dim prof As Profile = _xsLayer.GetProfile(_xsid)
        ' A new Profile filled point by point, so later changes to the layer's profile collection
        ' do not alter this one.
        _origXSProfile = New Profile

        For Each pt In prof
            _origXSProfile.Add(pt)
        Next
    End Sub

    ''' <summary>
    ''' Reads the cached profile directly and, unlike GetProfile, does not compute it first.
    ''' </summary>
    ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            Return _profile.Count
        End Get
    End Property

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            If _profile IsNot Nothing Then
                Return _profile.FirstStation
            Else
                ' No profile computed yet, so the start station is reported as 0.
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            If _profile IsNot Nothing Then
                Return _profile.LastStation
            Else
                ' Without a profile, the current cut line's full length is reported as the last
                ' station.
                Return _xsLayer.GetPolyline(_xsid).Length
            End If
        End Get
    End Property

    ''' <summary>
    ''' False only for OverBanksOnly; EntireXS and ChannelOnly profiles ask for zero-based
    ''' stationing.
    ''' </summary>
    Public ReadOnly Property ShouldAdjustToZeroStationing As Boolean Implements IProfileInfo.ShouldAdjustToZeroStationing
        Get
            If _xsSubset = XSSubSet.OverBanksOnly Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
    End Sub

    Private Function XSSubsetDiffers() As Boolean
        Select Case _xsSubset
            Case XSSubSet.EntireXS

        End Select

        Return True
    End Function


    ''' <summary>
    ''' Apart from construction, this is the only way to force the next GetProfile to recompute,
    ''' because ProfileNeedsUpdate looks at nothing but this field.
    ''' </summary>
    Public Sub InvalidateProfile()
        _profile = Nothing
    End Sub

    Public Function ProfileNeedsUpdate() As Boolean
        If _profile Is Nothing Then
            Return True
        End If

        'Will always return False
        'on the grounds that a current profile of a preserved line stays good in RAS Mapper' long and short term perspective
        Return False
    End Function

    ''' <summary>
    ''' Also recomputes when an earlier ComputeProfile left _profile Nothing, as happens when
    ''' ComputeProfileUsingControlPoints returns Nothing for an out-of-range xsid.
    ''' </summary>
    Private Sub ComputeProfileIfNeeded()
        If ProfileNeedsUpdate() Then
            ComputeProfile()
        End If

    End Sub

    Private Sub ComputeProfile()
        'Assume that the length of the preserved polyline is the same as the current edited version.
        Dim leftBankPt As PointOnPolyline
        Dim currLeftBankDist As Double
        Dim origLeftBankDist As Single
        Dim rightBankPt As PointOnPolyline
        Dim currRightBankDist As Double
        Dim origRightBankDist As Single

        ' Bank points are projected onto the current cut line, so current bank distances are
        ' measured along the edited geometry, while the original ones come from the stored
        ' stations.
        leftBankPt = _xsLayer.GetPolyline(_xsid).NearestPointOnPolyline(_xsLayer.GetLeftBankPoint(_xsid))
        currLeftBankDist = _xsLayer.GetPolyline(_xsid).DistanceAlong(leftBankPt)
        origLeftBankDist = _origXSBankPointStaElev.Item1
        rightBankPt = _xsLayer.GetPolyline(_xsid).NearestPointOnPolyline(_xsLayer.GetRightBankPoint(_xsid))
        currRightBankDist = _xsLayer.GetPolyline(_xsid).DistanceAlong(rightBankPt)
        origRightBankDist = _origXSBankPointStaElev.Item2

        'Check if the banks are preserved.
        Dim banksPreserved As Boolean = True

        ' ChannelOnly keeps the original channel, so the bank-to-bank width must match. Original
        ' banks 100 and 200 give 100; current banks 51 and 150 give 99, a difference of 1 that
        ' does not exceed the 1% limit of 1.0, but 52 and 150 give 98 and fail. For EntireXS
        ' neither check runs and the banks count as preserved.
        If _xsSubset = XSSubSet.ChannelOnly Then
            Dim cutOffDist1 As Single
            Dim cutOffDist2 As Double
            cutOffDist1 = (origRightBankDist - origLeftBankDist)
            cutOffDist2 = (currRightBankDist - currLeftBankDist)
            If (Math.Abs(cutOffDist1 - cutOffDist2) > cutOffDist1 * 0.01) Then '1% Tolerance
                banksPreserved = False
            End If

        ElseIf _xsSubset = XSSubSet.OverBanksOnly Then
            Dim origXsTailEndDist, currXsTailEndDist As Double
            origXsTailEndDist = origLeftBankDist + (_origXSPolyline.Length - origRightBankDist)
            currXsTailEndDist = currLeftBankDist + (_xsLayer.GetPolyline(_xsid).Length - currRightBankDist)

            If (Math.Abs(origXsTailEndDist - currXsTailEndDist) > origXsTailEndDist * 0.01) Then '1% Tolerance
                banksPreserved = False
            End If

        End If

        'Get Original XS Cut Line Profile. 
        If banksPreserved Then
            ' The result is built in two passes: first the current terrain points outside the
            ' preserved part, then the original points inside it, shifted to the new bank
            ' position.
            Dim ip As New Profile

            ' The layer's profile settings are saved, switched to terrain tracking for one
            ' GetProfile call and restored right after, so the profile read here comes from the
            ' terrain while the layer's own settings end unchanged.
            Dim infoBefore = _xsLayer.GetProfileProperties(_xsid)
            _xsLayer.SetProfileTrackTerrain(_xsid)
            Dim xsCutLineCurrentProfile As Profile = _xsLayer.GetProfile(_xsid)
            _xsLayer.SetProfileProperties(_xsid, infoBefore)


            For Each pt2D In xsCutLineCurrentProfile
                'Once we have defined the xs subset distances we need to add them. 
                If (_xsSubset = XSSubSet.ChannelOnly) Then
                    ' ChannelOnly takes terrain only strictly outside the current banks; the bank
                    ' stations themselves come from the original channel points added below.
                    If (pt2D.X < currLeftBankDist OrElse pt2D.X > currRightBankDist) Then
                        ip.Add(pt2D.X, pt2D.Y)
                    End If
                ElseIf _xsSubset = XSSubSet.OverBanksOnly Then
                    ' OverBanksOnly takes terrain only from the channel, bank stations included.
                    If (pt2D.X >= currLeftBankDist AndAlso pt2D.X <= currRightBankDist) Then
                        ip.Add(pt2D.X, pt2D.Y)
                    End If
                End If
            Next

            'Now we will add the original XS cutline points
            Dim prevStation As Double = 0
            Dim leftBankAdded As Boolean = False
            ' Every kept original point ends up at its original station plus this offset, because
            ' each later point adds its station gap, skipped points included, to the first kept
            ' one. An original left bank of 100 and a current one of 110 give an offset of 10, so
            ' an original point at 150 lands at 160.
            Dim offsetValue As Double = currLeftBankDist - origLeftBankDist
            Dim workingStationDistance As Double = 0

            ' The filters mirror the terrain pass: ChannelOnly keeps original points between the
            ' original banks inclusive, and OverBanksOnly keeps those strictly outside.
            For Each pt2D In _origXSProfile
                Dim shouldAddPoint As Boolean = False

                If (_xsSubset = XSSubSet.ChannelOnly) Then
                    shouldAddPoint = pt2D.X >= origLeftBankDist AndAlso pt2D.X <= origRightBankDist

                ElseIf _xsSubset = XSSubSet.OverBanksOnly Then
                    shouldAddPoint = pt2D.X < origLeftBankDist OrElse pt2D.X > origRightBankDist
                End If

                If (shouldAddPoint) Then
                    If (Not leftBankAdded) Then
                        Dim propOfLine As Single = pt2D.X / _origXSPolyline.Length
                        workingStationDistance = offsetValue + pt2D.X
                        leftBankAdded = True
                        ip.Add(workingStationDistance, pt2D.Y)
                    Else
                        workingStationDistance += pt2D.X - prevStation
                        ip.Add(workingStationDistance, pt2D.Y)
                    End If
                Else
                    workingStationDistance += pt2D.X - prevStation
                End If

                ' prevStation follows every original point, kept or not, so each step adds exactly
                ' the gap between neighbouring original stations.
                prevStation = pt2D.X

            Next

            ' Terrain points and shifted original points were appended in two separate runs, so
            ' sorting puts them in station order before the profile is cached.
            ip.SortByStation()

            _profile = ip
            Return

        Else
            'Banks were not Preserved.  Try to preserve using control points.

            Dim elevationPtLayer = New ElevationControlPointLayer()

            'Now Filter only valid points
            For Each pt2D In _origXSProfile
                ' Same subset filter as above. Each kept original point is placed back in map
                ' coordinates at its station along the original cut line and stored as a control
                ' point carrying its original elevation.
                Dim isValidPt As Boolean = False

                If (_xsSubset = XSSubSet.ChannelOnly) Then
                    isValidPt = pt2D.X >= origLeftBankDist AndAlso pt2D.X <= origRightBankDist

                ElseIf _xsSubset = XSSubSet.OverBanksOnly Then
                    isValidPt = pt2D.X < origLeftBankDist OrElse pt2D.X > origRightBankDist
                End If

                If (isValidPt) Then
                    Dim pt2D_M As PointM = _origXSPolyline.PointAtDistance(pt2D.X).PointM
                    elevationPtLayer.AddFeature(New Point(pt2D_M))
                    ' The feature just added is the last one, so FeatureCount - 1 is its index.
                    elevationPtLayer.SetElevation(elevationPtLayer.FeatureCount - 1, pt2D.Y)
                End If

            Next

            Dim preservedNextDistance As Double = Double.MinValue
            Dim distToOldXsCutLine As Double


            'Calculate our max Distance
            Dim extentOldXsCutLine As Extent = _origXSPolyline.GetExtent
            Dim extentNewXsCutLine As Extent = _xsLayer.GetPolyline(_xsid).GetExtent

            distToOldXsCutLine = extentOldXsCutLine.DistanceTo(extentNewXsCutLine.LowerMidside)

            If (distToOldXsCutLine > preservedNextDistance) Then
                preservedNextDistance = distToOldXsCutLine
            End If

            distToOldXsCutLine = extentOldXsCutLine.DistanceTo(extentNewXsCutLine.RightMidside)

            If (distToOldXsCutLine > preservedNextDistance) Then
                preservedNextDistance = distToOldXsCutLine
            End If

            distToOldXsCutLine = extentOldXsCutLine.DistanceTo(extentNewXsCutLine.UpperMidside)

            If (distToOldXsCutLine > preservedNextDistance) Then
                preservedNextDistance = distToOldXsCutLine
            End If

            distToOldXsCutLine = extentOldXsCutLine.DistanceTo(extentNewXsCutLine.LeftMidside)

            If (distToOldXsCutLine > preservedNextDistance) Then
                preservedNextDistance = distToOldXsCutLine
            End If

            preservedNextDistance *= 2

            ''Equivalent values must always be at least as big.  They can only be bigger.  Otherwise they won't find enough points
            preservedNextDistance = Math.Max(_xsLayer.GetPolyline(_xsid).Length, preservedNextDistance)

            '5. Get our profile with our new cut-line
            'Update with our computations

            _profile = LinePreserverProfileInfo.ComputeProfileUsingControlPoints(_xsLayer, _xsid, elevationPtLayer, preservedNextDistance, _xsSubset)

            Return
        End If

    End Sub

    ''' <summary>
    ''' Builds a profile along the current cut line from the terrain plus nearby elevation control
    ''' points, and xsSubSet decides which source covers which stretch. Bank stations, or for
    ''' EntireXS the stations of the outermost nearby control points, split the line. Terrain fills
    ''' one side of that split and control points within nearDistance of the line fill the other,
    ''' and a HashSet keeps any station from appearing twice.
    ''' </summary>
    Public Shared Function ComputeProfileUsingControlPoints(xsLayer As RASXS, xsid As Integer, elevationPtLayer As ElevationControlPointLayer, nearDistance As Double, xsSubSet As XSSubSet) As Profile
        ' An out-of-range xsid shows an error box and returns Nothing, which leaves the caller's
        ' cached profile empty.
        If xsid > xsLayer.FeatureCount - 1 Then
            MessageBox.Show("Feature does not exist", "Feature Does Not Exist", MessageBoxButtons.Ok, MessageBoxIcon.Error_)
            Return Nothing
        End If

        Dim layer = elevationPtLayer

        Dim xsLine As Polyline = xsLayer.GetPolyline(xsid)
        Dim crossSectionPoints As List(Of PointM) = New List(Of PointM)

        ' Same save, switch to terrain, read and restore sequence as in ComputeProfile, so the
        ' layer's profile settings are unchanged afterwards.
        Dim infoBefore = xsLayer.GetProfileProperties(xsid)
        xsLayer.SetProfileTrackTerrain(xsid)
        Dim xsCutLineCurrentProfile As Profile = xsLayer.GetProfile(xsid)
        xsLayer.SetProfileProperties(xsid, infoBefore)

        'Compute over the near distance.
        Dim nearDistExtent As Extent = xsLine.ComputeExtent()

        ' The cut line's extent is grown by twice nearDistance, and the quadtree is built for that
        ' box before it is queried; returned points are still filtered below by their distance to
        ' the line.
        nearDistExtent = nearDistExtent.Extend(nearDistance * 2)
        layer.EnsureQuadtree(nearDistExtent)

        'Find edge points with zero stationing.
        'Adjust XS to Zero for these computations only
        Dim leftBankFromZero As Single
        Dim rightBankFromZero As Single
        Dim nearbyPolyPoints As List(Of Integer) = layer.SpatialQueryFIDs(nearDistExtent)

        'ensure we have enough points.
        If (xsCutLineCurrentProfile.Count > 0) Then
            If (xsSubSet = XSSubSet.ChannelOnly) OrElse (xsSubSet = XSSubSet.OverBanksOnly) Then
                Dim startStation As Double = xsCutLineCurrentProfile.First().X
                ' Bank stations are shifted by the profile's first station so they line up with
                ' the profile once it is moved to zero stationing.
                xsCutLineCurrentProfile.AdjustToZeroStationing()

                'set left and right bank from zero here...
                leftBankFromZero = xsLayer.GetLeftBankStation(xsid)
                rightBankFromZero = xsLayer.GetRightBankStation(xsid)

                ' Each bank adds exactly one entry, so crossSectionPoints(0) is the left split and
                ' (1) the right. A bank inside the profile range, with 1 unit of slack, is
                ' interpolated; one further out snaps to the first or last profile point; a NaN
                ' left or right bank takes the first or last point respectively.
                If (Not Single.IsNaN(leftBankFromZero)) Then
                    leftBankFromZero -= CSng(startStation)
                    If leftBankFromZero >= xsCutLineCurrentProfile.MinX - 1 AndAlso leftBankFromZero <= xsCutLineCurrentProfile.MaxX + 1 Then
                        crossSectionPoints.Add(New PointM(leftBankFromZero, xsCutLineCurrentProfile.InterpolateY(leftBankFromZero)))
                    ElseIf leftBankFromZero < xsCutLineCurrentProfile.MinX - 1 Then
                        crossSectionPoints.Add(xsCutLineCurrentProfile(0).ToPointM())
                    ElseIf leftBankFromZero > xsCutLineCurrentProfile.MaxX + 1 Then
                        crossSectionPoints.Add(xsCutLineCurrentProfile(xsCutLineCurrentProfile.Count - 1).ToPointM)
                    End If
                Else
                    crossSectionPoints.Add(xsCutLineCurrentProfile(0).ToPointM())
                End If

                If (Not Single.IsNaN(rightBankFromZero)) Then
                    rightBankFromZero -= CSng(startStation)
                    If rightBankFromZero >= xsCutLineCurrentProfile.MinX - 1 AndAlso rightBankFromZero <= xsCutLineCurrentProfile.MaxX + 1 Then
                        crossSectionPoints.Add(New PointM(rightBankFromZero, xsCutLineCurrentProfile.InterpolateY(rightBankFromZero)))
                    ElseIf rightBankFromZero < xsCutLineCurrentProfile.MinX - 1 Then
                        crossSectionPoints.Add(xsCutLineCurrentProfile(0).ToPointM())
                    ElseIf rightBankFromZero > xsCutLineCurrentProfile.MaxX + 1 Then
                        crossSectionPoints.Add(xsCutLineCurrentProfile(xsCutLineCurrentProfile.Count - 1).ToPointM)
                    End If
                Else
                    crossSectionPoints.Add(xsCutLineCurrentProfile(xsCutLineCurrentProfile.Count - 1).ToPointM)
                End If

            End If

        End If

        'If we don't have a valid queries fid we need to add two more.
        If xsSubSet = XSSubSet.EntireXS Then
            'Find Minimum and Maximum points
            Dim leftMostElevation As Single = 0
            ' The start values are replaced by any accepted station. With no accepted control
            ' points the pair stays Double.MaxValue and Double.MinValue, so the terrain pass below
            ' keeps every terrain point.
            Dim leftMostStation As Double = Double.MaxValue

            ' rightMostelevation tracks the largest station and rightMostStation the elevation
            ' there, which is the order the PointM below takes them in.
            Dim rightMostStation As Single = 0
            Dim rightMostelevation As Double = Double.MinValue

            'Find leftmost and rightmost points
            For i As Integer = 0 To nearbyPolyPoints.Count - 1

                Dim pt As PointM = layer(nearbyPolyPoints(i)).PointM
                Dim el As Single = layer.GetElevation(nearbyPolyPoints(i))

                ' Control points without an elevation are ignored here and again in the insertion
                ' loop.
                If (Double.IsNaN(el)) Then Continue For

                Dim distToLine As Double = 0.0
                Dim onPoint As PointOnPolyline = xsLine.NearestPointOnPolyline(pt, distToLine)

                If (distToLine <= nearDistance) Then
                    Dim dist As Double = xsLine.DistanceAlong(onPoint)

                    If (dist < leftMostStation) Then
                        leftMostStation = dist
                        leftMostElevation = el
                    End If

                    If (dist > rightMostelevation) Then
                        rightMostelevation = dist
                        rightMostStation = el
                    End If
                End If
            Next

            crossSectionPoints.Add(New PointM(leftMostStation, leftMostElevation))
            crossSectionPoints.Add(New PointM(rightMostelevation, rightMostStation))
        End If

        Dim ip As New Profile
        ' Holds the stations already in the profile; a control point landing exactly on one is
        ' dropped, so the profile never holds two elevations at one station.
        Dim distancesAddedToProfile As New HashSet(Of Double)

        If (xsCutLineCurrentProfile IsNot Nothing) Then
            'Add original points from cross-section.
            For i = 0 To xsCutLineCurrentProfile.Count - 1

                Dim pt As Point2D = xsCutLineCurrentProfile(i)
                Dim pt2D As Point2D

                pt2D = Nothing
                pt2D.X = pt.X
                pt2D.Y = pt.Y

                'This is only an account of adding XS Points preserving subregion when within the first set of points
                'These criteria will always be met when CrossSectionPoints is empty.
                'Once assigned the outer point extent create an envelope to add additional points in between any preserved subregion
                If (Not distancesAddedToProfile.Contains(pt2D.X)) Then

                    ' ChannelOnly and EntireXS keep terrain at or outside the split, bank stations
                    ' included; OverBanksOnly keeps terrain strictly inside it.
                    If (xsSubSet = XSSubSet.ChannelOnly) OrElse (xsSubSet = XSSubSet.EntireXS) Then
                        'Always within this condition unless we have no point buds to start.
                        If (pt2D.X <= crossSectionPoints(0).X OrElse pt2D.X >= crossSectionPoints(1).X) Then
                            ip.Add(pt2D)
                            distancesAddedToProfile.Add(pt2D.X)
                        End If
                    ElseIf (xsSubSet = XSSubSet.OverBanksOnly) Then
                        If (pt2D.X > crossSectionPoints(0).X AndAlso pt2D.X < crossSectionPoints(1).X) Then
                            ip.Add(pt2D)
                            distancesAddedToProfile.Add(pt2D.X)
                        End If
                    End If

                End If

            Next
        End If

        ip.SortByStation()

        'Now, the logic is a bit backwards, but with a sorted X we should be fine.
        For i As Integer = 0 To nearbyPolyPoints.Count - 1

            Dim pt As PointM = layer(nearbyPolyPoints(i)).PointM
            Dim el As Single = layer.GetElevation(nearbyPolyPoints(i))

            If (Double.IsNaN(el)) Then Continue For

            Dim distToLine As Double = 0.0
            Dim onPoint As PointOnPolyline = xsLine.NearestPointOnPolyline(pt, distToLine)

            ' Only control points within nearDistance of the cut line count, each placed at the
            ' station of its nearest point on the line.
            If (distToLine <= nearDistance) Then
                Dim dist As Double = xsLine.DistanceAlong(onPoint)

                If (Not distancesAddedToProfile.Contains(dist)) Then

                    'The added conditionals only add points if the defined region criteria is met.
                    If (xsSubSet = XSSubSet.ChannelOnly) Then
                        ' ChannelOnly accepts control points between the splits inclusive,
                        ' OverBanksOnly only those strictly outside, and EntireXS every one that
                        ' passed the distance test; any other subset throws.
                        If (crossSectionPoints.Count = 0) OrElse (dist >= crossSectionPoints(0).X AndAlso dist <= crossSectionPoints(1).X) Then
                            ip.Add(dist, el)
                            distancesAddedToProfile.Add(dist)
                        End If
                    ElseIf (xsSubSet = XSSubSet.OverBanksOnly) Then
                        If (crossSectionPoints.Count = 0) OrElse (dist < crossSectionPoints(0).X OrElse dist > crossSectionPoints(1).X) Then
                            ip.Add(dist, el)
                            distancesAddedToProfile.Add(dist)
                        End If
                    ElseIf (xsSubSet = XSSubSet.EntireXS) Then
                        ip.Add(dist, el)
                        distancesAddedToProfile.Add(dist)
                    Else
                        Throw New NotImplementedException()
                    End If
                End If
            End If

        Next

        ' Control points arrive in query order, so the final sort puts the combined profile in
        ' station order.
        ip.SortByStation()

        Return ip
    End Function

    ''' <summary>
    ''' Computes on the first call or after InvalidateProfile and otherwise returns the cached
    ''' instance; it returns Nothing when the computation produced none.
    ''' </summary>
    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        ComputeProfileIfNeeded()
        Return _profile
    End Function


End Class
