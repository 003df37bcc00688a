''' <summary>
''' GeomProp holds properties at every sample elevation. HydrProp is the thinned table used for
''' conveyance interpolation, and both ascend in elevation.
''' </summary>
Public Class ProfileHydraulicPropertiesTable

    Public GeomProp() As HydraulicProperties = Nothing
    Public HydrProp() As HydraulicProperties = Nothing

    ''' <summary>
    ''' kTolRatio is a relative conveyance tolerance. Zero, a negative value or NaN makes HydrProp
    ''' identical to GeomProp.
    ''' </summary>
    Public Sub New(profile As Profile, elevTol As Single, kTolRatio As Single, laminarDepth As Single, Optional showDebugPlots As Boolean = False)

        Dim minElev As Single = profile.MinElevation
        Dim elevRange As Single = profile.MaxElevation - minElev
        Dim width As Single = profile.Last.X - profile.First.X

        'handle the case with a horizontal profile, no sub-intervals needed
        If elevRange <= 0.0 Then
            ' A flat profile needs no slicing. With laminarDepth, a second row holds a rectangle,
            ' for example width 10 and depth 0.1 give area 1.
            If laminarDepth = 0 Then
                ReDim HydrProp(0)
                HydrProp(0) = New HydraulicProperties(minElev, 0.0!, width, width, width * 0.5!)
                GeomProp = HydrProp
            Else
                ReDim HydrProp(1)
                HydrProp(0) = New HydraulicProperties(minElev, 0.0!, width, width, width * 0.5!)
                HydrProp(1) = New HydraulicProperties(minElev + laminarDepth, width * laminarDepth, width, width, width * 0.5!)
            End If
            GeomProp = HydrProp
            Exit Sub
        End If

        'Compute all the HydraulicProperties at the profile's vertices.
        Dim elevs() As Single = ComputeSampleElevations(profile, minElev, laminarDepth, elevTol)
        GeomProp = ComputeProfileHydraulicProperties(profile, elevs)

        'Nothing needs to be done when tolerance is zero
        If kTolRatio <= 0.0 OrElse Single.IsNaN(kTolRatio) Then
            HydrProp = GeomProp
            Exit Sub
        End If

        'visualize only when requested
        If showDebugPlots = True Then Plot(profile)
        If showDebugPlots = True Then Plot(GeomProp, "Geometry")

        'create a table refined by bisection until the conveyance interpolation tolerance is met
        'The conveyance is linearly interpoated between these sample elevations
        'this allows for a good, continuous representation of conveyance
        Dim interKProp As New List(Of HydraulicProperties)
        interKProp.Add(GeomProp(0))
        ' The laminar row is copied as is, with no refinement between the bed and the laminar
        ' level.
        If laminarDepth > 0 Then
            interKProp.Add(GeomProp(1))
            For i As Integer = 2 To GeomProp.Count - 1
                EnsureHPInterpolationTolerance(elevTol, kTolRatio, GeomProp(i - 1), GeomProp(i), interKProp)
            Next
        Else
            For i As Integer = 1 To GeomProp.Count - 1
                EnsureHPInterpolationTolerance(elevTol, kTolRatio, GeomProp(i - 1), GeomProp(i), interKProp)
            Next
        End If
        If showDebugPlots = True Then Plot(interKProp.ToArray, "Interpolation KRatio")

        'Simplify the table based on whether the linear interpolation of k is close enough to the k from the computed geometry
        Dim filteredProp As New List(Of HydraulicProperties)
        filteredProp.Add(interKProp(0))
        For i As Integer = 1 To interKProp.Count - 1
            Dim ip As HydraulicProperties = interKProp(i)

            Dim curKprime As Single = ip.Conveyance

            Dim lk As HydraulicProperties = filteredProp.Last
            Dim projK As Single = lk.ProjectedConveyance(ip.Elevation)

            'filtering (not adding) the sub-intervals is driven primarily by large conveyance gradients in the cross section
            If curKprime > projK Then
                'on a elevation grid there should be no duplicate elevations, but conceivably the profile could be vertical in the top most part
                'when this happens this doesn't work. 
                If lk.Elevation <> interKProp(i - 1).Elevation Then
                    Dim minI As HydraulicProperties = interKProp(i - 1)
                    Dim maxI As HydraulicProperties = interKProp(i)
                    Dim midP As HydraulicProperties = minI.MidPoint(maxI, HydraulicProperties.AreaInterpolation.Trapazoidal)
                    ' At most 8 halvings narrow the elevation where the real conveyance crosses
                    ' the projection. The search also stops once the bracket is narrower than
                    ' elevTol.
                    For j As Integer = 1 To 8
                        If maxI.Elevation - minI.Elevation < elevTol Then Exit For
                        If midP.Conveyance < lk.ProjectedConveyance(midP.Elevation) Then
                            minI = midP
                        Else
                            maxI = midP
                        End If
                        midP = minI.MidPoint(maxI, HydraulicProperties.AreaInterpolation.Trapazoidal)
                    Next
                    filteredProp.Add(midP)
                End If

                'add this slice
                filteredProp.Add(ip)
            End If
        Next

        'remove intervals where the linear interpolation of k from filteredProp 
        'is close enough to the k at the same elevation from the trae geometric k
        FilterOnConveyance(kTolRatio, filteredProp)
        If showDebugPlots Then Plot(filteredProp.ToArray, "Filtered")

        'Ensure the table extends beyond the water surface elevation 
        'so a consistent interpolation of stage from area and stage from storage 
        'can work between the mesh grid resolution
        If filteredProp.Last.TopWidth < interKProp.Last.TopWidth Then
            Dim eAdd As Single = 1.0!
            ' Each step adds one elevation unit over the profile's full horizontal extent. For
            ' example, a width of 50 adds 50 area per step.
            Dim aAdd As Single = eAdd * width
            ' last is a structure copy, so raising its elevation and area leaves interKProp
            ' unchanged. TopWidth and WettedPerimeter stay fixed, so only the added area raises
            ' conveyance.
            Dim last As HydraulicProperties = interKProp.Last
            Dim projK As Single
            Dim prev As HydraulicProperties
            Do
                prev = last
                last.Elevation += eAdd
                last.Area += aAdd
                projK = last.Conveyance
            Loop Until (projK > (filteredProp.Last.ProjectedConveyance(last.Elevation)))
            Dim lowP As HydraulicProperties = prev.MidPoint(last, HydraulicProperties.AreaInterpolation.Trapazoidal)

            For j As Integer = 1 To 8
                If last.Elevation - prev.Elevation < elevTol Then Exit For
                Dim k As Single = lowP.Conveyance()
                If k < filteredProp.Last.ProjectedConveyance(lowP.Elevation) Then
                    prev = lowP
                Else
                    last = lowP
                End If
                lowP = prev.MidPoint(last, HydraulicProperties.AreaInterpolation.Trapazoidal)
            Next

            filteredProp.Add(lowP)

        End If

        If showDebugPlots Then Plot(filteredProp.ToArray, "Modified for Hydraulics")
        HydrProp = filteredProp.ToArray

    End Sub

    Private Function ComputeSampleElevations(profile As Profile, minElev As Single, laminarDepth As Single, elevTol As Single) As Single()

        'measure the profile from the bottom up.
        'add slice levels at all node elevations, plus including minimum node elevation
        Dim elevations = New List(Of Single)
        elevations.Add(minElev)

        'start adding elevations at a laminar depth
        If laminarDepth > 0 Then elevations.Add(minElev + laminarDepth)
        For i As Integer = 0 To profile.Count - 1
            ' Vertices below the laminar level are covered by the laminar slice already added.
            If laminarDepth > 0 And profile.Item(i).Y < minElev + laminarDepth Then Continue For
            ' Vertices within elevTol of their neighbour add a sample elevTol above the higher
            ' one, so the near-flat segment is sampled just wet. For example, 10.000 and 10.005
            ' with elevTol 0.01 give 10.015.
            If i > 0 AndAlso Math.Abs(profile.Item(i).Y - profile.Item(i - 1).Y) <= elevTol Then
                elevations.Add(Math.Max(profile(i).Y, profile(i - 1).Y) + elevTol)
            Else
                elevations.Add(profile.Item(i).Y)
            End If

        Next

        elevations.Sort()

        'remove duplicates
        Dim tol As Single = elevTol * 0.99999!
        Dim uniqueElevs As New List(Of Single)(elevations.Count)
        uniqueElevs.Add(elevations.First)
        For i As Integer = 1 To elevations.Count - 1
            If elevations(i) > uniqueElevs.Last + tol Then uniqueElevs.Add(elevations(i))
        Next

        'add at least one slice above the top of the channel
        If uniqueElevs.Last < elevations.Last Then uniqueElevs.Add(elevations.Last + elevTol)

        Return uniqueElevs.ToArray

    End Function

    ''' <summary>
    ''' This assumes the profile is ordered left to right in X. CentroidX accumulates the first
    ''' moment of area and is divided by area at the end.
    ''' </summary>
    Friend Shared Function ComputeProfileHydraulicProperties(profile As Profile, elevations() As Single) As HydraulicProperties()

        Dim HD(elevations.Count - 1) As HydraulicProperties
        Dim lastCentroidX As Single
        'prepare them for adding the properties from each segment
        For ie As Integer = 0 To elevations.Count - 1
            ' Entries start as zeroed structures, so only the elevation is set before the segments
            ' add their contributions.
            HD(ie).Elevation = elevations(ie)
        Next

        For i As Integer = 1 To profile.Count - 1

            'knowing this is ordered in left to right
            Dim p0 As Point2D = profile(i - 1)
            Dim p1 As Point2D = profile(i)

            'skip trapeziods with undefined global coordinates
            If p0.IsUndefined OrElse p1.IsUndefined Then Continue For

            Dim base As Single = p0.X
            'compute the width using the local coordinates
            Dim width As Single = p1.X - p0.X

            'for computing weighted centroids locally
            Dim mid As Single = base + width * 0.5

            If p0.Y = p1.Y Then
                'horizontal segments can be handled analytically
                'only the depth varies in the discrete slices
                Dim elev As Single = p0.Y
                For ie = 0 To HD.Count - 1
                    Dim z As Single = HD(ie).Elevation
                    If z < elev Then Continue For 'not deep enough to add to any integral
                    ' At the bed slice (index 0), a flat segment lying exactly at z still adds its
                    ' top width and perimeter with zero area. At higher slices an exact match adds
                    ' nothing.
                    If z > elev OrElse ie = 0 Then 'bizarre to use the first comparison, but it keeps the loop unswitched
                        Dim addedArea As Single = (z - elev) * width
                        Dim addedMoment As Single = addedArea * mid
                        'same discrete depth above elev
                        HD(ie).Area += addedArea
                        HD(ie).TopWidth += width
                        HD(ie).WettedPerimeter += width
                        HD(ie).CentroidX += addedMoment
                    End If
                    'else the discrete depth is below elev so the area would be 0
                    'skip all the slices with depths below elev that will have no area and no weight in the centroid X
                Next
            Else
                'this edge is sloping so weirs are the only discrete part of the polygon

                Dim high As Single
                Dim low As Single
                Dim rightBank As Boolean
                If p0.Y < p1.Y Then
                    'this is going from left to right
                    'right is interior to the region for this piece
                    low = p0.Y
                    high = p1.Y
                    rightBank = True
                Else
                    'this is going from right to left
                    'left is exterior to the region
                    high = p0.Y
                    low = p1.Y
                    rightBank = False
                End If

                Dim wetPerimeterAdd As Single = p0.DistanceTo(p1)
                Dim range As Single = high - low
                ' This is the whole wet triangle beneath the segment once the water reaches high.
                Dim addedTrapazoidArea As Single = width * (high - low) * 0.5!

                'add the properties to all the HP's above the bottom point
                For ie As Integer = 0 To HD.Count - 1
                    Dim z As Single = HD(ie).Elevation
                    If z <= low Then Continue For 'this is too low to inteberact with this surface directly
                    If z >= high Then
                        'area considerations are trivial: this is above the rectangle and the trapazoid
                        'now for the other functions add them assuming the weir is the boundary
                        Dim rectHeight As Single = z - high
                        Dim addedRectArea As Single = rectHeight * width
                        HD(ie).Area += addedTrapazoidArea + addedRectArea
                        HD(ie).TopWidth += width
                        HD(ie).WettedPerimeter += wetPerimeterAdd
                        If rightBank Then
                            ' The wet triangle over a rising segment has two vertices at x0, so
                            ' its centroid is a third of the width from p0. For a falling segment
                            ' it is a third of the width in from p1.
                            HD(ie).CentroidX += addedRectArea * mid + addedTrapazoidArea * (base + width / 3)
                        Else
                            HD(ie).CentroidX += addedRectArea * mid + addedTrapazoidArea * (p1.X - width / 3)
                        End If
                    Else
                        'simple linear interpolation is used to affix the parameters of this intersection
                        Dim segmentDepth As Single = z - low
                        Dim segmentTw As Single = (segmentDepth / range)
                        Dim addedRectTopWidth As Single = width * segmentTw
                        Dim addedRectArea As Single = addedRectTopWidth * segmentDepth * 0.5!
                        HD(ie).Area += addedRectArea
                        HD(ie).TopWidth += addedRectTopWidth
                        HD(ie).WettedPerimeter += (segmentTw * wetPerimeterAdd)
                        If rightBank Then
                            HD(ie).CentroidX += addedRectArea * (base + addedRectTopWidth / 3)
                        Else
                            HD(ie).CentroidX += addedRectArea * (p1.X - addedRectTopWidth / 3)
                        End If

                    End If
                Next
            End If
        Next

        ' Scanning downward lets dry rows take the centroid of the nearest wet row above. A dry
        ' row with no wet row above keeps 0.
        For ie As Integer = HD.Count - 1 To 0 Step -1
            If HD(ie).Area > 0.0 Then
                HD(ie).CentroidX = HD(ie).CentroidX / HD(ie).Area
                lastCentroidX = HD(ie).CentroidX
            Else
                HD(ie).CentroidX = lastCentroidX
            End If
        Next

        Return HD

    End Function

    ''' <summary>
    ''' Refines only where conveyance rises and the gap exceeds elevTol. The midpoint is
    ''' interpolated from the endpoints, not recomputed from the profile. Only the lower half is
    ''' subdivided again. maxHP is always appended last, so the output stays ascending in elevation.
    ''' </summary>
    Private Sub EnsureHPInterpolationTolerance(elevTol As Single, kTolRatio As Single, minHP As HydraulicProperties, maxHP As HydraulicProperties, hydrProp As List(Of HydraulicProperties))

        Dim minK As Single = minHP.Conveyance
        Dim maxK As Single = maxHP.Conveyance
        Dim deltaElev As Single = maxHP.Elevation - minHP.Elevation

        If minK < maxK And deltaElev > elevTol Then
            Dim ave As Single = (minK + maxK) * 0.5

            Dim mid As HydraulicProperties = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal)
            Dim midK As Single = mid.Conveyance
            ' The deviation is measured relative to the endpoint average. For example, an average
            ' of 100 and a midK of 96 give 0.04.
            Dim midTol As Single = ConveyanceTolRatio(ave, midK)
            If midTol > kTolRatio Then
                EnsureHPInterpolationTolerance(elevTol, kTolRatio, minHP, mid, hydrProp)
            End If
        End If
        hydrProp.Add(maxHP)
    End Sub

    Public Function InterpolateConveyance(elev As Single, belowHP As HydraulicProperties, aboveHP As HydraulicProperties) As Single

        Dim params As New InterpolateProperties(elev, belowHP, aboveHP)

        Dim belowK As Single = belowHP.Conveyance
        Dim aboveK As Single = aboveHP.Conveyance

        Return params.InterpolateValue(belowK, aboveK)

    End Function

    Private Function InterpolateHPGeometrically(elev As Single, belowHP As HydraulicProperties, aboveHP As HydraulicProperties) As HydraulicProperties

        Dim params As New InterpolateProperties(elev, belowHP, aboveHP)

        Dim topWidth As Single = params.InterpolateValue(belowHP.TopWidth, aboveHP.TopWidth)
        Dim wetPerim As Single = params.InterpolateValue(belowHP.WettedPerimeter, aboveHP.WettedPerimeter)
        Dim centroidX As Single = params.InterpolateValue(belowHP.CentroidX, aboveHP.CentroidX)

        'linear interpolation of area over-estimates it. Fit it better with this trapazoidal region estimate
        Dim area As Single = belowHP.Area + belowHP.TopWidth * params.ElevDelta + (topWidth - belowHP.TopWidth) * params.ElevDelta * 0.5

        Return New HydraulicProperties(elev, area, topWidth, wetPerim, centroidX)

    End Function

    ''' <summary>
    ''' The ratio is relative to basek, so a zero basek gives infinity or NaN. For example, 100
    ''' against 97 gives 0.03.
    ''' </summary>
    Private Function ConveyanceTolRatio(basek As Single, compareK As Single) As Single
        Return Math.Abs(basek - compareK) / basek
    End Function

    Private Sub FilterOnConveyance(KTolRatio As Single, HPs As List(Of HydraulicProperties))

        'define return value to be a collection of indices
        Dim newHPindex As New List(Of Integer)(HPs.Count)
        'the first and last are always included in the return
        Dim first As Integer = 0
        Dim last As Integer = HPs.Count - 1

        newHPindex.Add(first)
        newHPindex.Add(last)

        ' keepIndex is filled in no particular order. Only membership matters, because it is
        ' turned into the keepNow flags.
        FilterDouglasPeuckerRamer(first, last, KTolRatio, HPs, newHPindex)

        If newHPindex.Count <> HPs.Count Then
            Dim keepNow(HPs.Count - 1) As Boolean
            For Each j As Integer In newHPindex
                keepNow(j) = True
            Next

            'Now remove the rejects from the end of the list
            Dim rejectCount As Integer = 0
            'last will never be rejected and it can't move
            For j As Integer = 0 To HPs.Count - 1
                If keepNow(j) Then
                    If rejectCount > 0 Then HPs(j - rejectCount) = HPs(j)
                Else
                    rejectCount += 1
                End If
            Next
            ' The compacted copy of the last row ends up at Count - rejectCount - 1. Removing from
            ' there leaves the untouched original last row at the end, so it appears exactly once.
            HPs.RemoveRange(HPs.Count - rejectCount - 1, rejectCount)
        End If

    End Sub

    ''' <summary>
    ''' The Ramer–Douglas–Peucker recursively finds the greatest relative distance between the two paths 
    ''' This is by linearly interpolating the conveyance between the two outer elevations and comparing it 
    ''' with the actual conveyance at the elevation of measurement.
    ''' </summary>
    Private Sub FilterDouglasPeuckerRamer(first As Integer, last As Integer, KTolRatio As Single, HPs As List(Of HydraulicProperties), keepIndex As List(Of Integer))

        'There is still a gap between first and last
        If last - first <= 1 Then Exit Sub

        'Find the farthest from the line
        Dim farDist As Single = 0.0!
        Dim farIndex As Integer = 0
        For j As Integer = first + 1 To last - 1
            Dim hpT As HydraulicProperties = HPs(j)
            Dim projK As Single = InterpolateConveyance(hpT.Elevation, HPs(first), HPs(last))
            ' Deviation is taken relative to the real conveyance at that row.
            Dim q As Single = ConveyanceTolRatio(hpT.Conveyance, projK)
            If q > farDist Then
                farDist = q
                farIndex = j
            End If
        Next

        ' When every interior row is within tolerance, none of them is kept.
        If farDist > KTolRatio Then
            keepIndex.Add(farIndex)
            'the farthest is macro to these outer intervals, so parse the notes recursively in each of the remaining intervals
            FilterDouglasPeuckerRamer(first, farIndex, KTolRatio, HPs, keepIndex)
            FilterDouglasPeuckerRamer(farIndex, last, KTolRatio, HPs, keepIndex)
        End If
        'all other intervals are within the accuracy limits of the solutions
    End Sub

    ''' <summary>
    ''' HydrProp areas must be ascending for the binary search. A target at or below the first row's
    ''' area returns the first centroid.
    ''' </summary>
    Public Function ComputeCentroidAtArea(areaFraction As Single) As Single
        Dim targetArea As Single = HydrProp.Last.Area * areaFraction

        If targetArea <= HydrProp.First.Area Then Return HydrProp.First.CentroidX

        ' Only Area is set, because AreaComparer compares nothing else.
        Dim testHP As New HydraulicProperties(0, targetArea, 0, 0, 0)
        Dim j As Integer = Array.BinarySearch(HydrProp, testHP, New AreaComparer)
        If j >= 0 Then
            Return HydrProp(j).CentroidX
        ElseIf j < 0 Then
            'compile and index to the bounds of this binary search
            j = Not (j)
            'interpolate in both area and centroid X
            Dim aboveFrac As Single = (targetArea - HydrProp(j - 1).Area) / (HydrProp(j).Area - HydrProp(j - 1).Area)
            Dim belowFrac As Single = 1.0F - aboveFrac
            Return (HydrProp(j).CentroidX * aboveFrac + HydrProp(j - 1).CentroidX * belowFrac)
        End If


        Return HydrProp.First.CentroidX
    End Function


    Public Structure HydraulicProperties
        Public Elevation As Single
        Public Area As Single
        Public TopWidth As Single
        Public WettedPerimeter As Single
        Public CentroidX As Single

        Public Sub New(elev As Single, a As Single, tw As Single, wp As Single, centX As Single)
            Elevation = elev
            Area = a
            TopWidth = tw
            WettedPerimeter = wp
            CentroidX = centX
        End Sub

        Public Sub Clear()
            Elevation = 0.0!
            Area = 0.0!
            WettedPerimeter = 0.0!
            TopWidth = 0.0!
            CentroidX = 0.0!
        End Sub

        Public Function HydraulicDepth() As Single
            If TopWidth = 0 Then
                Return 0!
            Else
                Return Area / TopWidth
            End If
        End Function

        Public Function HydraulicRadius() As Single
            If WettedPerimeter = 0 Then
                Return 0!
            Else
                Return Area / WettedPerimeter
            End If
        End Function

        ''' <summary>
        ''' This is Manning conveyance, A·R^(2/3)/n. This class compares conveyances only against
        ''' others computed with the same default n, so n cancels out of every ratio.
        ''' </summary>
        Public Function Conveyance(Optional mannN As Single = 0.03!) As Single
            Return Area * HydraulicRadius() ^ (2 / 3) / mannN
        End Function

        ''' <summary>
        ''' This extends the row upward as if between vertical walls: area grows by TopWidth·dz and
        ''' perimeter by 2·dz. For example, A=10, TW=5, WP=6 and dz=1 give A=15 and WP=8.
        ''' </summary>
        Public Function ProjectedConveyance(elevAbove As Single, Optional mannN As Single = 0.03!) As Single
            Dim rh As Single
            Dim cs As Single
            Dim wp As Single

            Dim dz As Single = elevAbove - Elevation
            cs = Area + TopWidth * dz
            wp = WettedPerimeter + dz * 2.0
            rh = cs / wp
            Return cs * rh ^ (2 / 3) / mannN

        End Function

        Public Enum AreaInterpolation
            Linear = 0
            Trapazoidal = 1
        End Enum

        ''' <summary>
        ''' Trapezoidal area is integrated up from the lower row using the average of its top width
        ''' and the midpoint top width. For example, a lower row at 0 with area 0 and TW 2, and an
        ''' upper row at 2 with TW 6, give a mid TW of 4 and an area of (2+4)/2·1 = 3.
        ''' </summary>
        Public Function MidPoint(hp As HydraulicProperties, areaInter As AreaInterpolation) As HydraulicProperties

            'create a new empty property
            Dim retVal As New HydraulicProperties
            retVal.Elevation = (Elevation + hp.Elevation) * 0.5!
            retVal.TopWidth = (TopWidth + hp.TopWidth) * 0.5!
            retVal.WettedPerimeter = (WettedPerimeter + hp.WettedPerimeter) * 0.5!
            retVal.CentroidX = (CentroidX + hp.CentroidX) * 0.5!
            If areaInter = AreaInterpolation.Linear Then
                retVal.Area = (Area + hp.Area) * 0.5!
                'trapazoidal intergration
            Else
                'different interpretations of the mid left based on which is lower
                If Elevation < hp.Elevation Then
                    Dim dz As Single = retVal.Elevation - Elevation
                    retVal.Area = Area + (TopWidth + retVal.TopWidth) * 0.5 * dz
                Else
                    Dim dz As Single = retVal.Elevation - hp.Elevation
                    retVal.Area = hp.Area + (hp.TopWidth + retVal.TopWidth) * 0.5 * dz
                End If
            End If
            Return retVal
        End Function

        Public Overrides Function ToString() As String
            Return "el=" & Format(Elevation) & " a=" & Format(Area) & " tw=" & Format(TopWidth) & " wp=" & Format(WettedPerimeter) & " cx=" & CentroidX
        End Function


    End Structure

    ''' <summary>
    ''' This requires distinct elevations, because equal ones divide by zero.
    ''' </summary>
    Private Structure InterpolateProperties

        Public AboveFrac As Single
        Public BelowFrac As Single
        Public ElevDelta As Single

        Public Sub New(elev As Single, belowHP As HydraulicProperties, aboveHP As HydraulicProperties)
            ElevDelta = elev - belowHP.Elevation
            AboveFrac = ElevDelta / (aboveHP.Elevation - belowHP.Elevation)
            BelowFrac = 1.0 - AboveFrac
        End Sub

        Public Function InterpolateValue(belowValue As Single, aboveValue As Single) As Single
            Return belowValue * BelowFrac + aboveValue * AboveFrac
        End Function

    End Structure

    Public Class ElevationComparer
        Implements IComparer(Of HydraulicProperties)

        Public Function Compare(a As HydraulicProperties, b As HydraulicProperties) As Integer Implements IComparer(Of HydraulicProperties).Compare
            Return a.Elevation.CompareTo(b.Elevation)
        End Function

    End Class

    Public Class AreaComparer
        Implements IComparer(Of HydraulicProperties)

        Public Function Compare(a As HydraulicProperties, b As HydraulicProperties) As Integer Implements IComparer(Of HydraulicProperties).Compare
            Return a.Area.CompareTo(b.Area)
        End Function

    End Class

    Public Sub ToImmediateWindow(title As String, HP() As HydraulicProperties)
        Debug.WriteLine(title)
        For i As Integer = 0 To HP.Count - 1
        Next
    End Sub

    Private Sub Plot(profile As Profile)
    End Sub

    Private Sub Plot(HD() As HydraulicProperties, title As String)
    End Sub
End Class
