Imports Geospatial
Imports Geospatial.GDALAssist
Imports Geospatial.Terrains
Imports Geospatial.Vectors
Imports H5Assist.VB
Imports RasMapperLib.Mapping
Imports Utility.Extensions

Partial Public Class RASGeometry
  Inherits Layer
  ''' <summary>
  ''' These names double as column keys, both in the vegetation layer and when values are copied
  ''' from the XS rows.
  ''' </summary>
  Public Const sGeometry As String = "Geometry" 'From Geometry class
  Public Const sRiver As String = "River" 'From River class
  Public Const sReach As String = "Reach" 'From River Layer class
  Public Const sRiverStation As String = "River Station" 'From XS Layer Class

#Region "Reach Lengths"
  'Given the super Cool API, we have already come up with in gathering up IDS of Cross sections... the following method will allow us to compute the reach lengths for given cross sections.
  'we can lean on the river map class to use methods like PerpendicularFlowpath etc... but this will likely require a valid river map
  Public Sub ComputeReachLengthsForXSs(xsids As IList(Of Integer), Optional ByRef rivMap As RiverMap = Nothing)
    ' Null or empty input exits before any river map is built.
    If xsids.IsNullOrEmpty Then Exit Sub

    ' rivMap is ByRef, so a map created here is handed back to the caller for reuse.
    If rivMap Is Nothing Then
      rivMap = CreateRiverMap(False) 'This should really just setup up the structure not get all the data,
    End If

    Dim crossSection As RiverMap.CrossSection = Nothing
    For Each xsID In xsids
      crossSection = rivMap.GetCrossSection(xsID)
      ComputeReachLengthOnXS(crossSection)
    Next
  End Sub

  ''' <summary>
  ''' Given the river map xs from a ras map object... computes the reach lengths
  ''' </summary>
  ''' <param name="cs"></param>
  Public Sub ComputeReachLengthOnXS(cs As RiverMap.CrossSection)
    If cs Is Nothing Then Exit Sub
    ' The last cross-section on a reach has no downstream partner, so its three lengths become NaN
    ' rather than keeping stale values.
    Dim cs_ds = cs.DownstreamCrossSection 'Get downstream couple
    If cs_ds Is Nothing Then
      'The downstreamXS has no river reach, therefore, there is no downstream cross-section, therefore Reach lengths should be null
      _XS.SetChannelLength(cs.ID, Single.NaN)
      _XS.SetLeftOverbankLength(cs.ID, Single.NaN)
      _XS.SetRightOverbankLength(cs.ID, Single.NaN)
      Exit Sub
    End If

    ComputeReachLengthOnXS(cs.ID, cs_ds.ID)
  End Sub

  'Given that our XS lines are not perfectly calibrated to follow the flowpath... we must compute them with more rigor.
  Public Sub ComputeReachLengthOnXS(xsid As Integer, dsXSID As Integer)
    ' An out-of-range upstream ID exits without touching any lengths. An out-of-range downstream
    ' ID clears the lengths to NaN.
    If xsid < 0 OrElse xsid > XS.FeatureCount - 1 Then Exit Sub
    If dsXSID < 0 OrElse dsXSID > XS.FeatureCount - 1 Then
      _XS.SetChannelLength(xsid, Single.NaN)
      _XS.SetLeftOverbankLength(xsid, Single.NaN)
      _XS.SetRightOverbankLength(xsid, Single.NaN)
      Exit Sub
    End If

    'Our Cross sections do not always follow their respective flowpath, as so we have to compute cl, perpendicular xlob, perpendicular xrob, then find the new intersection points of the DS cross-section (with teh same transformations) to compute the new reach lengths.
    'Gather Flowpath XS Intersect initially
    Dim flowPathIntersectsUS = XSIntersectFlowPaths(xsid)
    Dim riverIntersectsUS = XSIntersectRiver(xsid)
    Dim flowPathIntersectsDS = XSIntersectFlowPaths(dsXSID)
    Dim riverIntersectsDS = XSIntersectRiver(dsXSID)
    ' Zero or several river crossings on either cross-section leave every reach length unchanged.
    If riverIntersectsUS.Count <> 1 OrElse riverIntersectsDS.Count <> 1 Then Exit Sub
    Dim rivIntersectUS = riverIntersectsUS(0)
    Dim rivIntersectDS = riverIntersectsDS(0)
    ' Both cross-sections must cross the same river line, or nothing is set.
    If rivIntersectUS.APolylineIndex <> rivIntersectDS.APolylineIndex Then Exit Sub
    Dim rivFID As Integer = rivIntersectUS.APolylineIndex
    Dim rivPL As Polyline = _River.GetPolyline(rivFID)
    Dim dStaUS As Double = rivPL.DistanceAlong(rivIntersectUS.APointOnPolyline)
    'compute CL reach line length
    Dim cl As Double = CSng(Math.Abs(rivPL.DistanceAlong(rivIntersectDS.APointOnPolyline) - dStaUS))
    cl = Math.Round(cl, SharedData.HorizontalDecimalPlaces)
    ' The channel length is written before the flowpath checks below. When those checks exit
    ' early, the channel length is updated but both overbank lengths keep their previous values.
    _XS.SetChannelLength(xsid, cl)
    'Perform Flowpath Intersection Operations on Overbanks
    'If the FP lines are not clean the under/over adjacent flowpath lengths are just the river length.
    'if the extra bends are between FP intersection it should add a length greater than zero but unknown to the reach length.
    If flowPathIntersectsUS.Count > 2 OrElse flowPathIntersectsDS.Count > 2 OrElse flowPathIntersectsUS.Count = 1 OrElse flowPathIntersectsDS.Count = 1 Then Exit Sub
    If flowPathIntersectsUS.Count = 0 OrElse flowPathIntersectsDS.Count = 0 Then 'This case we have no FP lines and will assume the entire cross-section is part of both channel and leftbank
      _XS.SetLeftOverbankLength(xsid, cl)
      _XS.SetRightOverbankLength(xsid, cl)
      Exit Sub
    End If

    'Perform computations.
    Dim fpIntsectLOBUS As PolylineIntersection = flowPathIntersectsUS(0)
    Dim fpIntersectROBUS As PolylineIntersection = flowPathIntersectsUS(1)
    Dim fpIntsectLOBDS As PolylineIntersection = flowPathIntersectsDS(0)
    Dim fpIntersectROBDS As PolylineIntersection = flowPathIntersectsDS(1)

    ' The overbank length is measured along a flowpath only when the upstream and downstream hits
    ' are on the same flowpath line. Otherwise it falls back to the channel length. When the
    ' channel length is 0 the previous value is kept.
    If fpIntsectLOBUS.APolylineIndex = fpIntsectLOBDS.APolylineIndex Then
      Dim flowpath As Polyline = Me.FlowPathLines.GetPolyline(fpIntsectLOBUS.APolylineIndex)
      Dim dStaLOBus As Double = flowpath.DistanceAlong(fpIntsectLOBUS.APointOnPolyline)
      Dim xlob As Double = Math.Abs(flowpath.DistanceAlong(fpIntsectLOBDS.APointOnPolyline) - dStaLOBus)
      xlob = Math.Round(xlob, SharedData.HorizontalDecimalPlaces)
      Me._XS.SetLeftOverbankLength(xsid, xlob)
    ElseIf cl > 0 Then
      Me._XS.SetLeftOverbankLength(xsid, cl)
    End If

    If fpIntersectROBUS.APolylineIndex = fpIntersectROBDS.APolylineIndex Then
      Dim flowpath As Polyline = Me.FlowPathLines.GetPolyline(fpIntersectROBUS.APolylineIndex)
      Dim dStaROBus As Double = flowpath.DistanceAlong(fpIntersectROBUS.APointOnPolyline)
      Dim xrob As Double = Math.Abs(flowpath.DistanceAlong(fpIntersectROBDS.APointOnPolyline) - dStaROBus)
      xrob = Math.Round(xrob, SharedData.HorizontalDecimalPlaces)
      Me._XS.SetRightOverbankLength(xsid, xrob)
    ElseIf cl > 0 Then
      Me._XS.SetRightOverbankLength(xsid, cl)
    End If
  End Sub
