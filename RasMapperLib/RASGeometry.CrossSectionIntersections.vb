' Relates cross sections to the geometry's other line and polygon layers and writes derived data
' back onto the cross sections. Intersection sets held in fields link cross sections to rivers,
' banks, edges, flow paths and structures, and can be queried per cross section or per line. From
' these sets the code builds a river invert profile, finds the cross section nearest a river
' point, and sets bank stations from exactly two bank crossings. Ineffective flow areas and
' blocked obstructions share one pattern: each polygon's entry and exit points on a cross section
' become a station pair, the elevation comes from a stored entry or from the polygon, and the
' result replaces the cross section's list. Flow path lines are regenerated by placing one point
' in each overbank of the chosen cross sections and joining those points through the bank-line
' builder.
Imports Utility.Extensions
Imports RasMapperLib.Mapping

Partial Public Class RASGeometry
    Inherits Layer
    Implements Utility.Systems.IStreamableObject

    ''' <summary>
    ''' Computes the river invert elevation at each XS intersection point.
    ''' </summary>
    ''' <param name="rivID"></param>
    ''' <param name="xsIntersectionPoints">The XS invert points.</param>
    ''' <param name="invertLine">The profile for the invert.</param>
    Public Sub GetInvertLine(rivID As Integer, ByRef xsIntersectionPoints As PointMs, ByRef invertLine As Profile)
        ' The invert profile is stationed by distance along this river polyline, measured at each
        ' crossing's point on the river (the A side of the intersection). The B side index is the
        ' cross section id.
        Dim rivLine = River.GetPolyline(rivID)
        Dim pliList = RiverXSIntersections(rivID)
        Dim xsvals = Me.XS
        invertLine = New Profile("Station", "Elevation")
        xsIntersectionPoints = New PointMs
        ' Points and profile entries are added in the order RiverXSIntersections returns them,
        ' with no sorting by station here. A river with no crossings yields an empty profile and
        ' an empty point set.
        For Each pli In pliList
            xsIntersectionPoints.Add(pli.Point)
            Dim xsID = pli.BPolylineIndex
            ' The elevation is the lowest channel elevation of the crossing cross section, so a
            ' cross section that crosses the river twice gives two entries with the same elevation
            ' at different stations.
            Dim minZHydraulic As Single = xsvals.GetMinChannelElevation(xsID)

            Dim station = rivLine.DistanceAlong(pli.APointOnPolyline)
            invertLine.Add(station, minZHydraulic)
        Next pli
    End Sub
    ''' <summary>
    ''' Returns only the geometric crossing points of the river with the cross sections, in the
    ''' stored intersection order.
    ''' </summary>
    Public Function GetRiverXSIntersectionPoints(rivIndex As Integer) As PointMs
        Dim points As New PointMs
        Dim pliLst = RiverXSIntersections(rivIndex)
        points.AddRange(pliLst.Select(Function(pli) pli.Point).ToList)
        Return points
    End Function

    ''' <summary>
    ''' Yields one entry per element of the per-cross-section intersection array and keeps
    ''' positions. A null or empty list gets PointM.Undefined, and a list with several crossings
    ''' contributes only its first point.
    ''' </summary>
    Public Function GetAllXSRiverIntersectionPoints() As List(Of PointM)
        Dim pli = _XSsIntersectsRivers.GetAllXSIntersections()
        Return pli.Select(Function(piLst) If(piLst.IsNullOrEmpty(), PointM.Undefined(), piLst.First.Point)).ToList
    End Function

    ''' <summary>
    ''' Returns whatever the river intersection set holds for all cross sections;
    ''' GetAllXSRiverIntersectionPoints reduces the same array to points.
    ''' </summary>
    Public Function GetAllXSRiverIntersections() As List(Of PolylineIntersection)()
        Return _XSsIntersectsRivers.GetAllXSIntersections()
    End Function

    ''' <summary>
    ''' Returns the id (B polyline index) of the crossing nearest the given river point, measured by
    ''' distance along the river. Returns -1 when there are no crossings or the river polyline is
    ''' invalid.
    ''' </summary>
    Public Function FindNearestCrossSection(rivIndex As Integer, rivPoP As PointOnPolyline) As Integer

        Dim xsPLIs = RiverXSIntersections(rivIndex)
        If xsPLIs.IsNullOrEmpty Then Return -1 'No crossings.
        Dim rivPL = River.GetPolyline(rivIndex)
        If Not Polyline.IsValidPolyline(rivPL) Then Return -1
        Dim rivDist = CSng(rivPL.DistanceAlong(rivPoP))
        Dim pliLst = xsPLIs
        'The points on the river for the xs intersections.
        Dim points = pliLst.Select(Function(pli) pli.APointOnPolyline).ToList
        Dim distLst = rivPL.DistancesAlongSorted(points)
        Dim lowestDelta = Double.MaxValue
        Dim lowestDeltaIndex = -1
        ' A linear scan keeps the smallest absolute difference, and the strict test means the
        ' first of two equally near crossings wins. Example: a point at 120 with crossings at 100
        ' and 150 gives deltas 20 and 30, so the crossing at 100 is chosen.
        For index = 0 To distLst.Count - 1
            Dim d = distLst(index)
            Dim delta = Math.Abs(d - rivDist)
            If delta < lowestDelta Then
                lowestDelta = delta
                lowestDeltaIndex = pliLst(index).BPolylineIndex
            End If
        Next
        Return lowestDeltaIndex
    End Function
    ''' <summary>
    ''' River crossings live in one set keyed two ways: LSIntersections by river line index and
    ''' XSIntersections by cross section index. These wrappers choose the view.
    ''' </summary>
    Public Function RiverXSIntersections(reachID As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsRivers.LSIntersections(reachID)
    End Function
    Public Function XSIntersectRiver(xsid As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsRivers.XSIntersections(xsid)
    End Function
    ''' <summary>
    ''' Structures have their own intersection set with rivers, queried on its cross-section side by
    ''' structure feature id.
    ''' </summary>
    Public Function StructureIntersectRiver(fid As Integer) As List(Of PolylineIntersection)
        Return _StructuresIntersectsRivers.XSIntersections(fid)
    End Function
    ''' <summary>
    ''' Dispatches on the runtime type of the layer, not on T. Cross section layers and structure
    ''' layers use their own sets, and any other layer type throws NotImplementedException.
    ''' </summary>
    Public Function UnknownIntersectRiver(Of T As {PolylineFeatureLayer, IHasRRRSLayer})(layer As T, fid As Integer) As List(Of PolylineIntersection)

        If TypeOf layer Is RASXS Then
            Return XSIntersectRiver(fid)
        ElseIf TypeOf layer Is StructureLayer Then
            Return StructureIntersectRiver(fid)
        Else
            Throw New NotImplementedException
        End If

    End Function

    ''' <summary>
    ''' EnforceBanklinesOnCrossSection acts on this list only when it holds exactly two crossings.
    ''' </summary>
    Public Function XSIntersectBanks(xsid As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsBanks.XSIntersections(xsid)
    End Function

    ''' <summary>
    ''' Returns all the polyline intersections for the bank linear. Remember banks can split and rejoin the model.
    ''' </summary>
    ''' <param name="bl">The linear index</param>
    ''' <returns>All pli for the banklength.</returns>
    Public Function BanklinesIntersectXS(bl As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsBanks.LSIntersections(bl)
    End Function
    Public Function XSIntersectEdges(xsid As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsEdges.XSIntersections(xsid)
    End Function

    ''' <summary>
    ''' Flow path crossings come from one set: this view lists them per cross section, and
    ''' FlowPathsIntersectXS lists them per flow path line.
    ''' </summary>
    Public Function XSIntersectFlowPaths(xsid As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsFlowPaths.XSIntersections(xsid)
    End Function

    Public Function FlowPathsIntersectXS(fpl As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsFlowPaths.LSIntersections(fpl)
    End Function

    ''' <summary>
    ''' Recomputes bank stations on every cross section under a wait cursor, with start and done
    ''' messages. Cross sections without exactly two bank crossings stay as they are.
    ''' </summary>
    Public Sub EnforceBanklinesOnCrossSections()

        Using New WaitCursor(SharedData.RasMapper)
            SharedData.ReportMessage("Computing Bank Stations...")
            For xsIndex = 0 To XS.FeatureCount - 1
                EnforceBanklinesOnCrossSection(xsIndex)
            Next
            SharedData.ReportMessage("Computing Bank Stations... done", True)
        End Using

    End Sub
    ''' <summary>
    ''' Does the same for a chosen subset, without the wait cursor or messages. Ids are processed in
    ''' the given order, and a repeated id is simply redone.
    ''' </summary>
    Public Sub EnforceBanklinesOnCrossSections(xsids As IList(Of Integer))
        For Each xsid In xsids
            EnforceBanklinesOnCrossSection(xsid)
        Next

    End Sub
    Public Sub EnforceBanklinesOnCrossSection(xsid As Integer)
        Dim pliLst = XSIntersectBanks(xsid)
        ' Zero, one or more than two bank crossings (for example where banks split) leave the
        ' existing bank stations untouched.
        If pliLst.Count <> 2 Then Exit Sub
        Dim xsPL = XS.GetPolyline(xsid)
        Dim pli0 = pliLst(0)
        Dim pli1 = pliLst(1)

        Dim pop0 = pli0.BPointOnPolyline
        Dim pop1 = pli1.BPointOnPolyline
        ' Each bank station is the distance along the cross section polyline to the bank crossing,
        ' rounded to the horizontal precision setting.
        Dim len0 = Math.Round(xsPL.DistanceAlong(pop0), SharedData.HorizontalDecimalPlaces)
        Dim len1 = Math.Round(xsPL.DistanceAlong(pop1), SharedData.HorizontalDecimalPlaces)
        ' The smaller distance becomes the left bank whatever order the crossings were stored in;
        ' crossings at 85.4 and 42.1 give left 42.1 and right 85.4. Equal values take the Else
        ' branch and set the same value for both banks.
        If len0 < len1 Then
            XS.SetBankStations(xsid, CSng(len0), CSng(len1))
        Else
            XS.SetBankStations(xsid, CSng(len1), CSng(len0))
        End If
    End Sub

    ''' <summary>
    ''' Runs over all cross sections, and each one triggers its own replot through
    ''' ComputeIneffectiveAreasForXS.
    ''' </summary>
    Public Sub ComputeAllIneffectiveAreasForXSs(ByVal forceElevUpdate As Boolean)
        Using New WaitCursor(SharedData.RasMapper)
            SharedData.ReportMessage("Computing Ineffective Flow Areas...")
            Dim xsids = Enumerable.Range(0, XS.FeatureCount).ToList
            ComputeIneffectiveAreasForXSs(xsids, forceElevUpdate)
            SharedData.ReportMessage("Computing Ineffective Flow Areas... done", True)
        End Using
    End Sub
    Public Sub ComputeIneffectiveAreasForXSs(ByVal xsids As IList(Of Integer), ByVal forceElevUpdate As Boolean)
        For Each xsid In xsids
            ComputeIneffectiveAreasForXS(xsid, forceElevUpdate)
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds one cross section's ineffective list from every ineffective flow area polygon,
    ''' replacing what was stored, then replots. Stored blocks are read inside
    ''' ComputeIneffectiveBlocks before SetIneffectives overwrites them, which is how unforced
    ''' elevations carry over.
    ''' </summary>
    Public Sub ComputeIneffectiveAreasForXS(ByVal xsID As Integer, ByVal forceElevUpdate As Boolean)

        Dim ineffBlks As New List(Of RASXS.IneffectiveBlock)
        For fid = 0 To _IneffectiveFlowAreas.FeatureCount - 1
            ineffBlks.AddRange(ComputeIneffectiveBlocks(xsID, fid, forceElevUpdate))
        Next
        _XS.SetIneffectives(xsID, ineffBlks)

        SharedData.RASMapperReplot()
    End Sub

    ''' <summary>
    ''' Turns each stretch where the cross section passes through polygon fid into one block, with
    ''' stations taken from the entry and exit points. A polygon crossed twice yields two blocks,
    ''' and a polygon the line misses yields none.
    ''' </summary>
    Private Function ComputeIneffectiveBlocks(ByVal xsID As Integer, fid As Integer, forceElevUpdate As Boolean) As List(Of RASXS.IneffectiveBlock)
        Dim ineffblks As New List(Of RASXS.IneffectiveBlock)
        Dim xsEntryExitPoints = _IneffectiveFlowAreas.Polygon(fid).EntryExitPoints(_XS.GetPolyline(xsID))
        For Each exitPointTuple In xsEntryExitPoints
            Dim station1 As Single
            Dim station2 As Single
            GetStation1AndStation2UsingXS(exitPointTuple, xsID, station1, station2)
            Dim elev As Single = Single.NaN
            ' When forced, the polygon's own elevation is used. Otherwise an elevation already
            ' stored on the cross section is kept if a stored block overlaps the new one.
            If forceElevUpdate Then
                elev = _IneffectiveFlowAreas.GetElevation(fid)
            Else
                Dim currentElevations = XS.GetIneffectives(xsID)
                If Not currentElevations Is Nothing Then
                    For index = 0 To currentElevations.Count - 1
                        Dim b = currentElevations(index)
                        Dim bStation1 = b.LeftStation
                        Dim bstation2 = b.RightStation
                        ' A stored block matches when its left or right station falls in the
                        ' half-open range [station1, station2), and the first match wins. A new
                        ' block 100–200 matches a stored 150–250 on 150, while a stored 50–300 has
                        ' neither end inside and does not match.
                        If (bStation1 >= station1 AndAlso bStation1 < station2) OrElse (bstation2 >= station1 AndAlso bstation2 < station2) Then
                            elev = b.Elevation
                            Exit For
                        End If

                    Next
                End If
                ' NaN means no stored block matched or none exist, so the polygon's elevation is
                ' the fallback.
                If Single.IsNaN(elev) Then
                    elev = _IneffectiveFlowAreas.GetElevation(fid)
                End If
            End If

            ineffblks.Add(New RASXS.IneffectiveBlock(station1, station2, elev, True))

        Next
        Return ineffblks
    End Function

    ''' <summary>
    ''' Converts an entry/exit pair on the cross section polyline into stations. Each point's
    ''' distance along the line becomes a fraction of the line's length, which is mapped through the
    ''' cross section's own stationing; that stationing can differ from plain length.
    ''' </summary>
    Friend Sub GetStation1AndStation2UsingXS(containedSubsegment As Tuple(Of PointOnPolyline, PointOnPolyline), xsid As Integer, ByRef station1 As Single, ByRef station2 As Single)

        'This would handle the case of an XS that is being clipped but we're not updating it's stations in RASXS. But that is unlikely!
        Dim dist1 = _XS.GetPolyline(xsid).DistanceAlong(containedSubsegment.Item1)
        Dim dist1Fraction = dist1 / _XS.GetPolyline(xsid).Length
        station1 = _XS.ComputeXSStationFromFraction(xsid, CSng(dist1Fraction))
        Dim dist2 = _XS.GetPolyline(xsid).DistanceAlong(containedSubsegment.Item2)
        Dim dist2Fraction = dist2 / _XS.GetPolyline(xsid).Length

        station2 = _XS.ComputeXSStationFromFraction(xsid, CSng(dist2Fraction))

        ' The plain distance replaces the mapped station when the two differ by at most 0.01:
        ' distance 50.004 against station 50.0 gives 50.004, while 50 against 62 keeps 62. A NaN
        ' station also lands here, because the comparison is false, so the distance is used.
        If Not (Math.Abs(dist1 - station1) > 0.01) Then
            'I want to be certain we handle this properly.
            'I reckon I do not want to analyze the station1 value if the distance deviates from it significantly!
            'Additionally, I'm not certain I should use station1 if the line is being clipped.
            station1 = CSng(dist1)
        End If
        If Not (Math.Abs(dist2 - station2) > 0.01) Then
            'Same as the explanation for station1.
            station2 = CSng(dist2)
        End If
        ' Entry and exit order follows the polygon, so the pair is swapped to make station1 <=
        ' station2; the half-open overlap tests in the callers need that order to match anything.
        If station1 > station2 Then
            Dim tmp = station1
            station1 = station2
            station2 = tmp
        End If
    End Sub
    ''' <summary>
    ''' Only cross sections that intersect the given polygons are recomputed, but each one is
    ''' rebuilt from all polygons, not just these.
    ''' </summary>
    Public Sub ComputeAllIneffectiveAreasIntersectingXS(fids As IList(Of Integer), forceElevUpdate As Boolean)
        Dim xssToUpdate = GetXSsThatIntersectObstructedAreas(IneffectiveFlowAreas, fids)
        ComputeIneffectiveAreasForXSs(xssToUpdate.ToList(), forceElevUpdate)
    End Sub
    Public Sub ComputeAllBlockedObstructionsIntersectingXS(fids As IList(Of Integer), forceElevUpdate As Boolean)
        Dim xssToUpdate = GetXSsThatIntersectObstructedAreas(BlockedObstructions, fids)
        ComputeBlockedObstructionsForXSs(xssToUpdate.ToList(), forceElevUpdate)
    End Sub
    ''' <summary>
    ''' The segment spatial index returns candidates whose segments fall in a polygon's extent
    ''' (seg.Item1 is the cross section id), and an exact polygon–polyline test then filters them.
    ''' The HashSet collapses repeats; without a spatial index the result is empty and callers
    ''' update nothing.
    ''' </summary>
    Private Function GetXSsThatIntersectObstructedAreas(layer As ObstructionAreaLayer, fids As IList(Of Integer)) As HashSet(Of Integer)
        Dim spatialIndex = XS.GetSegmentSpatialIndex
        Dim result As New HashSet(Of Integer)

        Dim xssChecked As New HashSet(Of Integer)
        If Not spatialIndex Is Nothing Then

            For Each fid In fids

                Dim intersectingSegments = spatialIndex.GetElements(layer.Polygon(fid).GetExtent, True)
                For Each seg In intersectingSegments
                    'Query the XSs, so we don't test the same xs more than once.
                    If xssChecked.Contains(seg.Item1) Then Continue For
                    If layer.Polygon(fid).Intersects(XS.GetPolyline(seg.Item1)) Then
                        result.Add(seg.Item1)
                    End If

                Next
            Next

        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs the polygon-driven path over every ineffective flow area feature, under a wait cursor.
    ''' </summary>
    Public Sub ComputeAllIneffectiveAreas(ByVal forceElevUpdate As Boolean)
        Using New WaitCursor(SharedData.RasMapper)
            SharedData.ReportMessage("Computing Ineffective Flow Areas...")
            Dim iafids = Enumerable.Range(0, IneffectiveFlowAreas.FeatureCount).ToList
            ComputeIneffectiveAreasUsingIAFIDs(iafids, forceElevUpdate)
            SharedData.ReportMessage("Computing Ineffective Flow Areas... done", True)

        End Using
    End Sub
    ''' <summary>
    ''' All fids share one dictionary, and nothing is stored until every fid has been processed.
    ''' Each affected cross section is then written once, and the map replots once.
    ''' </summary>
    Public Sub ComputeIneffectiveAreasUsingIAFIDs(fids As IList(Of Integer), forceElevUpdate As Boolean)

        Dim xsidToIneffectiveBlock As New Dictionary(Of Integer, List(Of RASXS.IneffectiveBlock))
        For Each fid In fids
            ComputeIneffectiveAreaUsingIAFIDInternal(fid, forceElevUpdate, xsidToIneffectiveBlock)
        Next

        For Each kvp In xsidToIneffectiveBlock
            XS.SetIneffectives(kvp.Key, kvp.Value)
        Next

        SharedData.RASMapperReplot()
    End Sub
    ''' <summary>
    ''' Single-polygon form of the call above.
    ''' </summary>
    Public Sub ComputeIneffectiveAreasUsingIAFID(fid As Integer, forceElevUpdate As Boolean)
        Dim fids As New List(Of Integer)
        fids.Add(fid)
        ComputeIneffectiveAreasUsingIAFIDs(fids, forceElevUpdate)
    End Sub
    ''' <summary>
    ''' Updates every cross section the extent search returns for this polygon, with no exact
    ''' intersection test. Each candidate is handled once per call, and its blocks are recomputed
    ''' from every polygon, split into those from fid and those from the other polygons.
    ''' </summary>
    Private Sub ComputeIneffectiveAreaUsingIAFIDInternal(ByVal fid As Integer, forceElevUpdate As Boolean, ByRef xsidToIneffectiveBlock As Dictionary(Of Integer, List(Of RASXS.IneffectiveBlock)))

        Dim segments = XS.GetSegmentSpatialIndex().GetElements(IneffectiveFlowAreas.Polygon(fid).GetExtent, True)

        Dim xssChecked As New HashSet(Of Integer)
        ' The dictionary is ByRef, so a Nothing argument is replaced by a new dictionary that the
        ' caller then sees.
        If xsidToIneffectiveBlock Is Nothing Then xsidToIneffectiveBlock = New Dictionary(Of Integer, List(Of RASXS.IneffectiveBlock))
        For Each seg In segments
            If xssChecked.Contains(seg.Item1) Then Continue For
            Dim newIAFeleb As List(Of RASXS.IneffectiveBlock) = Nothing

            Dim allCurrentEleb As New List(Of RASXS.IneffectiveBlock)
            For inefID = 0 To IneffectiveFlowAreas.FeatureCount - 1
                xssChecked.Add(seg.Item1)
                Dim ebs = ComputeIneffectiveBlocks(seg.Item1, inefID, forceElevUpdate)

                If inefID = fid Then
                    newIAFeleb = ebs
                Else
                    allCurrentEleb.AddRange(ebs)
                End If
            Next

            'Add back any elevation blocks that occur outside of IAFs.
            Dim outsideIneffectiveBlocks = XS.GetIneffectives(seg.Item1)
            ' Without stored blocks, the other polygons' recomputed blocks are used as they are,
            ' in the same list object.
            Dim totalBlocksToAdd = allCurrentEleb

            ' A stored block replaces a recomputed block from another polygon when both stations
            ' agree within 0.01, keeping the stored elevation. The added set lets each recomputed
            ' block be claimed once; unmatched recomputed blocks are appended, and stored blocks
            ' that match nothing are not carried over.
            If Not outsideIneffectiveBlocks Is Nothing Then
                totalBlocksToAdd = New List(Of RASXS.IneffectiveBlock)
                Dim added As New HashSet(Of RASXS.IneffectiveBlock) 'To avoid duplicates.
                'We'll want to add back any outside blocks
                For outsideIndex = 0 To outsideIneffectiveBlocks.Count - 1
                    For iafIndex = 0 To allCurrentEleb.Count - 1
                        If Not added.Contains(allCurrentEleb(iafIndex)) AndAlso Math.Abs(outsideIneffectiveBlocks(outsideIndex).LeftStation - allCurrentEleb(iafIndex).LeftStation) < 0.01 _
                        AndAlso Math.Abs(outsideIneffectiveBlocks(outsideIndex).RightStation - allCurrentEleb(iafIndex).RightStation) < 0.01 Then
                            added.Add(allCurrentEleb(iafIndex))
                            totalBlocksToAdd.Add(outsideIneffectiveBlocks(outsideIndex))
                        End If
                    Next
                Next
                For iafIndex = 0 To allCurrentEleb.Count - 1
                    If Not added.Contains(allCurrentEleb(iafIndex)) Then totalBlocksToAdd.Add(allCurrentEleb(iafIndex))
                Next
            End If

            ' fid's blocks are always freshly computed and appended last. A forced elevation
            ' update therefore reaches only this polygon's blocks, while matched blocks from other
            ' polygons keep their stored elevations.
            If Not newIAFeleb Is Nothing Then
                totalBlocksToAdd.AddRange(newIAFeleb)
            End If
            ' Each fid's result, which already covers every feature, replaces the cross section's
            ' list. Nothing is written to the cross section until the caller's loop finishes.
            xsidToIneffectiveBlock(seg.Item1) = totalBlocksToAdd
        Next

    End Sub


#Region "Blocked Obstructions"

    ''' <summary>
    ''' Blocked obstructions mirror the ineffective area code: the same station conversion, the same
    ''' elevation reuse and a replot after each cross section.
    ''' </summary>
    Public Sub ComputeAllBlockedObstructionsForXSs(ByVal forceElevUpdate As Boolean)
        Using New WaitCursor(SharedData.RasMapper)
            SharedData.ReportMessage("Computing Blocked Obstructions...")
            Dim xsids = Enumerable.Range(0, XS.FeatureCount).ToList
            ComputeBlockedObstructionsForXSs(xsids, forceElevUpdate)
            SharedData.ReportMessage("Computing Blocked Obstructions... done", True)
        End Using
    End Sub
    Public Sub ComputeBlockedObstructionsForXSs(ByVal xsids As IList(Of Integer), ByVal forceElevUpdate As Boolean)
        For Each xsid In xsids
            ComputeBlockedObstructionsForXS(xsid, forceElevUpdate)
        Next
    End Sub

    ''' <summary>
    ''' Builds obstructions for one polygon in the same way ComputeIneffectiveBlocks builds
    ''' ineffective blocks; a cross section passing once through a polygon between stations 40 and
    ''' 75 gives one obstruction, 40–75.
    ''' </summary>
    Private Function ComputeObstructions(ByVal xsID As Integer, fid As Integer, forceElevUpdate As Boolean) As List(Of RASXS.Obstruction)
        Dim bobs As New List(Of RASXS.Obstruction)
        Dim xsEntryExitPoints = _BlockedObstructions.Polygon(fid).EntryExitPoints(_XS.GetPolyline(xsID))
        For Each exitPointTuple In xsEntryExitPoints
            Dim station1 As Single
            Dim station2 As Single
            GetStation1AndStation2UsingXS(exitPointTuple, xsID, station1, station2)
            Dim elev As Single = Single.NaN
            If forceElevUpdate Then
                elev = _BlockedObstructions.GetElevation(fid)
            Else


                Dim currentObstruction = XS.GetObstructions(xsID)

                If Not currentObstruction Is Nothing Then
                    For index = 0 To currentObstruction.Count - 1
                        Dim b = currentObstruction(index)
                        Dim bStation1 = b.LeftStation
                        Dim bstation2 = b.RightStation
                        ' A stored obstruction overlaps when one of its ends lies in [station1,
                        ' station2), and the first match supplies the elevation.
                        If (bStation1 >= station1 AndAlso bStation1 < station2) OrElse (bstation2 >= station1 AndAlso bstation2 < station2) Then
                            elev = b.Elevation
                            Exit For
                        End If

                    Next
                End If

                If Single.IsNaN(elev) Then
                    elev = _BlockedObstructions.GetElevation(fid)
                End If
            End If
            bobs.Add(New RASXS.Obstruction(station1, station2, elev))
        Next
        Return bobs
    End Function

    ''' <summary>
    ''' Replaces the cross section's obstruction list with obstructions from every obstruction
    ''' polygon, reading the old list first for elevations, then replots.
    ''' </summary>
    Public Sub ComputeBlockedObstructionsForXS(ByVal xsID As Integer, forceElevUpdate As Boolean)

        Dim bobs As New List(Of RASXS.Obstruction)
        For fid = 0 To _BlockedObstructions.FeatureCount - 1
            bobs.AddRange(ComputeObstructions(xsID, fid, forceElevUpdate))
        Next
        _XS.SetObstructions(xsID, bobs)
        SharedData.RASMapperReplot()
    End Sub
    ''' <summary>
    ''' Polygon-driven pass over every blocked obstruction feature, under a wait cursor.
    ''' </summary>
    Public Sub ComputeAllBlockedObstructions(ByVal forceElevUpdate As Boolean)
        Using New WaitCursor(SharedData.RasMapper)
            SharedData.ReportMessage("Computing Blocked Obstructions...")
            Dim bofids = Enumerable.Range(0, BlockedObstructions.FeatureCount).ToList
            ComputeBlockedObstructionsUsingBOFIDs(bofids, forceElevUpdate)
            SharedData.ReportMessage("Computing Blocked Obstructions... done", True)

        End Using
    End Sub
    ''' <summary>
    ''' Results gather in one dictionary and are written after the loop, so each fid's pass reads
    ''' the obstructions stored before the call. A later fid's list for a cross section replaces an
    ''' earlier one.
    ''' </summary>
    Public Sub ComputeBlockedObstructionsUsingBOFIDs(fids As IList(Of Integer), forceElevUpdate As Boolean)

        Dim xsidToObstruction As New Dictionary(Of Integer, List(Of RASXS.Obstruction))
        For Each fid In fids

            ComputeBlockedObstructionsUsingBOFIDInternal(fid, forceElevUpdate, xsidToObstruction)
        Next

        For Each kvp In xsidToObstruction
            XS.SetObstructions(kvp.Key, kvp.Value)
        Next

        SharedData.RASMapperReplot()
    End Sub
    Public Sub ComputeBlockedObstructionsUsingBOFID(fid As Integer, forceElevUpdate As Boolean)
        Dim fids As New List(Of Integer)
        fids.Add(fid)
        ComputeBlockedObstructionsUsingBOFIDs(fids, forceElevUpdate)
    End Sub
    ''' <summary>
    ''' Uses the same merge as ComputeIneffectiveAreaUsingIAFIDInternal. Candidates come from the
    ''' extent search and are recomputed from all polygons; stored obstructions take the place of
    ''' matching ones from other polygons, and fid's obstructions go last.
    ''' </summary>
    Private Sub ComputeBlockedObstructionsUsingBOFIDInternal(ByVal fid As Integer, forceElevUpdate As Boolean, ByRef xsidToObstruction As Dictionary(Of Integer, List(Of RASXS.Obstruction)))

        Dim segments = XS.GetSegmentSpatialIndex().GetElements(BlockedObstructions.Polygon(fid).GetExtent, True)

        Dim xssChecked As New HashSet(Of Integer)
        If xsidToObstruction Is Nothing Then xsidToObstruction = New Dictionary(Of Integer, List(Of RASXS.Obstruction))
        For Each seg In segments
            If xssChecked.Contains(seg.Item1) Then Continue For
            Dim newEblockedObs As List(Of RASXS.Obstruction) = Nothing

            Dim allCurrentBlockedObs As New List(Of RASXS.Obstruction)
            For obstructionID = 0 To BlockedObstructions.FeatureCount - 1

                xssChecked.Add(seg.Item1)

                Dim bobs = ComputeObstructions(seg.Item1, obstructionID, forceElevUpdate)

                If obstructionID = fid Then
                    newEblockedObs = bobs
                Else
                    allCurrentBlockedObs.AddRange(bobs)
                End If
            Next

            'Add back any elevation blocks that occur outside of IAFs.
            Dim outsideBlockedObstructions = XS.GetObstructions(seg.Item1)
            Dim totalObsToAdd = allCurrentBlockedObs

            ' Each recomputed obstruction can be claimed by at most one stored obstruction. Stored
            ' obstructions that match nothing are left out of the new list.
            If Not outsideBlockedObstructions Is Nothing Then
                totalObsToAdd = New List(Of RASXS.Obstruction)
                Dim added As New HashSet(Of RASXS.Obstruction) 'To avoid adding duplicates.
                'We'll want to add back any outside blocks
                For bobsIndex = 0 To outsideBlockedObstructions.Count - 1
                    For bobsLayerIndex = 0 To allCurrentBlockedObs.Count - 1
                        If Not added.Contains(allCurrentBlockedObs(bobsLayerIndex)) AndAlso Math.Abs(outsideBlockedObstructions(bobsIndex).LeftStation - allCurrentBlockedObs(bobsLayerIndex).LeftStation) < 0.01 _
                        AndAlso Math.Abs(outsideBlockedObstructions(bobsIndex).RightStation - allCurrentBlockedObs(bobsLayerIndex).RightStation) < 0.01 Then
                            added.Add(allCurrentBlockedObs(bobsLayerIndex))
                            totalObsToAdd.Add(outsideBlockedObstructions(bobsIndex))
                        End If
                    Next
                Next
                For bobsLayerIndex = 0 To allCurrentBlockedObs.Count - 1
                    If Not added.Contains(allCurrentBlockedObs(bobsLayerIndex)) Then totalObsToAdd.Add(allCurrentBlockedObs(bobsLayerIndex))
                Next
            End If

            If Not newEblockedObs Is Nothing Then
                totalObsToAdd.AddRange(newEblockedObs)
            End If
            xsidToObstruction(seg.Item1) = totalObsToAdd
        Next

    End Sub


#End Region
#Region "Flow Path Lines"

    ''' <summary>
    ''' Replaces all flow path lines with lines built from the given cross sections. A null or empty
    ''' list changes nothing and keeps the existing lines.
    ''' </summary>
    Public Sub CreateFlowPathLinesForXSs(xsids As IList(Of Integer), Optional ByRef rivMap As RasMapperLib.Mapping.RiverMap = Nothing)
        If Not xsids.IsNullOrEmpty Then
            Dim linearProps As New List(Of BankProperties)
            ' Every existing flow path feature is deleted, including any built from cross sections
            ' not in xsids.
            FlowPathLines.DeleteAllFeatures()
            For Each xsid In xsids
                linearProps.Add(CreateFlowPathLinesForXSInternal(xsid))
            Next
            ' The bank-line builder joins the per-cross-section left and right points into lines,
            ' and each resulting polyline becomes a flow path feature.
            Dim rivBanks As New RASBankLines(Me)
            rivBanks.ComputeBankLines(linearProps, True)
            For featureIndex = 0 To rivBanks.FeatureCount - 1
                FlowPathLines.AddFeature(rivBanks.GetPolyline(featureIndex))
            Next
        End If

    End Sub
    Private Function CreateFlowPathLinesForXSInternal(xsid As Integer) As BankProperties

        Dim leftBnkPt = XS.GetLeftBankPoint(xsid)

        ' Bank points are projected onto the polyline, so their stations are plain distances along
        ' it rather than the cross section's own stationing.
        Dim leftPOP As PointOnPolyline = XS.GetPolyline(xsid).NearestPointOnPolyline(leftBnkPt)

        Dim leftStation = XS.GetPolyline(xsid).DistanceAlong(leftPOP) * 0.6666666666666666
        Dim blPoP = XS.GetPolyline(xsid).PointAtDistance(leftStation)
        '===============Right Bank!============
        Dim rightBnkPt = XS.GetRightBankPoint(xsid)

        Dim rightPOP As PointOnPolyline = XS.GetPolyline(xsid).NearestPointOnPolyline(rightBnkPt)

        Dim rtStation = XS.GetPolyline(xsid).DistanceAlong(rightPOP)


        Dim rtFactor = (XS.GetPolyline(xsid).Length - rtStation) * 0.3333333333333333
        rtStation = rtStation + rtFactor
        Dim brPoP = XS.GetPolyline(xsid).PointAtDistance(rtStation)
        ' Carries the station, the fraction of length and the point for each side; each fraction
        ' is taken from the point found at that distance.
        Dim bp = New BankProperties(CSng(leftStation), CSng(blPoP.Fraction), blPoP,
                                    CSng(rtStation), CSng(brPoP.Fraction), brPoP)
        Return bp

    End Function

#End Region


End Class
