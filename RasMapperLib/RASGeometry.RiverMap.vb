' Builds a RiverMap that summarizes the geometry's storage areas, 2D meshes, junctions, rivers and
' reaches, banklines, cross sections, flow path lines, river stations and structures, and attaches
' validation errors to each entry. The order of the sections matters because later steps look up
' earlier entries by name. Storage areas and meshes must fill D2Connections, and junctions must
' exist, before reaches resolve their end connections. Reaches and their stationing data must be
' built before cross sections bind to them and compute stations. Any exception ends the build and
' marks the map invalid, but the partly filled map is still returned.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Geospatial.Core
Imports RasMapperLib.Mapping
Imports Utility.Extensions

Partial Public Class RASGeometry
    Inherits Layer
    Implements Utility.Systems.IStreamableObject


    ''' <summary>
    ''' When loadSpatialIntersectionData is False, all geometric checks are skipped: duplicate
    ''' points, the profile and bankline comparisons, and the river and flow path intersections.
    ''' Combined river polylines, user stationing and cumulative lengths are also not built. As a
    ''' result, cross sections bound to a reach get no channel station, distance or computed river
    ''' station.
    ''' </summary>
    Public Function CreateRiverMap(Optional loadSpatialIntersectionData As Boolean = True) As RiverMap
        ' Timing is used only for the debug message written at the end.
        Dim sw = Stopwatch.StartNew
        Dim map As New RiverMap
        map.HasSpatialData = loadSpatialIntersectionData
        ' Valid starts True, and only the Catch block below sets it back to False.
        map.Valid = True

        Try

            'Storage Areas
            For i = 0 To _StorageArea.FeatureCount - 1
                ' IDs are feature indexes, so a storage area and a mesh can share the same ID
                ' value.
                Dim sa As New RiverMap.StorageArea
                sa.ID = i
                sa.Name = _StorageArea.GetFeatureName(i)
                map.StorageAreas.Add(sa)

                ' Each storage area is also registered as a D2Connection under its own name, so
                ' reaches can attach to it by name. Storage areas are added before meshes, so if a
                ' storage area and a mesh share a name, the name lookups bind to the storage area.
                Dim c As New RiverMap.D2Connection
                c.Name = sa.Name
                c.ID = sa.ID
                map.D2Connections.Add(c)

                Dim p = StorageArea.Polygon(i)
                If Not p.IsValid Then sa.AddError("Invalid polygon.")

                'Check for Intersections
                If loadSpatialIntersectionData Then
                    ' The duplicate-point check runs only with spatial data; polygon validity is
                    ' checked either way.
                    If p.HasConsecutiveIdenticalPoints Then
                        sa.AddError("Polygon has duplicate points - consider filtering.")
                    End If
                End If
            Next

            'Add 2D Meshes
            For i = 0 To _D2FlowArea.FeatureCount - 1
                Dim m As New RiverMap.Mesh
                m.Name = _D2FlowArea.GetFeatureName(i)
                m.ID = i
                Dim mesh As MeshFV2D = _D2FlowArea.Meshes(i)
                ' A null mesh is replaced by MeshFV2D.NullMesh, so the counts can be read without
                ' a null check. Its IsComplete and StatusMessage then decide whether an error is
                ' added.
                If mesh Is Nothing Then mesh = MeshFV2D.NullMesh
                m.CellCount = mesh.CellCount
                m.NonVirtualCellCount = mesh.NonVirtualCellCount
                m.FaceCount = mesh.FaceCount
                m.FacePointCount = mesh.FacePointCount
                m.CellAverageSize = mesh.CellAverageSize
                If Not mesh.IsComplete Then m.AddError(mesh.StatusMessage)
                map.Meshes.Add(m)

                Dim c As New RiverMap.D2Connection
                c.Name = m.Name
                c.ID = m.ID
                map.D2Connections.Add(c)

                ' The perimeter polygon is read by the same index i, so perimeters are taken to
                ' line up one-to-one with the flow area features.
                Dim p = MeshPerimeters.Polygon(i)
                If Not p.IsValid Then m.AddError("Invalid perimeter polygon.")

                'Check for Intersections
                If loadSpatialIntersectionData Then
                    If p.HasConsecutiveIdenticalPoints Then
                        m.AddError("Polygon has duplicate points - consider filtering.")
                    End If
                End If
            Next

            'Add Junctions - whether a 2D connection is a Junction or Storage Area is determined by River connectivity
            For i = 0 To _Junctions.FeatureCount - 1
                Dim j As New RiverMap.Junction
                j.Name = _Junctions.GetFeatureName(i)
                j.ID = i
                ' The duplicate check runs before the Add, so only the second and later junctions
                ' with a name are flagged. Later name lookups use FirstOrDefault and therefore
                ' bind to the first one.
                If map.Junctions.Where(Function(x) x.Name = j.Name).Count > 0 Then j.AddError("Identical Junction name.")
                map.Junctions.Add(j)
            Next

            'Add Rivers and Reaches
            For i = 0 To _River.FeatureCount - 1
                Dim riverName = _River.GetRiverName(i)
                Dim reachName = _River.GetReachName(i)
                ' A reach feature with an empty river or reach name gets no Reach entry at all.
                ' Any cross section that names it later reports "Associated Reach not found."
                If Not String.IsNullOrEmpty(riverName) AndAlso Not String.IsNullOrEmpty(reachName) Then

                    ' Reaches are grouped under one River object per distinct river name, created
                    ' when the name is first seen.
                    Dim r = map.Rivers.FirstOrDefault(Function(x) x.Name = riverName)
                    If r Is Nothing Then
                        r = New RiverMap.River
                        r.Name = riverName
                        map.Rivers.Add(r)
                    End If

                    Dim reachPolyline = River.GetPolyline(i)

                    Dim reach As New RiverMap.Reach
                    reach.River = r
                    ' The reach ID is the river feature index. Later code reads the polyline back
                    ' with River.GetPolyline(rch.ID) and compares it with the polyline index from
                    ' cross section intersections.
                    reach.ID = i
                    reach.Length = reachPolyline.Length
                    reach.SegmentCount = reachPolyline.SegmentCount
                    reach.Name = reachName
                    ' Checked before r.Reaches.Add, so the first reach with a name on a river
                    ' stays unflagged.
                    If r.Reaches.FirstOrDefault(Function(x) x.Name = reachName) IsNot Nothing Then reach.AddError("Multiple identical Reaches on this River.")
                    If Not reachPolyline.IsValid Then reach.AddError("Invalid polyline")

                    'Check for Intersections
                    If loadSpatialIntersectionData Then
                        If reachPolyline.HasConsecutiveIdenticalPoints Then
                            reach.AddError("Polyline has duplicate points - consider filtering.")
                        End If
                    End If

                    r.Reaches.Add(reach)

                    Dim usName = River.GetUpstreamName(i)
                    ' Upstream end type is tested in order: junction, 2D area or storage area,
                    ' external. A failed name lookup adds an error and stores a MissingConnection.
                    ' An end of none of these types also gets a MissingConnection, but no error.
                    If _River.UpstreamIsJunction(i) Then
                        Dim j = map.Junctions.FirstOrDefault(Function(x) x.Name = usName)
                        If j Is Nothing Then
                            reach.AddError("Missing upstream Junction " & usName.InSingleQuotes)
                            reach.UpstreamConnection = New RiverMap.MissingConnection
                        Else
                            reach.UpstreamConnection = j
                            ' The reach leaves this junction at its upstream end, so it is one of
                            ' the junction's downstream reaches.
                            j.DSReaches.Add(reach)
                        End If
                    ElseIf River.UpstreamIs2DArea(i) OrElse River.UpstreamIsStorageArea(i) Then
                        Dim mesh = map.D2Connections.FirstOrDefault(Function(x) x.Name = usName)
                        If mesh Is Nothing Then
                            reach.AddError("Missing upstream Mesh/SA " & usName.InSingleQuotes)
                            reach.UpstreamConnection = New RiverMap.MissingConnection
                        Else
                            reach.UpstreamConnection = mesh
                            ' Meshes and storage areas share the D2Connections list, so one lookup
                            ' covers both end types.
                            mesh.DSReaches.Add(reach)
                        End If
                    ElseIf River.UpstreamIsExternal(i) Then
                        reach.UpstreamConnection = New RiverMap.ExternalConnection
                    Else
                        reach.UpstreamConnection = New RiverMap.MissingConnection
                    End If

                    Dim dsName = River.GetDownstreamName(i)
                    ' Mirrors the upstream logic. A reach that ends at a junction or area becomes
                    ' one of that target's upstream reaches.
                    If River.DownstreamIsJunction(i) Then
                        Dim j = map.Junctions.FirstOrDefault(Function(x) x.Name = dsName)
                        If j Is Nothing Then
                            reach.AddError("Missing downstream Junction " & dsName.InSingleQuotes)
                            reach.DownstreamConnection = New RiverMap.MissingConnection
                        Else
                            reach.DownstreamConnection = j
                            j.USReaches.Add(reach)
                        End If
                    ElseIf River.DownstreamIs2DArea(i) OrElse River.DownstreamIsStorageArea(i) Then
                        Dim m = map.D2Connections.FirstOrDefault(Function(x) x.Name = dsName)
                        If m Is Nothing Then
                            reach.AddError("Missing downstream Mesh/SA " & dsName.InSingleQuotes)
                            reach.DownstreamConnection = New RiverMap.MissingConnection
                        Else
                            reach.DownstreamConnection = m
                            m.USReaches.Add(reach)
                        End If
                    ElseIf River.DownstreamIsExternal(i) Then
                        reach.DownstreamConnection = New RiverMap.ExternalConnection
                    Else
                        reach.DownstreamConnection = New RiverMap.MissingConnection
                    End If
                End If
            Next

            'Collect Reach lengths for River Stations
            Dim reachlengths As New List(Of Double())
            For Each r In map.Rivers
                ' Reaches not returned by the downstream-to-upstream walk are flagged as
                ' disconnected. This check runs with or without spatial data.
                Dim reaches = r.GetReachesDownstreamToUpstream
                If reaches.Count <> r.Reaches.Count Then
                    For Each r2 In r.Reaches
                        If Not reaches.Contains(r2) Then r2.AddError("Disconnected from river-line " & r.Name.InSingleQuotes)
                    Next
                End If

                ' The combined river polyline, user stationing and cumulative segment lengths
                ' built here are what the cross-section station computation below relies on.
                If loadSpatialIntersectionData Then
                    'Get River Polyline
                    r.CombinedPolyline = River.GetCombinedRiverPolyline(r.Name, map)

                    'Create user stations and River Stationing
                    r.UserStationing = UserStationingComputer.LoadRiverStationing(Me, r.Name, Nothing, map) 'Creates keyed user stationing (e.g. 0+25 = 25.0)

                    ' Cumulative segment lengths are cached for DistanceAlongFast, for both the
                    ' whole river and each reach.
                    r.CumulativeSegLengths = r.CombinedPolyline.CumulativeSegmentLengths

                    For Each rch In r.Reaches
                        Dim rPolyline = River.GetPolyline(rch.ID)
                        rch.CumulativeSegLengths = rPolyline.CumulativeSegmentLengths
                    Next
                End If
            Next

            'Check Junction Connectivity - basic connectivity checks done in MODELS.
            For Each j In map.Junctions
                ' Only the first matching branch applies. For example, 2 upstream and 2 downstream
                ' reaches give "multiple", 1 and 1 give "needs at least 3", and only one-to-many
                ' or many-to-one layouts reach the Else branch.
                If j.USReaches.Count = 0 AndAlso j.DSReaches.Count = 0 Then
                    j.AddError("No Reaches connected.")
                ElseIf j.USReaches.Count = 0 Then
                    j.AddError("No upstream Reaches connected.")
                ElseIf j.DSReaches.Count = 0 Then
                    j.AddError("No downstream Reaches connected.")
                ElseIf j.USReaches.Count > 1 AndAlso j.DSReaches.Count > 1 Then
                    j.AddError("Junction has multiple upstream and downstream Reaches.")
                ElseIf j.USReaches.Count = 1 AndAlso j.DSReaches.Count = 1 Then
                    j.AddError("Junction needs at least 3 Reaches.")
                Else
                    For Each r In j.USReaches
                        ' The Is test compares River references. Because rivers are grouped by
                        ' name, two reaches with the same River object belong to the same named
                        ' river.
                        If j.USReaches.Where(Function(x) x.River Is r.River).Count > 1 Then j.AddError("Multiple upstream connections to Rivers with the same name - " & r.River.Name.InSingleQuotes)
                        If j.DSReaches.Where(Function(x) x.River Is r.River).Count > 1 Then j.AddError("Multiple downstream connections to Rivers with the same name - " & r.River.Name.InSingleQuotes)
                    Next
                End If
            Next

            'Banklines
            For i = 0 To _BankLines.FeatureCount - 1
                Dim bankPolyline = _BankLines.GetPolyline(i)
                Dim bankline As New RiverMap.Bankline
                bankline.ID = i
                ' NPoints and Length are recorded even when the polyline is invalid.
                bankline.NPoints = bankPolyline.Count
                bankline.Length = bankPolyline.Length
                map.Banklines.Add(bankline)

                If Not bankPolyline.IsValid Then bankline.AddError("Invalid polyline")

                'Check for Intersections
                If loadSpatialIntersectionData Then
                    If bankPolyline.HasConsecutiveIdenticalPoints Then
                        bankline.AddError("Polyline has duplicate points - consider filtering.")
                    End If
                End If
            Next

            'Cross Sections
            For i = 0 To XS.FeatureCount - 1
                Dim riverName = GetRiverName(XS, i)
                Dim reachName = GetReachName(XS, i)
                Dim staName = GetRiverStationName(XS, i)
                Dim nodeName = XS.GetNodeName(i)
                Dim xsDescription = XS.GetNodeDescription(i)

                Dim xs2 As New RiverMap.CrossSection
                xs2.ID = i
                xs2.Name = staName
                xs2.Description = xsDescription
                Dim lbs = XS.GetLeftBankStation(i)
                Dim rbs = XS.GetRightBankStation(i)
                Dim lob = XS.GetLeftOverbankLength(i)
                Dim rob = XS.GetRightOverbankLength(i)
                Dim ocl = XS.GetChannelLength(i)
                xs2.LeftBankStation = lbs
                xs2.RightBankStation = rbs
                xs2.LeftOBLength = lob
                xs2.RightOBLength = rob
                xs2.ChannelLength = ocl
                map.CrossSections.Add(xs2)

                ' A NaN bank station means it is undefined. Later checks that need both banks are
                ' skipped when either one is NaN.
                If Single.IsNaN(lbs) Then xs2.AddError("Left Bank Station not defined.")
                If Single.IsNaN(rbs) Then xs2.AddError("Right Bank Station not defined.")

                If String.IsNullOrEmpty(staName) Then staName = ""
                ' A trailing "*" is dropped before parsing, so "1250.5*" becomes 1250.5. Text that
                ' still fails to parse stores NaN, which the naming-order check later skips.
                If staName.EndsWith("*") Then staName = staName.Remove(staName.Length - 1)

                If Not Double.TryParse(staName, xs2.RiverStationUser) Then
                    xs2.RiverStationUser = Double.NaN
                    xs2.AddError("Incorrectly named XS")
                End If

                Dim xsPolyline = XS.GetPolyline(i)
                If Not xsPolyline.IsValid Then xs2.AddError("Invalid polyline")

                'Check for Intersections
                If loadSpatialIntersectionData Then
                    Dim profileInfo = XS.GetProfileProperties(i)
                    Dim polylineLength = xsPolyline.Length
                    Dim profileLength = XS.GetProfileProperties(i).LastStation
                    ' This is the relative difference between the drawn length and the last
                    ' profile station. For example, a polyline of 1000 with a last station of 1012
                    ' gives 0.012, which is above 0.01, so an error is added.
                    Dim diff = Math.Abs((polylineLength - profileLength) / polylineLength)

                    'Check for Identical Points
                    If xsPolyline.HasConsecutiveIdenticalPoints Then
                        xs2.AddError("Polyline has duplicate points - consider filtering.")
                    End If

                    'Check for different lengths Polyline vs Profile
                    If Math.Abs(diff) > 0.01 Then
                        xs2.AddError("XS Profile length is different than Polyline length (>1%)")
                    End If

                    'Check Bank Stations vs Bankline intersections
                    If Not Single.IsNaN(lbs) AndAlso Not Single.IsNaN(rbs) Then
                        Dim xsIntersections = XSIntersectBanks(i)
                        ' The intersection points lie on the cross-section polyline (the B side),
                        ' and sorting by segment then fraction orders them from the start of the
                        ' line. The first point is therefore compared with the left bank and the
                        ' second with the right.
                        Dim xsOrdered = xsIntersections.OrderBy(Function(pi) pi.BSegmentIndex).ThenBy(Function(pi) pi.BFraction)
                        Dim xsIntersectionsOrdered = xsOrdered.ToList

                        If xsIntersectionsOrdered.Count < 2 Then
                            xs2.AddError("XS intersects < 2 banklines")
                        ElseIf xsIntersectionsOrdered.Count > 2 Then
                            xs2.AddError("XS intersects > 2 banklines")
                        Else
                            Dim p1 = xsIntersectionsOrdered(0)
                            Dim p2 = xsIntersectionsOrdered(1)

                            Dim dLeft As Double = xsPolyline.DistanceAlong(p1.BPointOnPolyline)
                            Dim dRight As Double = xsPolyline.DistanceAlong(p2.BPointOnPolyline)

                            ' Bank stations are profile stations, so the first station is
                            ' subtracted to get the distance from the start of the polyline. For
                            ' example, a first station of 100 and a left bank of 350 give 250. If
                            ' the intersection lies 252 along, the difference is 0.008, so no
                            ' error.
                            Dim lbs2 As Double = lbs - profileInfo.FirstStation
                            Dim rbs2 As Double = rbs - profileInfo.FirstStation

                            Dim diffL = Math.Abs((lbs2 - dLeft) / dLeft)
                            Dim diffR = Math.Abs((rbs2 - dRight) / dRight)

                            If Math.Abs(diffL) > 0.01 Then xs2.AddError("Left Bank Station point is different than the bankline intersection (>1%)")
                            If Math.Abs(diffR) > 0.01 Then xs2.AddError("Right Bank Station point is different than the bankline intersection (>1%)")
                        End If
                    End If
                End If

                'River Stationing and Reach
                If String.IsNullOrEmpty(riverName) OrElse String.IsNullOrEmpty(reachName) Then
                    xs2.Reach = Nothing
                    xs2.RiverStationUser = Double.MinValue
                    xs2.ChannelStation = Double.MinValue
                    xs2.AddError("No associated River Reach")

                Else
                    Dim reach = map.GetReach(riverName, reachName)
                    If reach Is Nothing Then
                        xs2.AddError("Associated Reach not found.")
                    Else
                        xs2.Reach = reach
                        ' Cross sections are appended in feature order and sorted later in the
                        ' reach pass.
                        reach.CrossSections.Add(xs2)

                        If loadSpatialIntersectionData Then
                            Dim xsIntersections = XSIntersectRiver(i)
                            ' Exactly one river crossing is required. The A side of the
                            ' intersection is the river polyline, and its index is compared with
                            ' the reach's feature index.
                            If xsIntersections.Count <> 1 Then
                                xs2.AddError("XS must intersect exactly one Reach.")
                            Else
                                Dim intersection = xsIntersections.First
                                Dim polylineIndex = intersection.APolylineIndex
                                If reach IsNot Nothing AndAlso reach.ID <> polylineIndex Then
                                    xs2.AddError("XS doesn't intersect the associated Reach.")
                                Else
                                    Dim riverPolyline = River.GetPolyline(polylineIndex)
                                    ' The channel station is the distance along the cross-section
                                    ' polyline from its start to where it crosses the river.
                                    Dim distAlongXsFromBank = XS.GetPolyline(intersection.BPolylineIndex).DistanceAlong(intersection.BPointOnPolyline)
                                    xs2.ChannelStation = distAlongXsFromBank
                                    If reach IsNot Nothing Then
                                        'Distance from Top of Reach along the reach polyline
                                        Dim distFromTopOfReach = riverPolyline.DistanceAlongFast(intersection.APointOnPolyline, reach.CumulativeSegLengths)
                                        xs2.DistanceFromTopOfReach = distFromTopOfReach

                                        'Compute River Station from the combined River alignment
                                        Dim rAlignment = reach.River.CombinedPolyline
                                        ' Without a valid combined alignment, the computed river
                                        ' station falls back to 0.
                                        If rAlignment Is Nothing OrElse Not rAlignment.IsValid Then
                                            xs2.RiverStationComputed_WithRMM = 0
                                        Else
                                            Dim reachSegInRAlignment = reach.River.ReachStartingSegmentIndex(reach)
                                            If reachSegInRAlignment <> -1 Then
                                                'Normal Case
                                                'Adjust XS Point's SegmentIndex to the combined align
                                                Dim riverStationPoint = New PointOnPolyline(intersection.APointOnPolyline.PointM, reachSegInRAlignment + intersection.ASegmentIndex, intersection.AFraction)
                                                xs2.RiverStationComputed_WithRMM = RASXS.ComputeRSUnrounded(rAlignment, riverStationPoint, reach.River.UserStationing, reach.River.CumulativeSegLengths)

                                                ' The distance from the end of the river is the
                                                ' total combined length minus the distance already
                                                ' traveled along it.
                                                xs2.DistanceFromEndOfRiver = rAlignment.Length - rAlignment.DistanceAlongFast(riverStationPoint, reach.River.CumulativeSegLengths)
                                            Else
                                                'Reach not found in the combined alignment -
                                                '   just using distance along reach for the RS
                                                xs2.RiverStationComputed_WithRMM = RASXS.ComputeRSUnrounded(riverPolyline, intersection.APointOnPolyline, Nothing, reach.CumulativeSegLengths)
                                                xs2.DistanceFromEndOfRiver = reach.Length - xs2.DistanceFromTopOfReach
                                            End If
                                        End If
                                    End If

                                    ' Runs only when the cross section crosses its own reach
                                    ' exactly once.
                                    If RASXS.IsBackwards(XS, i) Then
                                        xs2.AddError("XS is reversed (must draw left->right downstream)")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            'FlowPathLines 
            For i = 0 To FlowPathLines.FeatureCount - 1
                Dim fpLine = FlowPathLines.GetPolyline(i)
                Dim flowPath As New RiverMap.FlowPathLine
                flowPath.ID = i
                flowPath.NPoints = fpLine.Count
                flowPath.Length = fpLine.Length
                ' Flow path entries are added whether or not they pass the checks.
                If Not fpLine.IsValid Then flowPath.AddError("Invalid polyline")

                'Check for Intersections
                If loadSpatialIntersectionData Then
                    If fpLine.HasConsecutiveIdenticalPoints Then
                        flowPath.AddError("Polyline has duplicate points - consider filtering.")
                    End If
                End If

                map.FlowPathLines.Add(flowPath)
            Next

            'Reach Sort CrossSections, Check for minimum number of XS and Missing Reach Lengths
            For Each r In map.Rivers
                For Each rch In r.Reaches
                    ' Sorting happens before the count and length checks, so the last cross
                    ' section in sorted order is the one excused from the reach length checks.
                    rch.SortCrossSections()
                    If rch.CrossSections.Count < 2 Then rch.AddError("Each Reach must have at least 2 XSs.")

                    'Check Missing Reach Lengths
                    For i = 0 To rch.CrossSections.Count - 1
                        Dim xs2 = rch.CrossSections(i)
                        Dim lob = xs2.LeftOBLength
                        Dim rob = xs2.RightOBLength
                        Dim ochl = xs2.ChannelLength

                        If i <> rch.CrossSections.Count - 1 Then
                            ' A reach length is treated as missing when it is NaN or not positive.
                            If Single.IsNaN(ochl) OrElse ochl <= 0 Then xs2.AddError("Channel Reach Length not defined.")
                            If Single.IsNaN(lob) OrElse lob <= 0 Then xs2.AddError("Left Reach Length not defined.")
                            If Single.IsNaN(rob) OrElse rob <= 0 Then xs2.AddError("Right Reach Length not defined.")
                        End If
                    Next

                Next
            Next

            'Check CrossSection Naming
            For Each r In map.Rivers
                ' Walking reaches from upstream to downstream, user river stations must strictly
                ' decrease along the whole river, across reach boundaries. For example, 500, 400,
                ' 450 flags 450. NaN stations are skipped and leave the last value unchanged.
                Dim lastXSNum = Double.MaxValue
                For Each rch In r.GetReachesUpstreamToDownstream
                    For Each xs2 In rch.CrossSections
                        Dim num = xs2.RiverStationUser
                        If Not Double.IsNaN(num) Then
                            If num >= lastXSNum Then xs2.AddError("XS naming error - River Station out of order.")
                            lastXSNum = num
                        End If
                    Next
                Next
            Next

            'River Stationing and CrossSection River Stations
            For Each rvr In map.Rivers
                ' Duplicate detection is per river. Each new station is compared only with earlier
                ' ones of the same river, so the first of a near-equal pair is not flagged.
                Dim userStations As New List(Of Single)
                Dim riverName = rvr.Name
                For i As Integer = 0 To RiverStationing.FeatureCount - 1
                    Dim rn = RiverStationing.GetRiver(i)
                    Dim en = RiverStationing.GetReach(i)
                    Dim us = RiverStationing.GetUserStation(i)
                    ' River stationing features are matched by river name only.
                    If rn = riverName Then
                        Dim r2 = New RiverMap.RiverStation(riverName, us)
                        r2.ID = i
                        r2.Name = ""
                        map.RiverStations.Add(r2)
                        For Each us2 In userStations
                            If Math.Abs(us - us2) < 0.001 Then
                                r2.AddError("Duplicate User Station Values (within .001)")
                            End If
                        Next
                        userStations.Add(us)
                    End If
                Next
            Next

            'Structure Elements
            For i = 0 To Structures.FeatureCount - 1
                ' Structures are listed by index and name only, with no checks.
                Dim s As New RiverMap.StructureElement
                s.ID = i
                s.Name = Structures.GetFeatureName(i)
                map.Structures.Add(s)
            Next

            'Check for intersections
            If loadSpatialIntersectionData Then
                'Banklines - FlowPathLines
                For Each fp In map.FlowPathLines
                    Dim fpPolyline = FlowPathLines.GetPolyline(fp.ID)
                    ' Null flow paths and flow paths with one point or fewer are skipped before
                    ' intersecting.
                    If fpPolyline Is Nothing OrElse fpPolyline.Count <= 1 Then Continue For
                    Dim intersections = BankLines.SpatialIntersect(fpPolyline)

                    If intersections.Count > 0 Then
                        ' Crossings are grouped by bankline index, so each bankline and flow path
                        ' pair produces one fatal error that carries all of its crossing points.
                        Dim banklineIntersections = intersections.GroupBy(Function(pl) pl.APolylineIndex)
                        For Each bg In banklineIntersections
                            map.AddIntersectionError(BankLines, FlowPathLines, bg.Key, fp.ID, New PointMs(bg.Select(Function(pi) pi.Point)), New GeometryError("Bankline intersected FlowPathLine", "", GeometryErrorLevel.Fatal))
                        Next
                    End If
                Next

                'Get Flow Paths for Cross Sections
                For Each xs2 In map.CrossSections
                    Dim xsIntersections = XSIntersectFlowPaths(xs2.ID)
                    ' Zero or two flow path crossings pass; one crossing, or more than two, adds
                    ' an error.
                    If xsIntersections.Count > 2 Then
                        xs2.AddError("More than 2 Flow Paths intersect XS.")
                    ElseIf xsIntersections.Count = 1 Then
                        xs2.AddError("Only 1 Flow Path intersects XS.")
                    End If
                Next
            End If

        Catch ex As Exception
            ' The exception message is kept, and entries added before the failure stay in the map.
            map.Valid = False
            map.InvalidMessage = ex.Message
        End Try

        sw.Stop()
        ' The timing message is skipped when SharedData.IsTestingUtility is set.
        If Not SharedData.IsTestingUtility Then Debug.WriteLine($"Done computing River Map in {sw.Elapsed.TotalMilliseconds} milliseconds")


        Return map

    End Function


End Class