#End Region

#Region "Junction Distances on Reach"
  Public Sub ComputeJunctionDistanceOnReach(usXSID As Integer, dsXSID As Integer)
    'Perform Like the Reach Length methods
    If usXSID < 0 OrElse dsXSID < 0 OrElse usXSID > XS.FeatureCount - 1 OrElse dsXSID > XS.FeatureCount - 1 Then Exit Sub
    Dim usRiverIntersect = XSIntersectRiver(usXSID)
    Dim dsRiverIntersect = XSIntersectRiver(dsXSID)
    If usRiverIntersect.Count <> 1 OrElse dsRiverIntersect.Count <> 1 Then Exit Sub

    Dim usRivInt = usRiverIntersect(0)
    Dim dsRivInt = dsRiverIntersect(0)
    Dim rivFID = usRivInt.APolylineIndex
    If rivFID <> dsRivInt.APolylineIndex Then Exit Sub 'Xss are on different river so we should probally not perform this action
    Dim rivPL = _River.GetPolyline(rivFID)
    ' The polyline's first vertex is taken as the upstream end. Example: a 5000-long river with
    ' its first cross-section at 120 and its last at 4700 gives 120 upstream and 300 downstream.
    Dim usJXDst As Double = rivPL.DistanceAlong(usRivInt.APointOnPolyline)
    Dim dsJXDst As Double = rivPL.Length - rivPL.DistanceAlong(dsRivInt.APointOnPolyline)
    'now set junction lengths Up/Downstream XScutline Distances.
    River.SetUpstreamXSDistance(rivFID, usJXDst)
    River.SetDownstreamXSDistance(rivFID, dsJXDst)
  End Sub

#End Region 'Junction Distances

#Region "Compute All Junction Lengths"
  'Takes in a river map object and set all of the reach lengths.
  Public Sub ComputeAllJunctionLengths(Optional rivMap As RiverMap = Nothing)
    ' Using restores the cursor even if a computation throws.
    Using New WaitCursor(SharedData.RasMapper)
      SharedData.ReportMessage("Computing Reach Lengths...", False, False)

      If rivMap Is Nothing Then
        rivMap = CreateRiverMap(False) 'This should really just setup up the structure not get all the data,
      End If

      For Each rv As RiverMap.River In rivMap.Rivers
        For Each reach In rv.Reaches
          'Do the from up to majors... minus the last xs.
          For xsI = 0 To reach.CrossSections.Count - 2
            Dim xsid = reach.CrossSections(xsI).ID
            Dim dsXSID = reach.CrossSections(xsI + 1).ID
            ComputeReachLengthOnXS(xsid, dsXSID)
          Next

          ' With a single cross-section, the first and last are the same, so both junction
          ' distances come from that one cross-section.
          If reach.CrossSections.Count > 0 Then
            ComputeJunctionDistanceOnReach(reach.CrossSections.First.ID, reach.CrossSections.Last.ID)
          End If
        Next
      Next

      SharedData.ReportMessage("Computing Reach Lengths... done", True, False)
    End Using
  End Sub

#End Region 'Compute all Junction lengths


#Region "Rename River"
  Public Sub RenameRiverReach(rivFID As Integer, newRivName As String, newReachName As String, pushRiverNameChangeToOtherReaches As Boolean)
    ' The old names are captured before any renaming, because both loops compare against them
    ' after features have already changed.
    Dim oRivName = River.GetRiverName(rivFID)
    Dim oReachName = River.GetReachName(rivFID)
    ' The comparison uses the current culture and ignores case, so "Main" matches "MAIN".
    Dim nameCompare As Func(Of String, String, Boolean) = Function(s1, s2) As Boolean
                                                            Return String.Equals(s1, s2, StringComparison.CurrentCultureIgnoreCase)
                                                          End Function
    ' Every feature carrying the old river name gets the new river name. The reach name changes
    ' only where the old reach name also matches.
    If pushRiverNameChangeToOtherReaches Then

      'first do all the river reaches
      For rv = 0 To River.FeatureCount - 1
        Dim tRivName = River.GetRiverName(rv)
        Dim tReachName = River.GetReachName(rv)
        If Not nameCompare(tRivName, oRivName) Then Continue For
        River.SetRiverName(rv, newRivName)
        If nameCompare(tReachName, oReachName) Then River.SetReachName(rv, newReachName)
      Next

      'second push change on all the cross-sections that have the same river name/ reach name
      For i = 0 To Me.XS.FeatureCount - 1
        Dim tRivName = XS.GetRiverName(i)
        Dim tReachName = XS.GetReachName(i)
        If Not nameCompare(tRivName, oRivName) Then Continue For
        XS.SetRiverName(i, newRivName)
        If nameCompare(tReachName, oReachName) Then XS.SetReachName(i, newReachName)
      Next
    Else
      ' Only this river feature is renamed. A cross-section is renamed only when both its river
      ' and reach names match the old ones.
      River.SetRiverName(rivFID, newRivName)
      River.SetReachName(rivFID, newReachName)
      For i = 0 To Me.XS.FeatureCount - 1
        Dim tRivName = XS.GetRiverName(i)
        Dim tReachName = XS.GetReachName(i)
        If Not nameCompare(tRivName, oRivName) Then Continue For
        If Not nameCompare(tReachName, oReachName) Then Continue For
        XS.SetRiverName(i, newRivName)
        XS.SetReachName(i, newReachName)
      Next
    End If

  End Sub

#End Region

#Region "Update River Stationing Associations"
  ''' <summary>
  ''' Populates the river stationing table for a river station feature
  ''' </summary>
  ''' <param name="rsFid">The river station FID to analyze and set its river stationing table fields</param>
  Public Sub UpdateRiverStationingAssociations(rsFid As Integer)
    'first make sure the point is within 10s of vertical/horizontal units from the river in question.
    'As of now the search distance is 100 feet/ 30 meters
    Dim spatialQueryMax As Single = 0.0F
    ' The search radius is 30 for SI units and 100 otherwise, in map units.
    If SharedData.Units = SharedData.EnumUnits.SIUnits Then
      spatialQueryMax = 10 * 3
    Else
      spatialQueryMax = 10 * 10
    End If

    Dim pt As PointM = Me.RiverStationing.Point(rsFid).PointM

    'Now Computes
    Dim rivFID As Integer = -1
    Dim dist As Double = Double.MaxValue
    Dim pois As PointOnPolyline = Nothing

    For rvFid As Integer = 0 To River.FeatureCount - 1
      Dim TestRiverLine As Polyline = River.GetPolyline(rvFid)
      ' Invalid lines are skipped. If every line is invalid, rivFID stays -1 and the point is
      ' cleared.
      If Not TestRiverLine.IsValid Then Continue For
      Dim tDist As Double = 0.0
      Dim tPts = TestRiverLine.NearestPointOnPolyline(pt, tDist)
      ' The comparison is strict, so on a tie the lower river FID wins.
      If tDist >= dist Then Continue For
      dist = tDist
      rivFID = rvFid
      pois = tPts
    Next

    ' Points with no valid river, or farther than the radius, get empty names and station 0.
    If rivFID = -1 OrElse dist > spatialQueryMax Then
      'clear the river features
      Me.RiverStationing.SetRiver(rsFid, "", "", 0.0!)
      Return
    End If

    Dim rivLine = River.GetPolyline(rivFID)
    Dim rivName As String = River.GetRiverName(rivFID)
    Dim reachName As String = River.GetReachName(rivFID)
    ' The station is the distance along the river from its first vertex, stored as Single.
    Dim stat As Double = rivLine.DistanceAlong(pois)
    RiverStationing.SetRiver(rsFid, rivName, reachName, CSng(stat))
  End Sub

  Public Sub UpdateRiverStationingAssociations()
    For rsFid As Integer = 0 To RiverStationing.FeatureCount - 1
      UpdateRiverStationingAssociations(rsFid)
    Next
  End Sub
#End Region

#Region "XS based Vegetation Regions"
  ''' <summary>
  ''' Creates a GIS layer containing the Riverine and Overbank Vegetation Regions
  ''' </summary>
  ''' <returns>The Vegation Region Layer</returns>
  Public Function CreateXSVegetationRegions() As PolygonFeatureLayer
    'Outline of the function
    '--read in the XS coverage
    '--Create the new layer for the polygonal vegetation data
    '--create TINS for each cross section
    '--create interpolation surface tins for each xs
    '--in a parallel buffer coverage, go and create the polys (this includes my attempted polygon intersection operation)

    Dim xsIdStr As String = "XSID"
    Dim xsLeftStaStr As String = "Left Sta"
    Dim xsRightStaStr As String = "Right Sta"
    Dim xsStrip As String = "Strip"


    Dim pvl = New PolygonFeatureLayer("XS Vegetation Regions")
    pvl.AddAttributeColumn(sRiver, GetType(String), Nothing, DataColumnViewState.FreeRange)
    pvl.AddAttributeColumn(sReach, GetType(String), Nothing, DataColumnViewState.FreeRange)
    pvl.AddAttributeColumn(sRiverStation, GetType(String), Nothing, DataColumnViewState.FreeRange)
    pvl.AddAttributeColumn(xsIdStr, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    pvl.AddAttributeColumn(xsStrip, GetType(String), Nothing, DataColumnViewState.FreeRange)
    pvl.AddAttributeColumn(xsLeftStaStr, GetType(Single), Nothing, DataColumnViewState.FreeRange)
    pvl.AddAttributeColumn(xsRightStaStr, GetType(Single), Nothing, DataColumnViewState.FreeRange)

    '-read in coverage
    Dim xsLayer = XS
    '-now create TINs out of the individual xs's
    Dim tsMapsLayer As RASXSInterpolationSurface = XSInterpolationSurface()

    ' The surface must exist before the XS-to-surface maps are read.
    tsMapsLayer.EnsureInterpolationSurface()
    Dim xsIdToIsFidsUS() As Integer = Nothing
    Dim xsIdToIsFidsDS() As Integer = Nothing
    ' Both arrays are indexed by XS FID and hold -1 where a cross-section has no surface on that
    ' side.
    tsMapsLayer.XSIDsToISIDMap(xsIdToIsFidsUS, xsIdToIsFidsDS)
    ' These per-surface arrays are built once here and shared by every cross-section that maps to
    ' the same surface.
    Dim strippingTins(tsMapsLayer.FeatureCount - 1) As RASXSInterpolationSurface.StreamMtoStripM
    Dim contouredLobPoly(tsMapsLayer.FeatureCount - 1) As Polygon
    Dim contouredRobPoly(tsMapsLayer.FeatureCount - 1) As Polygon
    For tinFid As Integer = 0 To tsMapsLayer.FeatureCount - 1
      Dim surfaceTin = DirectCast(tsMapsLayer.Feature(tinFid), Tin)
      strippingTins(tinFid) = New RASXSInterpolationSurface.StreamMtoStripM(surfaceTin)
      ' Each surface is split at Z 0.5 into a lower polygon for the LOB and an upper polygon for
      ' the ROB. Each band is later clipped to its own polygon.
      contouredLobPoly(tinFid) = GeoProcessing.ContourTINZ(surfaceTin, 0.0F, 0.5F, Double.NaN, 1000.0)
      contouredRobPoly(tinFid) = GeoProcessing.ContourTINZ(surfaceTin, 0.5F, 1.0F, Double.NaN, 1000.0)
    Next
    Dim filterTol = Me.FilterToleranceXY

    'for each xs find the tin, find the linear direction vector in xs.. in plan view..  i'll create a 3d polygon (1 foot thick) that the tin stripe will be cut into.

    'then I'll take the polygon, chop it into 1 foot thick pieces and simplify the resulting poly with liner tolerance.

    '-go to the xs layer, read in each record line, and two points from the shape.
    For xsFid As Integer = 0 To xsLayer.FeatureCount - 1
      Dim xsRow = xsLayer.FeatureTable.Rows(xsFid)
      Dim xsCl = xsLayer.GetPolyline(xsFid)
      Dim lobTinId As Integer = xsIdToIsFidsUS(xsFid)
      Dim robTinId As Integer = xsIdToIsFidsDS(xsFid)
      Dim lobTin As Tin = Nothing
      Dim lobTinStreamer As RASXSInterpolationSurface.StreamMtoStripM = Nothing
      Dim contLobPoly As Polygon = Nothing
      If lobTinId <> -1 Then
        lobTin = DirectCast(tsMapsLayer.Feature(lobTinId), Tin)
        lobTinStreamer = strippingTins(lobTinId)
        contLobPoly = contouredLobPoly(lobTinId)
      End If
      Dim robTin As Tin = Nothing
      Dim robTinStreamer As RASXSInterpolationSurface.StreamMtoStripM = Nothing
      Dim contRobPoly As Polygon = Nothing
      If robTinId <> -1 Then
        robTin = tsMapsLayer.Tin(robTinId)
        robTinStreamer = strippingTins(robTinId)
        contRobPoly = contouredRobPoly(robTinId)
      End If
      Dim stripCntr As Integer = 0
      Dim params = xsLayer.GetHydraulicTableParameters(xsFid)
      ' The three strips cover -2 to -1 (LOB), -1 to 1 (channel) and 1 to 2 (ROB). These are the
      ' same values passed to ComputeStation.
      For vegType As Integer = 0 To 2
        Dim numSlices As Integer
        Dim lowElev As Single
        Dim uppElev As Single
        Dim typeStr As String = ""
        If vegType = 0 Then 'lob
          numSlices = params.LOBSlices
          lowElev = -2
          uppElev = -1
          typeStr = "LOB"
        ElseIf vegType = 1 Then 'channel
          numSlices = params.ChannelSlices
          lowElev = -1
          uppElev = 1
          typeStr = "Channel"
        ElseIf vegType = 2 Then
          numSlices = params.ROBSlices
          lowElev = 1
          uppElev = 2
          typeStr = "ROB"
        End If

        ' A strip with zero slices produces no features. Example: 4 channel slices give a
        ' thickness of 0.5, so the bands are -1 to -0.5, -0.5 to 0, 0 to 0.5 and 0.5 to 1.
        If numSlices > 0 Then
          Dim sliceThickness As Single = (uppElev - lowElev) / numSlices
          Dim curLow As Single = lowElev
          For sliceNum As Integer = 1 To numSlices
            ' The bounds are accumulated in Single, so the last curUpp can differ slightly from
            ' uppElev.
            Dim curUpp As Single = curLow + sliceThickness
            'for each intermediate feature
            '-form a 3d polygon between -1 (1 sltice to left of the xs) and 1 or 2 (1, 2 in ROB, 1 in LOB) to the right of the xs
            '-get the line stripped from the lob/rob tin that is coincident with the current xs's cutline.
            Dim lobBandPoly As Polygon = Nothing
            Dim robBandPoly As Polygon = Nothing
            If (lobTin IsNot Nothing) Then
              lobBandPoly = GeoProcessing.ContourTIN(lobTin, curLow, curUpp, Function(pnt) lobTinStreamer.MStrip(pnt), filterTol, 1000.0)
            End If
            If (lobBandPoly IsNot Nothing) Then
              lobBandPoly = GeoProcessing.IntersectPolygon(lobBandPoly, contLobPoly, 1000.0) 'Call IntersectPolygon to make the slice polygons smaller, hopefully on the snap line
            End If
            'it used to be that all ROB polys were converted to a negative station value (-sta) basically on the grounds of 'this is the ROB'... too confusing an interpretation I think.
            'that is now fixed in 4.5.5
            If (robTin IsNot Nothing) Then
              robBandPoly = GeoProcessing.ContourTIN(robTin, curLow, curUpp, Function(pnt) robTinStreamer.MStrip(pnt), filterTol, 1000.0)
            End If
            If (robBandPoly IsNot Nothing) Then
              robBandPoly = GeoProcessing.IntersectPolygon(robBandPoly, contRobPoly, 1000.0) 'Call IntersectPolygon to make the slice polygons smaller, hopefully on the snap line
            End If
            Dim sta1 As Single = xsLayer.ComputeStation(xsFid, curLow)
            Dim sta2 As Single = xsLayer.ComputeStation(xsFid, curUpp)
            Dim useBandPoly As Polygon = Nothing
            If ((lobBandPoly IsNot Nothing) OrElse (robBandPoly IsNot Nothing)) Then
              If (robBandPoly Is Nothing) Then
                useBandPoly = lobBandPoly
              Else
                If (lobBandPoly Is Nothing) Then
                  useBandPoly = robBandPoly
                Else
                  'both are bands, need to merge into a single band.
                  'lob then rob.
                  Dim lp1 = xsLayer.PointOnCutline(xsFid, sta1)
                  Dim lp2 = xsLayer.PointOnCutline(xsFid, sta2)
                  Dim poi1 = lobBandPoly.NearestPointOnPolyline(lp1.PointM)
                  Dim poi2 = lobBandPoly.NearestPointOnPolyline(lp2.PointM)
                  Dim poi3 = robBandPoly.NearestPointOnPolyline(lp1.PointM)
                  Dim poi4 = robBandPoly.NearestPointOnPolyline(lp2.PointM)

                  ' The LOB points are walked from the second station to the first, then the ROB
                  ' points from the first to the second. This forms one ring that runs out along
                  ' one band and back along the other.
                  Dim allPts = New PointMs
                  lobBandPoly.PointsBetweenInclusive(poi2, poi1, allPts)
                  robBandPoly.PointsBetweenInclusive(poi3, poi4, allPts)
                  ' Points closer together than the filter tolerance are dropped before the ring
                  ' is closed.
                  allPts.FilterXY(filterTol)
                  useBandPoly = New Polygon(allPts)
                End If
              End If
            End If
            ' When neither side yields a polygon, no feature is added. sliceNum still advances, so
            ' Strip labels can have gaps.
            If (useBandPoly IsNot Nothing) Then
              '--add the result to the feature list.
              'we may want to merge the band penetration to make up for small arithmetic inconsistency There is still some.
              'an alternative is to pass in the 5'ish how many feet thick and pass that thickness into the mergeing function routine
              'only after merging strip other very small polys but we could do this after the fact...

              'the two results above is a good candidate for this new use of technique in ClipByLine... we can cut along the xsCutline (our poly extents) with a linear slope... this will allow only the appropriate side to return!
              'alt... cut in name... take each polygon and clip it to the original width vector line. only return he vegetation attributes
              Dim newRow = pvl.AddFeature(useBandPoly)
              'seems that we need the id of the vegetation file
              newRow(sRiver) = xsRow(sRiver)
              newRow(sReach) = xsRow(sReach)
              newRow(sRiverStation) = xsRow(sRiverStation)
              ' This stores the layer FID of the cross-section, not a separate ID attribute.
              newRow(xsIdStr) = xsFid
              ' Example label: "Channel 3".
              newRow(xsStrip) = typeStr & " " & Format(sliceNum)
              newRow(xsLeftStaStr) = sta1
              newRow(xsRightStaStr) = sta2

            End If
            curLow = curLow + sliceThickness
            stripCntr += 1
          Next
        End If
      Next
    Next
    Return pvl
  End Function
#End Region

#Region "json Updaters"
  ''' <param name="jxnList">The list of junction IDs created that are newly created
  ''' that do not have an obvious potential match. these features (river ends) should be inspected by the user
  ''' </param>
  Public Sub EvaluateReachConnections(Optional ByRef jxnList As List(Of Integer) = Nothing)
    Dim tol As Double = 30.0 'maximum search tolerance at which various items are evaluated in feet or meters.
    If jxnList Is Nothing Then
      jxnList = New List(Of Integer)
    End If
    Dim rivLayer As RASRiver = Me.River
    Dim jxnLayer As RASJunction = Me.Junctions
    'This code will take the ras map object and then perform some computations updating the ras map object that is currently loaded.  at a later time the
    'map object will be used to feed the updates into the database.
    'as such we will then check to see if all the lines are connected to something.

    'Set our connectivities.
    If rivLayer.FeatureCount = 0 Then
      Exit Sub
    End If
    ' All connections are cleared first, so links from a previous run cannot survive.
    For i As Integer = 0 To rivLayer.FeatureCount - 1
      rivLayer.ClearUpstreamConnection(i)
      rivLayer.ClearDownstreamConnection(i)
    Next
    ' With a single river, no junctions are built and the junction layer is left as it is.
    If rivLayer.FeatureCount > 1 Then 'If just one line in the project/geometry, then that one reach is probally connected.
      ' River ends within tol of each other fall into the same neighborhood. The tuple holds the
      ' river FID and True for the first (upstream) point.
      Dim neiSearch As New Geospatial.DataStructures.NeighborhoodSpatialIndex(Of System.Tuple(Of Integer, Boolean))(tol)
      For i As Integer = 0 To rivLayer.FeatureCount - 1
        Dim pLine As Polyline = rivLayer.GetPolyline(i)
        ' Null lines, and lines with fewer than two points, contribute no ends.
        If pLine Is Nothing OrElse pLine.Count < 2 Then Continue For
        Dim fp As PointM = pLine.FirstPointM
        Dim lp As PointM = pLine.LastPointM
        neiSearch.Add(New Geospatial.Vectors.Point(fp.X, fp.Y), New System.Tuple(Of Integer, Boolean)(i, True))
        neiSearch.Add(New Geospatial.Vectors.Point(lp.X, lp.Y), New System.Tuple(Of Integer, Boolean)(i, False))
      Next

      ' The old junctions are copied aside and then all deleted. Only neighborhoods rebuild the
      ' layer, so old junctions that go unmatched are dropped.
      Dim jx2 = New RASJunction
      jxnLayer.CopyTo(jx2)
      jxnLayer.DeleteAllFeatures()
      For Each nei In neiSearch.Neighborhoods
        ' Fewer than three ends form no junction, so two reaches meeting end to end get none here.
        If nei.Items.Count < 3 Then Continue For

        'the first item in the tuple is the xypoint
        'the second item in the tuple is the river id and whether it is the upstream end
        Dim candidates = New List(Of Tuple(Of Integer, Boolean))
        Dim avgX As Double = 0.0
        Dim avgY As Double = 0.0
        For Each itm In nei.Items
          avgX += itm.Item1.X
          avgY += itm.Item1.Y
          candidates.Add(itm.Item2)
        Next
        Dim count As Integer = nei.Items.Count
        ' The junction sits at the mean of its ends. Example: ends at (0,0), (3,0) and (0,3) give
        ' (1,1).
        Dim poi = New PointM(avgX / count, avgY / count)
        'look for an existing junction close by.
        jxnLayer.AddFeature(New Point(poi))
        ' Old junctions are searched at twice the grouping tolerance.
        Dim qDist As Single = 60.0
        Dim fids = jx2.SpatialQueryFIDs(poi, qDist)
        Dim fidToUse As Integer = -1
        Dim closeDist As Double = Double.MaxValue
        For Each fid In fids
          Dim tPoi = jx2.Point(fid).PointM
          Dim tCount = tPoi.DistanceTo(poi)
          ' The closest old junction is used. On a tie the first one found is kept.
          If tCount >= closeDist Then Continue For
          closeDist = tCount
          fidToUse = fid
        Next

        If fidToUse >= 0 Then
          Dim endIdx = jxnLayer.FeatureCount - 1
          jx2.TransferJunctionTo(jxnLayer, fidToUse, endIdx)
        Else
          ' Junctions with no old match are reported back through jxnList.
          jxnList.Add(jxnLayer.FeatureCount - 1)
        End If
        ' The name is read only after the transfer, so rivers receive whatever name the new
        ' feature ends up with.
        Dim joinName = jxnLayer.GetFeatureName(jxnLayer.FeatureCount - 1)
        For Each ci In candidates
          Dim r = ci.Item1
          If ci.Item2 Then
            rivLayer.SetUpstreamJunction(r, joinName)
          Else
            rivLayer.SetDownstreamJunction(r, joinName)
          End If
        Next
      Next
    End If
    'need to update river ends to d2 flow areas that intersect them
    'now smash in 2d flow area and storage areas
    For rvFid As Integer = 0 To rivLayer.FeatureCount - 1
      Dim rLine As Polyline = rivLayer.GetPolyline(rvFid)
      ' Invalid lines stay unconnected and are not marked external.
      If Not rLine.IsValid Then
        rivLayer.ClearUpstreamConnection(rvFid)
        rivLayer.ClearDownstreamConnection(rvFid)
        Continue For
      End If

      ' Perimeter polygon d2Fid is taken to belong to 2D area d2Fid.
      For d2Fid As Integer = 0 To Me.D2FlowArea.FeatureCount - 1
        Dim plyLine = Me.MeshPerimeters.Polygon(d2Fid)
        If plyLine Is Nothing OrElse Not plyLine.IsValid Then Continue For

        Dim d2n As String = Me.D2FlowArea.GetFeatureName(d2Fid)
        ' The first point is the upstream end and the last point is the downstream end. An end
        ' inside several areas is set by each one in turn, in loop order.
        If plyLine.Contains(rLine.FirstPointM) Then
          rivLayer.SetUpstreamD2FlowArea(rvFid, d2n)
        End If
        If plyLine.Contains(rLine.LastPointM) Then
          rivLayer.SetDownstreamD2FlowArea(rvFid, d2n)
        End If
      Next

      'now read and continue for the StorageAreas
      For stFid As Integer = 0 To StorageArea.FeatureCount - 1
        Dim plyLine = Me.StorageArea.Polygon(stFid)
        If plyLine Is Nothing OrElse Not plyLine.IsValid Then Continue For
        Dim n As String = Me.StorageArea.GetFeatureName(stFid)

        If plyLine.Contains(rLine.FirstPointM) Then
          'upstream
          rivLayer.SetUpstreamStorageArea(rvFid, n)
        End If
        If plyLine.Contains(rLine.LastPointM) Then
          'downstream
          rivLayer.SetDownstreamStorageArea(rvFid, n)
        End If
      Next

      'now set external boundary conditions for all ends that remain empty.
      If String.IsNullOrEmpty(rivLayer.GetUpstreamName(rvFid)) Then
        rivLayer.SetUpstreamExternal(rvFid)
      End If
      If String.IsNullOrEmpty(rivLayer.GetDownstreamName(rvFid)) Then
        rivLayer.SetDownstreamExternal(rvFid)
      End If
    Next

  End Sub
#End Region

#Region "File name id (shortID)"
  '''<summary>gets the geometry prefix, which traditionally has been denoted by the geometry 'short ID' Title attribute.</summary>
  Public Overloads Shared Function GeometryShortID(hdfFilename As String) As String
    ' "Geometry" is returned when the file is missing or invalid, or when it has no Geometry
    ' group.
    Dim tST As String = sGeometry
    Try
      If System.IO.File.Exists(hdfFilename) AndAlso H5Reader.IsValid(hdfFilename) Then
        Using tR As New H5Reader(hdfFilename)
          If tR.ExistsAsGroup(sGeometry) Then
            ' A Geometry group without a Title attribute yields "Invalid Geometry".
            If Not tR.TryReadAttributeScalar(sGeometry, "Title", tST) Then tST = "Invalid Geometry"
          End If
        End Using
        ' The name is made safe for file names only when the file was opened.
        tST = Utilities.Path.EnsureFileCharacters(tST)
      End If
    Catch ex As Exception
      ' Any exception, including one thrown while making the name safe, yields "Invalid Geometry".
      tST = "Invalid Geometry"
    End Try
    Return tST
  End Function
  Public Overloads Function GeometryShortID() As String
    Return GeometryShortID(Me.SourceFilename)
  End Function
#End Region

End Class
