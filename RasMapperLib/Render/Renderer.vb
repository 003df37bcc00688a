Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports H5Assist.Caching.VB
Imports H5Assist.VB
Imports Utility.Buffers
Imports Utility.Extensions

Namespace Render

  'Group of classes capable of rendering from a RAS model
  Public Class Renderer

#Region " Global Variables "

    'Passed when constructing renderer
    Protected _cache As CacheCollection
    Protected _result As RASResults

    'Simplified access to the result components
    Protected _geometry As RASGeometry
    Protected _d2FlowArea As RASD2FlowArea
    Protected _XSIS As RASXSInterpolationSurface
    Protected _XS As RASXS
    Protected _flowDistribution As FlowDistributionData

    'Associated with the result.  Extracted from result when constructing.
    Protected _d2FlowAreaNames As String()
    Protected _hdfFilename As String
    Protected _postProcessFilename As String

    'Some constants
    Protected MinWSPlotTolerance As Single

    'Post processor of the result
    Protected _postProcessor As PostProcessor

#End Region

    ''' <summary>
    ''' Returns Nothing for any map type not listed, so callers must check before invoking. The
    ''' returned function maps the map points and a Single array to a Single array.
    ''' </summary>
    Public Shared Function GetSimplifiedComputer(cache As CacheCollection,
                                                 pfIndex As Integer,
                                                 mapType As MapTypes,
                                                 results As RASResults,
                                                 GetReusableBuffer As Func(Of Single()),
                                                 ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())
      Select Case mapType
        Case MapTypes.Elevation
          Return WaterSurfaceRenderer.GetComputer(results, pfIndex, cache, GetReusableBuffer, ReturnReusableBuffer, False)
        Case MapTypes.Depth
          Return DepthRenderer.GetComputer(results, pfIndex, cache, GetReusableBuffer, ReturnReusableBuffer, False)
        Case MapTypes.Velocity
          Return VelocityRenderer.GetComputer(results, pfIndex, cache, GetReusableBuffer, ReturnReusableBuffer)
        Case MapTypes.DepthTimesVelocity
          Return DepthAndVelocityRenderer.GetComputer(results, pfIndex, DepthVelocityMethod.DepthTimesVelocity, cache, GetReusableBuffer, ReturnReusableBuffer)
        Case MapTypes.DepthTimesVelocitySquared
          Return DepthAndVelocityRenderer.GetComputer(results, pfIndex, DepthVelocityMethod.DepthTimesVelocitySquared, cache, GetReusableBuffer, ReturnReusableBuffer)
        Case MapTypes.EnergyDepth
          Return DepthAndVelocityRenderer.GetComputer(results, pfIndex, DepthVelocityMethod.EnergyDepth, cache, GetReusableBuffer, ReturnReusableBuffer)
        Case MapTypes.EnergyElevation
          Return DepthAndVelocityRenderer.GetComputer(results, pfIndex, DepthVelocityMethod.EnergyElevation, cache, GetReusableBuffer, ReturnReusableBuffer)
        Case MapTypes.Froude
          Return DepthAndVelocityRenderer.GetComputer(results, pfIndex, DepthVelocityMethod.Froude, cache, GetReusableBuffer, ReturnReusableBuffer)
      End Select
      Return Nothing
    End Function

    ''' <summary>
    ''' Only Velocity is supported. Every other map type returns Nothing.
    ''' </summary>
    Public Shared Function GetSimplifiedComputerAllValues(cache As CacheCollection,
                                                          pfIndex As Integer,
                                                          mapType As MapTypes,
                                                          results As RASResults,
                                                          GetReusableBuffer As Func(Of Single()),
                                                          ReturnReusableBuffer As Action(Of Single()),
                                                          Optional TrueFaceVelocitiesPreprocessed As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single()())
      Select Case mapType
        Case MapTypes.Velocity
          Return VelocityRenderer.GetComputerAllValues(results, pfIndex, cache, GetReusableBuffer, ReturnReusableBuffer, TrueFaceVelocitiesPreprocessed)
      End Select
      Return Nothing
    End Function

#Region " Rendering Functions "

    Protected Sub New(res As RASResults, cache As CacheCollection, needsVelocityFlowData As Boolean, needsPostProcessFile As Boolean)
      If cache Is Nothing Then
        _cache = New CacheCollection
      Else
        _cache = cache
      End If

      ' H5Reader logging is switched off globally here, not just for this renderer.
      H5Reader.SetLogging(False)

      'Make assignments so we don't have to type _result a bunch
      _result = res

      'Make assignments so we don't have to type _geometry and _result.Geometry a bunch
      _geometry = _result.Geometry
      _d2FlowArea = _geometry.D2FlowArea

      'Expirically found (I think) that doing this in parallel can cause funny issues when multiple instances of RasMapper/this command are running
      '  I think the cause is multiple mmf's trying to open the same file to the same output, but unsure
      _XSIS = _geometry.XSInterpolationSurface
      _XS = _geometry.XS
      ' Feature tables are loaded one after another before any parallel work starts, so later
      ' parallel reads find them already loaded.
      _geometry.XS.FeatureTable()
      _geometry.XSInterpolationSurface.FeatureTable()
      _geometry.D2FlowArea.FeatureTable()
      _geometry.BankLines.FeatureTable()
      _geometry.River.FeatureTable()
      _geometry.StorageArea.FeatureTable()
      _geometry.Junctions.FeatureTable()

      'Get all the 2D flow area names, as they will be necessary for locating the necessary datasets
      ReDim _d2FlowAreaNames(_result.Geometry.D2FlowArea.FeatureCount - 1)
      ' Names are kept in flow area order. Dataset name lists built from them are indexed by the
      ' same mesh index.
      For i = 0 To _d2FlowAreaNames.Count - 1
        _d2FlowAreaNames(i) = _result.Geometry.D2FlowArea.GetFeatureName(i)
      Next

      'Get the associated hdf filename
      _hdfFilename = _result.SourceFilename

      'Get the post processor of the result
      _postProcessor = _result.GetPostProcessor()
      ' The post processor is obtained before the results file is checked, so any failure from
      ' GetPostProcessor is raised first.
      _postProcessFilename = _postProcessor.Filename

      'Make the constants
      MinWSPlotTolerance = RASResults.MinWSPlotTolerance

      'Ensure the result file exists
      If Not IO.File.Exists(_hdfFilename) Then
        Throw New Exception("Results file " & IO.Path.GetFileName(_hdfFilename) & " not found. Please rerun results.")
      End If

      'Load all the necessary geometry data
      LoadGeometryData()

      If needsVelocityFlowData Then

        'Get the flow distribution data
        _flowDistribution = _result.FlowDistribution

        'Ensure there are vel ready
        For Each m As MeshFV2D In _d2FlowArea.Meshes
          ' Velocity preparation happens once per mesh at construction, so later parallel paints
          ' can use the meshes without preparing them.
          m.EnsureVelocityComputesReady()
        Next

      End If

      If needsPostProcessFile Then
        ' Needed only by renderers that read from the post-process file, such as ReadTimeSeries.
        _postProcessor.EnsurePostProcessPopup()
      End If

    End Sub

    'Computes from cell or facepoint values
    Protected Sub ComputeFromCellValues(
                   mps As RASGeometryMapPoints,
                   meshCellInputValues As Single()(),
                   meshCellWaterSurfaces As Single()(),
                   output As Single(),
                   cov As Coverage,
                   interpolate As Boolean,
                   Optional clipPixelDepths As Single() = Nothing)

      'Starts off trying to render from facepoint values.
      'If facepoint values cannot be found, then use cell values.

      If meshCellWaterSurfaces Is Nothing OrElse meshCellInputValues Is Nothing Then Exit Sub

      'Build a list of parallel render tasks
      Dim tasks = New List(Of Task)()

      ' Unknown is treated as Wet, so the default render clips by both pixel depth and cell water
      ' surface.
      If cov = Coverage.Unknown Then
        cov = Coverage.Wet
      End If

      'Used for dry rendering: Ensures that the value rendered in dry areas is the negative of the pixel depth,
      '    This is necessary to shore up rounding errors
      If cov = Coverage.Dry Then
        Dim pDepths As Single() = New Single(clipPixelDepths.Count - 1) {}
        ' The loop bound here is Count, the number of pixels. Each pixel depth is negated, so wet pixels
        ' become negative and are skipped by the "> 0" clip, while dry pixels become positive and
        ' get painted. For example, a depth of 1.2 becomes -1.2 and is skipped; a depth of -0.3
        ' becomes 0.3 and is painted. A depth of exactly 0 becomes -0 and is painted in neither
        ' mode.
        Utility.Parallel.SmartFor(clipPixelDepths.Count, Sub(start, fin)
                                                               For pIdx = start To fin
                                                                 Dim depth = clipPixelDepths(pIdx)
                                                                 ' -9999 is kept as is rather than negated. Negating
                                                                 ' it would give +9999, which would pass the "> 0"
                                                                 ' clip and paint no-data pixels as dry.
                                                                 If depth = -9999.0F Then
                                                                   pDepths(pIdx) = -9999.0F
                                                                 Else
                                                                   pDepths(pIdx) = -1.0F * depth
                                                                 End If
                                                               Next
                                                             End Sub, 4000)
        clipPixelDepths = pDepths
      End If

      'What is the node-donated cell value for the meshMap?
      For Each meshMap In mps.FlatMapped2DAreas
        Dim meshIdx = meshMap.MeshIndex
        ' Both per-mesh arrays are indexed by mesh index, so they must have an entry for every
        ' mesh index that appears in the map points.
        Dim meshCellInputValue = meshCellInputValues(meshIdx)
        Dim meshInputWSE = meshCellWaterSurfaces(meshIdx)
        ' The zero member of Coverage paints every pixel with no clipping at all. Dry clips by the
        ' negated pixel depths only. Wet clips by both pixel depth and cell WSE.
        If cov = 0 Then
          tasks.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(meshMap, meshCellInputValue, output, Nothing, Nothing)))
        ElseIf cov = Coverage.Dry Then
          tasks.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(meshMap, meshCellInputValue, output, clipPixelDepths, Nothing)))
        ElseIf cov = Coverage.Wet Then
          tasks.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(meshMap, meshCellInputValue, output, clipPixelDepths, meshInputWSE)))
        Else
          Throw New ArgumentException
        End If
      Next
      For Each meshMap In mps.SlopingMapped2DAreas
        Dim meshIdx = meshMap.MeshIndex
        Dim meshCellInputValue = meshCellInputValues(meshIdx)
        Dim meshInputWSE = meshCellWaterSurfaces(meshIdx)
        ' Without interpolation, sloping cells are painted flat with the cell value, exactly like
        ' flat areas. With interpolation, values are carried through facepoints.
        If interpolate Then
          If cov = 0 Then
            tasks.Add(Task.Factory.StartNew(Sub() ComputeFromCellValues_NoHydraulicConnectivity(meshMap, meshCellInputValue, output, Nothing)))
          ElseIf cov = Coverage.Dry Then
            tasks.Add(Task.Factory.StartNew(Sub() ComputeFromCellValues_NoHydraulicConnectivity(meshMap, meshCellInputValue, output, clipPixelDepths)))
          ElseIf cov = Coverage.Wet Then
            ' Only the Wet case uses the water surfaces to decide connectivity between cells. Dry
            ' and the zero case interpolate with no connectivity and clip by pixel depth alone.
            tasks.Add(Task.Factory.StartNew(Sub() ComputeFromCellValues_SimpleHydraulicConnectivity(meshMap, meshCellInputValue, meshInputWSE, output, clipPixelDepths)))
          Else
            Throw New ArgumentException
          End If
        Else
          If cov = 0 Then
            tasks.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(meshMap, meshCellInputValue, output, Nothing, Nothing)))
          ElseIf cov = Coverage.Dry Then
            tasks.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(meshMap, meshCellInputValue, output, clipPixelDepths, Nothing)))
          ElseIf cov = Coverage.Wet Then
            tasks.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(meshMap, meshCellInputValue, output, clipPixelDepths, meshInputWSE)))
          Else
            Throw New ArgumentException
          End If
        End If
      Next

      'Wait until all the paintings are done
      Task.WaitAll(tasks.ToArray)

    End Sub

    ''' <summary>
    ''' Handles the case where a given mesh has hydraulic connectivity between adjacent cells
    ''' </summary>
    ''' <param name="slopedArea"></param>
    ''' <param name="cellInputValues"></param>
    ''' <param name="cellWaterSurfaces"></param>
    ''' <param name="output"></param>
    ''' <param name="clipPixelDepths"></param>
    ''' <remarks></remarks>
    Private Sub ComputeFromCellValues_SimpleHydraulicConnectivity(
                   slopedArea As SlopingMeshMap,
                   cellInputValues As Single(),
                   cellWaterSurfaces As Single(),
                   output As Single(),
                   Optional clipPixelDepths As Single() = Nothing)

      'Don't bother computing stuff if the slope area has no cells
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Convert cellCenter values to facepointValues, then paint with facepoint values
      Dim fpValues As Single()() = Nothing
      ' fpValues here is jagged, with one array per facepoint. The cell water surfaces are passed
      ' on as the WSE clip, so dry cells are not painted.
      SlopingFactors.ComputeFacepointValues_SimpleHydraulicConnectivity(_d2FlowArea, slopedArea, cellWaterSurfaces, cellInputValues, fpValues)
      ComputeFromFacepointValues(slopedArea, fpValues, output, clipPixelDepths, cellWaterSurfaces)

    End Sub

    ''' <summary>
    ''' Handles the case where there is no hydraulic connectivity between adjacent cells
    ''' </summary>
    ''' <param name="slopedArea"></param>
    ''' <param name="cellInputValues"></param>
    ''' <param name="output"></param>
    ''' <param name="clipIfLTEZero"></param>
    ''' <remarks></remarks>
    Private Sub ComputeFromCellValues_NoHydraulicConnectivity(
                   slopedArea As SlopingMeshMap,
                   cellInputValues As Single(),
                   output As Single(),
                   Optional clipIfLTEZero As Single() = Nothing)

      'Don't bother computing stuff if the slope area has no cells
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Convert cellCenter values to facepointValues, then paint with facepoint values
      Dim fpValues As Single() = Nothing
      ' This path has no WSE clip. Only the pixel-depth clip, if any, limits painting.
      SlopingFactors.ComputeFacepointValues_NoHydraulicConnectivity(_d2FlowArea, slopedArea, cellInputValues, fpValues)
      ComputeFromFacepointValues(slopedArea, fpValues, output, clipIfLTEZero, Nothing)

    End Sub

    ''' <summary>
    ''' Paints from input values provided for each cell
    ''' </summary>
    ''' <param name="flatArea"></param>
    ''' <param name="cellInputValues"></param>
    ''' <param name="output"></param>
    ''' <remarks></remarks>
    Protected Sub ComputeCellValuesFlat(
                    flatArea As FlatMeshMap,
                    cellInputValues As Single(),
                    output As Single(),
                    Optional clipPixelDepth As Single() = Nothing,
                    Optional clipCellWSEL As Single() = Nothing)

      'Don't do anything if flat area is null
      If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = flatArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      Parallel.ForEach(flatArea.Cells, Sub(flatCell)

                                         'See if we have a limiting WSEL (used when clipping based on WSE instead of pixel depth)
                                         If Not clipCellWSEL Is Nothing Then
                                           Dim cell = m.Cell(flatCell.Index)
                                           Dim cellWSEL = clipCellWSEL(flatCell.Index)

                                           'Don't paint as it is less than the cell minimum elevation
                                           If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                         End If

                                         ' Flat cells are painted with one value, the cell's own
                                         ' input value.
                                         SimplePaint(flatCell, cellInputValues(flatCell.Index), output, clipPixelDepth)

                                       End Sub)

    End Sub

    Protected Sub ComputeCellValuesFlat(
                    flatArea As FlatMeshMap,
                    cellInputValues As Vector2D(),
                    output As Vector2D(),
                    Optional clipPixelDepth As Single() = Nothing,
                    Optional clipCellWSEL As Single() = Nothing)

      'Don't do anything if flat area is null
      If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = flatArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      Parallel.ForEach(flatArea.Cells, Sub(flatCell)

                                         If Not clipCellWSEL Is Nothing Then

                                           Dim cell = m.Cell(flatCell.Index)
                                           Dim cellWSEL = clipCellWSEL(flatCell.Index)

                                           'Don't paint as it is less than the cell minimum elevation
                                           If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                         End If

                                         SimplePaint(flatCell, cellInputValues(flatCell.Index), output, clipPixelDepth)

                                       End Sub)

    End Sub

    'Paints the cell values directly onto the sloping cells
    Protected Sub ComputeCellValuesFlat(
                    slopedArea As SlopingMeshMap,
                    cellInputValues As Single(),
                    output As Single(),
                    Optional clipPixelDepth As Single() = Nothing,
                    Optional clipCellWSEL As Single() = Nothing)

      'Don't do anything if sloped area is null
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = slopedArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      Parallel.ForEach(slopedArea.Cells, Sub(flatCell)

                                           If Not clipCellWSEL Is Nothing Then
                                             Dim cell = m.Cell(flatCell.Index)
                                             Dim cellWSEL = clipCellWSEL(flatCell.Index)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                           End If

                                           SimplePaint(flatCell, cellInputValues(flatCell.Index), output, clipPixelDepth)

                                         End Sub)

    End Sub

    'Computes from cell's sub values
    Protected Sub ComputeFromSubCellValues(
                    mps As RASGeometryMapPoints,
                    terrain As Single(),
                    meshInitialCellElevs As Single()()(),
                    meshCellElevs As Single()()(),
                    output As Single(),
                    outputAsChange As Boolean)

      'Do the conversion by comparing the points to the subcell values to the terrain, then interpolate to get the output value
      For Each meshMapPair In mps.JoinedMappedMeshes
        Dim meshIdx = meshMapPair.Key
        Dim cellElevs = meshCellElevs(meshIdx)
        Dim cellInitialElevs = meshInitialCellElevs(meshIdx)

        'Sub-Painter for sloped area
        Dim PaintSlopingCell = Sub(cell As SlopingCellMap)
                                 Dim cellIdx = cell.Index
                                 ' Cells beyond the read elevation arrays are skipped, so their
                                 ' pixels keep their prior output value.
                                 If cellIdx <= cellElevs.Length - 1 Then
                                   Dim myCellInitialElevs = cellInitialElevs(cellIdx)
                                   Dim myCellElevs = cellElevs(cellIdx)
                                   For Each pt In cell.MapPoints
                                     Dim ptTerr = terrain(pt.Index)
                                     Dim assigned As Boolean = False
                                     'We must find out where in the subcells the value lies
                                     For sIdx = 0 To myCellElevs.Count - 2
                                       ' Subcell intervals are half-open, [init(s), init(s+1)).
                                       ' myCellInitialElevs is read at s + 1 while the loop is
                                       ' bounded by myCellElevs, so the initial elevations must be
                                       ' at least as long as the elevations.
                                       If ptTerr >= myCellInitialElevs(sIdx) AndAlso ptTerr < myCellInitialElevs(sIdx + 1) Then
                                         Dim add = 0.0F
                                         ' With outputAsChange, the stored subcell value is
                                         ' treated as a change and the terrain is added. For
                                         ' example, a stored value of 0.4 over terrain at 101.2
                                         ' paints 101.6.
                                         If outputAsChange Then add = ptTerr
                                         output(pt.Index) = myCellElevs(sIdx) + add
                                         assigned = True
                                         Exit For
                                       End If
                                     Next
                                     'If it wasn't assigned, then we will drape at 0 ft depth across the cell.
                                     If Not assigned AndAlso myCellElevs.Length > 0 Then
                                       Dim add = 0.0F
                                       If outputAsChange Then add = ptTerr
                                       If ptTerr > myCellInitialElevs.Last Then
                                         output(pt.Index) = myCellElevs(myCellInitialElevs.Length - 1) + add
                                       Else
                                         output(pt.Index) = myCellElevs(0) + add
                                       End If
                                     End If
                                   Next
                                 End If
                               End Sub

        'Sub-Painter for flat area
        Dim PaintFlatCell = Sub(cell As FlatCellMap)
                              Dim cellIdx = cell.Index
                              If cellIdx <= cellElevs.Length - 1 Then
                                Dim myCellInitialElevs = cellInitialElevs(cellIdx)
                                Dim myCellElevs = cellElevs(cellIdx)
                                For Each pt In cell.MapPoints
                                  ' Flat cell map points are plain pixel indexes, so terrain and
                                  ' output are indexed directly. The sloping painter reads
                                  ' pt.Index instead.
                                  Dim ptTerr = terrain(pt)
                                  Dim assigned As Boolean = False
                                  'We must find out where in the subcells the value lies
                                  For sIdx = 0 To myCellElevs.Count - 2
                                    ' The same half-open interval search as the sloping painter,
                                    ' with the same rule that the initial elevations must be at
                                    ' least as long as the elevations.
                                    If ptTerr >= myCellInitialElevs(sIdx) AndAlso ptTerr < myCellInitialElevs(sIdx + 1) Then
                                      Dim add = 0.0F
                                      If outputAsChange Then add = ptTerr
                                      output(pt) = myCellElevs(sIdx) + add
                                      assigned = True
                                      Exit For
                                    End If
                                  Next
                                  'If it wasn't assigned, then we will drape at 0 ft depth across the cell.
                                  If Not assigned AndAlso myCellElevs.Length > 0 Then
                                    Dim add = 0.0F
                                    If outputAsChange Then add = ptTerr
                                    ' Terrain exactly at the last initial elevation falls through
                                    ' to the first value, just as terrain below the first does.
                                    If ptTerr > myCellInitialElevs.Last Then
                                      output(pt) = myCellElevs(myCellInitialElevs.Length - 1) + add
                                    Else
                                      output(pt) = myCellElevs(0) + add
                                    End If
                                  End If
                                Next
                              End If
                            End Sub

        'Call the sub painters on the mesh
        Parallel.ForEach(meshMapPair.Value.Item1.Cells, PaintFlatCell)
        Parallel.ForEach(meshMapPair.Value.Item2.Cells, PaintSlopingCell)

      Next

    End Sub

    'Computes from cell's sub-face values
    Protected Sub ComputeFromSubFaceValues(
                    mps As RASGeometryMapPoints,
                    terrain As Single(),
                    meshInitialFaceElevs As Single()()(),
                    meshFaceElevs As Single()()(),
                    output As Single(),
                    outputAsChange As Boolean)

      'Empty for now... not sure if we really need to do 1D to 2D via the subfaces.

    End Sub

    'Computes painting values using flat painting method from cell or facepoint values
    Protected Sub ComputeFromFacepointValues(
                    slopedArea As SlopingMeshMap,
                    fpValues As Single(),
                    output As Single(),
                    Optional clipPixelDepth As Single() = Nothing,
                    Optional clipCellWSEL As Single() = Nothing)

      'Don't bother computing stuff if the slope area has no cells
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = slopedArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      ' Each cell's local facepoint values are gathered in face order to match its FPPrevWeights.
      Parallel.ForEach(slopedArea.Cells, Sub(mapCell)

                                           If Not clipCellWSEL Is Nothing Then
                                             Dim cell = m.Cell(mapCell.Index)
                                             Dim cellWSEL = clipCellWSEL(mapCell.Index)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                           End If

                                           'Get the facepoint values local to the cell
                                           Dim fpValuesLocal() = m.GetFPLocalValues(mapCell.Index, fpValues)

                                           'Do the painting.
                                           FacepointWeightedPaint(mapCell, fpValuesLocal, output, clipPixelDepth)

                                         End Sub)

    End Sub

    'Computes painting values using flat painting method from cell velocity values
    Protected Sub ComputeFromFacepointValues(
                    slopedArea As SlopingMeshMap,
                    fpValues As Vector2D(),
                    output As Vector2D(),
                    Optional clipPixelDepth As Single() = Nothing,
                    Optional clipCellWSEL As Single() = Nothing)

      'Don't bother computing stuff if the slope area has no cells
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = slopedArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      Parallel.ForEach(slopedArea.Cells, Sub(mapCell)

                                           If Not clipCellWSEL Is Nothing Then
                                             Dim cell = m.Cell(mapCell.Index)
                                             Dim cellWSEL = clipCellWSEL(mapCell.Index)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                           End If

                                           'Get the facepoint values local to the cell
                                           Dim fpValuesLocal() = m.GetFPLocalValues(mapCell.Index, fpValues)

                                           'Do the painting.
                                           FacepointWeightedPaint(mapCell, fpValuesLocal, output, clipPixelDepth)

                                         End Sub)

    End Sub

    'Computes painting values using flat painting method from cell velocity values
    'Currently used for velocity rendering, where you can specify cellFacepointValuesLocal to be null, but want to still be able to provide the cell
    '    facepoint values local.
    Protected Sub ComputeFromFacepointValues(
                    slopedArea As SlopingMeshMap,
                    fpValuesPerCell As Single()(),
                    output As Single(),
                    Optional clipPixelDepth As Single() = Nothing,
                    Optional clipCellWSEL As Single() = Nothing)

      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = slopedArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      Parallel.ForEach(slopedArea.Cells, Sub(mapCell)

                                           If Not clipCellWSEL Is Nothing Then

                                             Dim cell = m.Cell(mapCell.Index)
                                             Dim cellWSEL = clipCellWSEL(mapCell.Index)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                           End If

                                           'Get the facepoint values local to the cell
                                           Dim fpValuesLocal() = m.GetFPLocalValues(mapCell.Index, fpValuesPerCell)

                                           'Do the painting.
                                           FacepointWeightedPaint(mapCell, fpValuesLocal, output, clipPixelDepth)

                                         End Sub)

    End Sub

    'Computes painting values using flat painting method in a water surface special mode
    Protected Sub ComputeFromFacepointValues_SpecialWaterSurfaceMode(slopedArea As SlopingMeshMap,
                                                                     clipCellWSEL As Single(),
                                                                     faceValues As FaceValues(),
                                                                     fpValuesPerCell As Single()(),
                                                                     output As Single())

      'Don't bother computing stuff if the slope area has no cells
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = slopedArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      Parallel.ForEach(slopedArea.Cells, Sub(mapCell)

                                           'This method seeks to extend based on the friend cell
                                           '  Notice that at times the facepoint values exceed input values that make up the cell avg
                                           '  We tried clipping, but found that it did not solve the issue.

                                           If Not clipCellWSEL Is Nothing Then
                                             Dim cell = m.Cell(mapCell.Index)
                                             Dim cellWSEL = clipCellWSEL(mapCell.Index)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                             'See if the cell is only connected through shallow faces
                                             Dim allShallow As Boolean = True
                                             For cfIdx = 0 To cell.Faces.Count - 1
                                               Dim fIdx = cell.Faces(cfIdx)
                                               Dim fv = faceValues(fIdx)
                                               ' Only a connected, non-DownhillShallow face clears
                                               ' allShallow. A cell with no such face is painted
                                               ' level at its WSE in ReduceToHorizontal mode.
                                               If fv.IsHydraulicallyConnected And Not fv.HydraulicConnection = HydraulicConnection.DownhillShallow Then
                                                 allShallow = False
                                               End If
                                             Next

                                             'Paint the cell horizontally at its water surface
                                             If SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.ReduceToHorizontal Then
                                               If allShallow Then
                                                 For Each pt In mapCell.MapPoints
                                                   output(pt.Index) = cellWSEL
                                                 Next
                                                 Exit Sub
                                               End If
                                             End If
                                           End If

                                           'Get the facepoint values local to the cell
                                           Dim fpValuesLocal() = m.GetFPLocalValues(mapCell.Index, fpValuesPerCell)

                                           'Do some adjustments where we extrapolate down tot he bottom of the cell
                                           If Not clipCellWSEL Is Nothing AndAlso SharedData.FacepointAdjustmentMode = SharedData.FacepointAdjustmentMethod.DragAverage Then
                                             DownwardAdjustFPValues(clipCellWSEL(mapCell.Index), fpValuesLocal)
                                           End If

                                           'Do the painting.
                                           FacepointWeightedPaint(mapCell, fpValuesLocal, output, Nothing)

                                         End Sub)

    End Sub

    'Computes painting values using flat painting method from cell or facepoint values when each cell's facepoint values
    '   were computed in parallel.  This sort of flip pixel and cell ordering on the parallel for loops.
    Protected Sub ComputeFromFacepointValuesPixelParallelCellLocal(
                    slopedArea As SlopingMeshMap,
                    cellFPLocalValues As Single()(),
                    output As Single(),
                    Optional clipPixelDepth As Single() = Nothing,
                    Optional clipCellWSEL As Single() = Nothing)

      'Don't bother computing stuff if the slope area has no cells
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = slopedArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      Parallel.ForEach(slopedArea.Cells, Sub(mapCell)

                                           If Not clipCellWSEL Is Nothing Then
                                             Dim cell = m.Cell(mapCell.Index)
                                             Dim cellWSEL = clipCellWSEL(mapCell.Index)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                           End If

                                           'Do the painting.
                                           Dim fpValuesLocal() = cellFPLocalValues(mapCell.Index)
                                           ' Pixels are parallelised inside each cell as well.
                                           ' Each cell's local values were built beforehand.
                                           FacepointWeightedPaintParallel(mapCell, fpValuesLocal, output, clipPixelDepth)

                                         End Sub)

    End Sub

#End Region

#Region " Functions to Convert Face Values to Facepoint and Cell Values "

    'Averages face scalar values to facepoint values in a sloped area grid
    'This is the N8 version (consider faces around each point) as opposed to the Z4 version (consider 4 nearest faces)
    Protected Function AverageFaceScalarsToFacepointValuesSA(
                         mesh As MeshFV2D,
                         faceScalarValues As Single(),
                         Optional fpList As List(Of Integer) = Nothing) As Single()

      'Build the parent array
      Dim fpValues(mesh.FacePointCount - 1) As Single
      ' Facepoints left out of fpList keep -9999. FacepointWeightedPaint treats -9999 as no data
      ' and drops those terms.
      ArraySetAllVB(fpValues, -9999.0F)

      'Determine which fps to iterate
      If fpList.IsNullOrEmpty Then

        'Iterate over every facepoint
        Utility.Parallel.SmartFor(mesh.FacePointCount, Sub(start, finish)

                                                         For fpIdx = start To finish

                                                           'Average the face values around the facepoint
                                                           Dim fp As FacePoint = mesh.FacePoints(fpIdx)
                                                           Dim val As Single = 0.0F
                                                           For fIdx = 0 To fp.Faces.Count - 1
                                                             Dim f As Integer = fp.Faces(fIdx)
                                                             val += faceScalarValues(f)

                                                           Next
                                                           ' A facepoint with no faces gives 0/0, which is NaN
                                                           ' in Single arithmetic.
                                                           fpValues(fpIdx) = val / fp.Faces.Count

                                                         Next

                                                       End Sub, 4000)

      Else

        'Only iterate some facepoints
        Utility.Parallel.SmartFor(fpList.Count, Sub(start, finish)

                                                  For i = start To finish

                                                    'Average the face values around the facepoint
                                                    Dim fpIdx As Integer = fpList(i)
                                                    Dim fp As FacePoint = mesh.FacePoints(fpIdx)
                                                    Dim val As Single = 0.0F
                                                    For fIdx = 0 To fp.Faces.Count - 1
                                                      Dim f As Integer = fp.Faces(fIdx)
                                                      val += faceScalarValues(f)

                                                    Next
                                                    ' Duplicate indexes in fpList recompute the same
                                                    ' facepoint to the same value, so repeats are
                                                    ' harmless.
                                                    fpValues(fpIdx) = val / fp.Faces.Count

                                                  Next

                                                End Sub, 4000)

      End If

      Return fpValues

    End Function

    'Averages face vector values to facepoint values in a sloped area grid
    'This is the N8 version (consider faces around each point) as opposed to the Z4 version (consider 4 nearest faces)
    Protected Function AverageFaceVectorsToFacepointValuesSA(
                         mesh As MeshFV2D,
                         faceVectors As Vector2D(),
                         Optional fpList As List(Of Integer) = Nothing) As Vector2D()

      'Build the parent array
      Dim fpValues(mesh.FacePointCount - 1) As Vector2D

      'Determine which fps to iterate
      If fpList.IsNullOrEmpty Then

        'Iterate over every facepoint
        Utility.Parallel.SmartFor(mesh.FacePointCount, Sub(start, finish)

                                                         For fpIdx = start To finish

                                                           'Average the face vectors around the facepoint
                                                           Dim fp As FacePoint = mesh.FacePoints(fpIdx)
                                                           Dim fpCount = fp.Faces.Count
                                                           Dim valX As Single = 0.0F
                                                           Dim valY As Single = 0.0F
                                                           For fIdx = 0 To fpCount - 1
                                                             Dim f As Integer = fp.Faces(fIdx)
                                                             valX += faceVectors(f).X
                                                             valY += faceVectors(f).Y

                                                           Next
                                                           ' Each component is averaged separately, so this is
                                                           ' the mean vector, not the mean of magnitudes.
                                                           fpValues(fpIdx) = New Vector2D(valX / fpCount, valY / fpCount)

                                                         Next

                                                       End Sub, 4000)

      Else

        'Only iterate some facepoints
        Utility.Parallel.SmartFor(fpList.Count, Sub(start, finish)

                                                  For i = start To finish

                                                    'Average the face vectors around the facepoint
                                                    Dim fpIdx As Integer = fpList(i)
                                                    Dim fp As FacePoint = mesh.FacePoints(fpIdx)
                                                    Dim fpCount = fp.Faces.Count
                                                    Dim valX As Single = 0.0F
                                                    Dim valY As Single = 0.0F
                                                    For fIdx = 0 To fpCount - 1
                                                      Dim f As Integer = fp.Faces(fIdx)
                                                      valX += faceVectors(f).X
                                                      valY += faceVectors(f).Y

                                                    Next
                                                    fpValues(fpIdx) = New Vector2D(valX / fpCount, valY / fpCount)

                                                  Next

                                                End Sub, 4000)

      End If

      Return fpValues

    End Function

    'Averages face scalar values of the four nearest faces to facepoint values in a point cell grid
    '   Right now, the plan is to call it once per interpolation surface on each point in that grid
    '   If I hold it in cache, then the call per interpolation surface should solve quick
    Protected Function AverageFaceScalarsToFacepointValuesPZ(
                         meshIdx As Integer,
                         faceScalarValues As Single(),
                         Optional slopedArea As SlopingMeshMap = Nothing) As Single()

      'Build the parent array
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      Dim fpValues(m.FacePointCount - 1) As Single
      ' Facepoints not in UniqueFacePoints keep -9999, which the weighted painter skips as no
      ' data.
      ArraySetAllVB(fpValues, -9999.0F)
      Dim geom As Func(Of Integer, Point2Double) = _d2FlowArea.GetFaceLocationFunc(meshIdx)

      'Determine which fps to iterate
      If slopedArea Is Nothing OrElse slopedArea.UniqueFacePoints.IsNullOrEmpty Then

        'Iterate over every facepoint
        Utility.Parallel.SmartFor(m.FacePointCount, Sub(start, finish)

                                                      For fpIdx = start To finish

                                                        'Conduct a multilinear regression to estimate the value at the face location
                                                        'Less sensitive to changes in face elevations (as we may have nodes that are subjected to sudden large changes in depths, but
                                                        '  conveying water at smaller depths).
                                                        'It also has the virtue of stopping the smearing effect caused by averaging values from faces into facepoints caused by
                                                        '  averaging too many values in different directions.

                                                        Dim fp As FacePoint = m.FacePoints(fpIdx)
                                                        Dim fpLoc = fp.Point
                                                        ' A plane is fitted through the surrounding face
                                                        ' locations and their values, then evaluated at the
                                                        ' facepoint itself.
                                                        Dim pr As New PlanarRegressionZ(fpLoc)
                                                        For Each f As Integer In fp.Faces
                                                          pr.Add(geom(f), faceScalarValues(f))
                                                        Next
                                                        Dim val As Single = CSng(pr.SolveZ)
                                                        fpValues(fpIdx) = val

                                                      Next

                                                    End Sub, 4000)

      Else

        'Only iterate some facepoints
        Utility.Parallel.SmartFor(slopedArea.UniqueFacePoints.Count, Sub(start, finish)

                                                                       For i = start To finish

                                                                         'Conduct a multilinear regression to estimate the value at the face location
                                                                         'Less sensitive to changes in face elevations (as we may have nodes that are subjected to sudden large changes in depths, but
                                                                         '  conveying water at smaller depths).
                                                                         'It also has the virtue of stopping the smearing effect caused by averaging values from faces into facepoints caused by
                                                                         '  averaging too many values in different directions.

                                                                         Dim fpIdx As Integer = slopedArea.UniqueFacePoints(i)
                                                                         Dim fp As FacePoint = m.FacePoints(fpIdx)
                                                                         Dim fpLoc = fp.Point
                                                                         Dim pr As New PlanarRegressionZ(fpLoc)
                                                                         For Each f As Integer In fp.Faces
                                                                           pr.Add(geom(f), faceScalarValues(f))
                                                                         Next
                                                                         Dim val As Single = CSng(pr.SolveZ)
                                                                         fpValues(fpIdx) = val

                                                                       Next

                                                                     End Sub, 4000)

      End If

      Return fpValues

    End Function

    'Averages face scalar values to cell values
    Protected Function AverageFaceScalarsToCellValues(
                        mesh As MeshFV2D,
                        faceScalarValues As Single(),
                        Optional uniqueCells As List(Of Integer) = Nothing) As Single()

      'Create the cell values
      Dim cellVals(mesh.NonVirtualCellCount - 1) As Single
      ' Cells not in uniqueCells keep -9999. Only this area's cells are painted afterwards.
      ArraySetAllVB(cellVals, -9999.0F)
      AverageFaceScalarsToCellValues(mesh, faceScalarValues, cellVals, uniqueCells)

      Return cellVals

    End Function

    'Averages face vector values to cell values
    Protected Function AverageFaceVectorsToCellValues(
                        mesh As MeshFV2D,
                        faceVectors As Vector2D(),
                        Optional uniqueCells As List(Of Integer) = Nothing) As Vector2D()

      'Create the cell values
      Dim cellVals(mesh.NonVirtualCellCount - 1) As Vector2D
      AverageFaceScalarsToCellValues(mesh, faceVectors, cellVals, uniqueCells)

      Return cellVals

    End Function

    'Averages face scalar values to cell values
    Protected Sub AverageFaceScalarsToCellValues(
                         mesh As MeshFV2D,
                         faceScalarValues As Single(),
                         outCellVals As Single(),
                         Optional uniqueCells As List(Of Integer) = Nothing)

      'Compute the cell values
      Dim ComputeCellValue =
        Sub(cIdx As Integer)

          Dim cell = mesh.Cell(cIdx)
          Dim cellFaceCount As Integer = cell.Faces.Count
          Dim value As Single = 0.0
          For fIdx = 0 To cellFaceCount - 1
            Dim fIdxInMesh As Integer = cell.Faces(fIdx)
            value += faceScalarValues(fIdxInMesh)
          Next
          ' A cell with no faces gives 0/0, which is NaN.
          outCellVals(cIdx) = value / cellFaceCount

        End Sub

      'Wrap the compute in unique cells
      ComputeCellValuesInternal(outCellVals.Count, uniqueCells, ComputeCellValue)

    End Sub

    'Averages face vector values to cell values
    Protected Sub AverageFaceScalarsToCellValues(
                         mesh As MeshFV2D,
                         faceVectors As Vector2D(),
                         outCellVals As Vector2D(),
                         Optional uniqueCells As List(Of Integer) = Nothing)

      'Compute the cell values
      Dim ComputeCellValue =
        Sub(cIdx As Integer)

          Dim cell = mesh.Cell(cIdx)
          Dim cellFaceCount As Integer = cell.Faces.Count
          Dim value As New Vector2D
          For fIdx = 0 To cellFaceCount - 1
            Dim fIdxInMesh As Integer = cell.Faces(fIdx)
            value += faceVectors(fIdxInMesh)
          Next
          outCellVals(cIdx) = value / CSng(cellFaceCount)

        End Sub

      'Wrap the compute in unique cells
      ComputeCellValuesInternal(outCellVals.Count, uniqueCells, ComputeCellValue)

    End Sub

    'Gets the maximum absolute value of the face boundaries
    Protected Function MaximumABSFaceScalarsToCellValues(
                        mesh As MeshFV2D,
                        faceScalarValues As Single(),
                        Optional uniqueCells As List(Of Integer) = Nothing) As Single()

      'Create the cell values
      Dim cellVals(mesh.NonVirtualCellCount - 1) As Single
      ArraySetAllVB(cellVals, -9999.0F)
      MaximumABSFaceScalarsToCellValues(mesh, faceScalarValues, cellVals, uniqueCells)

      Return cellVals

    End Function

    'Gets the maximum absolute value of the face boundaries
    Protected Sub MaximumABSFaceScalarsToCellValues(
                         mesh As MeshFV2D,
                         faceScalarValues As Single(),
                         outCellVals As Single(),
                         Optional uniqueCells As List(Of Integer) = Nothing)

      'Compute the cell values
      Dim ComputeCellValue =
        Sub(cIdx As Integer)

          Dim cell = mesh.Cell(cIdx)
          Dim cellFaceCount As Integer = cell.Faces.Count
          ' The search starts at zero, so the result is never negative, and a cell with no faces
          ' gets 0.
          Dim findValue As Single = 0.0
          For fIdx = 0 To cellFaceCount - 1
            Dim fIdxInMesh As Integer = cell.Faces(fIdx)
            Dim value = Math.Abs(faceScalarValues(fIdxInMesh))
            If findValue < value Then findValue = value
          Next
          outCellVals(cIdx) = findValue

        End Sub

      'Wrap the compute in unique cells
      ComputeCellValuesInternal(outCellVals.Count, uniqueCells, ComputeCellValue)

    End Sub

    Private Sub ComputeCellValuesInternal(
                  cellCount As Integer,
                  uniqueCells As List(Of Integer),
                  ComputeCellValue As Action(Of Integer))
      ' Unlike the facepoint helpers, only Nothing means all cells. An empty list computes no
      ' cells.
      If uniqueCells Is Nothing Then
        ComputeCellValuesInternal(cellCount, ComputeCellValue)
        Exit Sub
      End If
      ComputeCellValuesInternal(uniqueCells, ComputeCellValue)
    End Sub

    ''' <summary>
    ''' Each listed cell is written once per occurrence. Duplicates compute the same value again.
    ''' </summary>
    Private Sub ComputeCellValuesInternal(uniqueCells As List(Of Integer),
                                          ComputeCellValue As Action(Of Integer))

      Utility.Parallel.SmartFor(uniqueCells.Count, Sub(start, finish)

                                                     For i = start To finish

                                                       'Compute the value of the listed cell
                                                       Dim cIdx As Integer = uniqueCells(i)
                                                       ComputeCellValue(cIdx)

                                                     Next

                                                   End Sub, 4000)

    End Sub

    ''' <summary>
    ''' Cells run from 0 to cellCount, where cellCount is the length of the output array, the
    ''' non-virtual cell count.
    ''' </summary>
    Private Sub ComputeCellValuesInternal(cellCount As Integer,
                                          ComputeCellValue As Action(Of Integer))
      Utility.Parallel.SmartFor(cellCount, Sub(start, finish)

                                             For cIdx = start To finish

                                               'Compute the value of the cell
                                               ComputeCellValue(cIdx)

                                             Next

                                           End Sub, 4000)
    End Sub

#End Region

#Region " Functions to Render Face Scalar and Vector Values "

    'Paints the various surfaces of the map points based on the provided face scalar values. The face scalar values
    'may need to be velocity normal (which can be fed in here mind you), or could just be a straight up face scalar value
    'output needs to be pre-dimensioned for the count of the number of points.
    Protected Sub ComputeFromFaceScalarValues(
                   mps As RASGeometryMapPoints,
                   meshFaceScalarValues As Single()(),
                   meshCellWaterSurfaces As Single()(),
                   coverage As Coverage,
                   output As Single(),
                   clipPixelDepths As Single())

      'Used for dry rendering: Ensures that the value rendered in dry areas is the negative of the pixel depth,
      '    This is necessary to shore up rounding errors
      If coverage = Coverage.Unknown Then
        coverage = Coverage.Wet
      End If
      If coverage = Coverage.Dry Then
        Dim pDepths As Single() = New Single(clipPixelDepths.Count - 1) {}
        ' Same negation as in ComputeFromCellValues: wet pixels turn negative and are skipped, dry
        ' pixels turn positive and are painted. -9999 stays -9999, so no-data pixels are never
        ' painted.
        Utility.Parallel.SmartFor(clipPixelDepths.Count, Sub(start, fin)
                                                               For pIdx = start To fin
                                                                 Dim depth = clipPixelDepths(pIdx)
                                                                 If depth = -9999.0F Then
                                                                   pDepths(pIdx) = -9999.0F
                                                                 Else
                                                                   pDepths(pIdx) = -1.0F * depth
                                                                 End If
                                                               Next
                                                             End Sub, 4000)
        clipPixelDepths = pDepths
      End If

      'Go through the areas and compute the cell values
      For Each meshMapPair In mps.JoinedMappedMeshes
        Dim meshIdx = meshMapPair.Key
        Dim m = _d2FlowArea.Meshes(meshIdx)
        Dim flatArea = meshMapPair.Value.Item1
        Dim slopeArea = meshMapPair.Value.Item2

        Dim wsValues = meshCellWaterSurfaces(meshIdx)
        Dim faceValues = meshFaceScalarValues(meshIdx)

        ' The zero member of Coverage paints without clipping. Dry clips by the negated pixel
        ' depths. Wet also clips by cell WSE.
        If coverage = 0 Then
          ComputeFromFaceScalarValues(flatArea, faceValues, output, Nothing, Nothing)
          ComputeFromFaceScalarValues(slopeArea, faceValues, output, Nothing, Nothing)
        ElseIf coverage = Coverage.Dry Then
          ComputeFromFaceScalarValues(flatArea, faceValues, output, Nothing, clipPixelDepths)
          ComputeFromFaceScalarValues(slopeArea, faceValues, output, Nothing, clipPixelDepths)
        ElseIf coverage = Coverage.Wet Then
          ComputeFromFaceScalarValues(flatArea, faceValues, output, wsValues, clipPixelDepths)
          ComputeFromFaceScalarValues(slopeArea, faceValues, output, wsValues, clipPixelDepths)
        End If

      Next

    End Sub

    'Computes the flat painting values
    Protected Sub ComputeFromFaceNormalValues(
                        mps As RASGeometryMapPoints,
                        meshFaceVectors As Single()(),
                        meshCellWaterSurfaces As Single()(),
                        coverage As Coverage,
                        clipPixelDepths As Single(),
                        valueX As Single(),
                        valueY As Single(),
                        valueMagnitude As Single())

      'Used for dry rendering: Ensures that the value rendered in dry areas is the negative of the pixel depth,
      '    This is necessary to shore up rounding errors
      If coverage = Coverage.Dry Then
        Dim pDepths As Single() = New Single(clipPixelDepths.Count - 1) {}
        ' Same negation as in ComputeFromCellValues. For Dry coverage, clipPixelDepths must be
        ' non-null, because its Count is read here.
        Utility.Parallel.SmartFor(clipPixelDepths.Count, Sub(start, fin)
                                                               For pIdx = start To fin
                                                                 Dim depth = clipPixelDepths(pIdx)
                                                                 If depth = -9999.0F Then
                                                                   pDepths(pIdx) = -9999.0F
                                                                 Else
                                                                   pDepths(pIdx) = -1.0F * depth
                                                                 End If
                                                               Next
                                                             End Sub, 4000)
        clipPixelDepths = pDepths
      End If

      'Go through the areas
      For Each meshMapPair In mps.JoinedMappedMeshes
        Dim meshIdx = meshMapPair.Key
        Dim flatArea = meshMapPair.Value.Item1
        Dim slopeArea = meshMapPair.Value.Item2

        Dim wsValues = meshCellWaterSurfaces(meshIdx)
        Dim faceValues = meshFaceVectors(meshIdx)

        If coverage = 0 Then
          ComputeFromFacePerpValues(flatArea, faceValues, valueX, valueY, valueMagnitude, Nothing, Nothing)
          ' Sloping areas always get wsValues, even without clipping, because the face
          ' water-surface factors are built from them. Only Wet passes True, which skips dry
          ' cells.
          ComputeFromFacePerpValues(slopeArea, faceValues, valueX, valueY, valueMagnitude, wsValues, Nothing, False)
        ElseIf coverage = Coverage.Dry Then
          ComputeFromFacePerpValues(flatArea, faceValues, valueX, valueY, valueMagnitude, Nothing, clipPixelDepths)
          ComputeFromFacePerpValues(slopeArea, faceValues, valueX, valueY, valueMagnitude, wsValues, clipPixelDepths, False)
        ElseIf coverage = Coverage.Wet Then
          ComputeFromFacePerpValues(flatArea, faceValues, valueX, valueY, valueMagnitude, wsValues, clipPixelDepths)
          ComputeFromFacePerpValues(slopeArea, faceValues, valueX, valueY, valueMagnitude, wsValues, clipPixelDepths, True)
        End If

      Next

    End Sub

    'Renders along flat cell map points from cell or facepoint values
    Private Sub ComputeFromFaceScalarValues(
                  flatArea As FlatMeshMap,
                  faceScalarValues As Single(),
                  output As Single(),
                  cellWaterSurface As Single(),
                  clipPixelDepths As Single())

      'Don't do anything if flat area is null
      If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

      'Average the face scalar values to cell values here
      Dim meshIdx = flatArea.MeshIndex
      Dim mesh As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
      ' Only the cells of this flat area are averaged. Other cells keep -9999, and only this
      ' area's cells are painted.
      Dim cellVals() As Single = AverageFaceScalarsToCellValues(mesh, faceScalarValues, flatArea.UniqueCells)

      'Compute the painting values
      ComputeCellValuesFlat(flatArea, cellVals, output, clipPixelDepths, cellWaterSurface)

    End Sub

    'Renders along sloped cell map points from cell or facepoint values
    Private Sub ComputeFromFaceScalarValues(
                  slopedArea As SlopingMeshMap,
                  faceScalarValues As Single(),
                  output As Single(),
                  cellWaterSurface As Single(),
                  clipPixelDepths As Single())

      'Don't bother computing stuff if the slope area has no cells
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Average face values to facepoint values
      Dim mesh As MeshFV2D = _d2FlowArea.Meshes(slopedArea.MeshIndex)
      ' Only the facepoints used by this area are averaged. The rest stay -9999 and drop out of
      ' the weighted paint.
      Dim fpValues() As Single = AverageFaceScalarsToFacepointValuesSA(mesh, faceScalarValues, slopedArea.UniqueFacePoints)

      'Compute painting values from the facepoint values
      ComputeFromFacepointValues(slopedArea, fpValues, output, clipPixelDepths, cellWaterSurface)

    End Sub

    'Computes the flat painting values
    Protected Sub ComputeFromFacePerpValues(
                        flatArea As FlatMeshMap,
                        facePerpendicularValues As Single(),
                        outputX As Single(),
                        outputY As Single(),
                        outputMagnitude As Single(),
                        clipCellWSEL As Single(),
                        clipPixelDepth As Single())

      'Don't do anything if flat area is null
      If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

      'Paint it in parallel
      Dim meshIdx = flatArea.MeshIndex
      Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx)

      Parallel.ForEach(flatArea.Cells, Sub(flatCell)

                                         Dim cIdx = flatCell.Index
                                         Dim cell = m.Cell(cIdx)

                                         If Not clipCellWSEL Is Nothing Then
                                           Dim cellWSEL = clipCellWSEL(cIdx)

                                           'Don't paint as it is less than the cell minimum elevation
                                           If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                         End If

                                         'Compute the velocity vector
                                         Dim v = m.ComputeCellValue_FacePerpLeastSquares(cIdx, facePerpendicularValues)

                                         'Now paint it
                                         SimplePaint(flatCell, v, outputX, outputY, outputMagnitude, clipPixelDepth)

                                       End Sub)

    End Sub

    'Computes the sloped painting values
    Protected Sub ComputeFromFacePerpValues(
                        slopedArea As SlopingMeshMap,
                        facePerpendicularValues As Single(),
                        outputX As Single(),
                        outputY As Single(),
                        outputMagnitude As Single(),
                        cellWaterSurface As Single(),
                        clipPixelDepths As Single(),
                        clipWSE As Boolean)

      'Don't bother computing stuff if the slope area has no cells
      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      Dim meshIdx = slopedArea.MeshIndex
      Dim mesh As MeshFV2D = _d2FlowArea.Meshes(meshIdx)

      'Compute face wse values and facepoint velocities, then paint with the 8-way stencil
      Dim faceValues() As FaceValues = SlopingFactors.ComputeSlopingWSFaceFactors(_d2FlowArea, cellWaterSurface, slopedArea)
      ' Facepoint velocities come from least squares here and are passed on, so Render2D_8Stencil
      ' does not rebuild them from face true velocities.
      Dim fpVels() As FacePointVels = mesh.ComputeSlopingFacepointVelocities_LeastSquares(
                                                           facePerpendicularValues,
                                                           faceValues,
                                                           slopedArea)
      Render2D_8Stencil(slopedArea, facePerpendicularValues, outputX, outputY, outputMagnitude, cellWaterSurface, clipPixelDepths, Nothing, Nothing, fpVels, clipWSE)

    End Sub

    'Paints a mesh area sloped area based on values from the 8-way stencil method
    Protected Sub Render2D_8Stencil(
                  slopedArea As SlopingMeshMap,
                  facePerpendicularValues As Single(),
                  outputX As Single(),
                  outputY As Single(),
                  outputMagnitude As Single(),
                  cellWaterSurface As Single(),
                  clipPixelDepths As Single(),
                  Optional faceWSValues As FaceValues() = Nothing,
                  Optional faceTrueVels As Tuple(Of Vector2D, Vector2D)() = Nothing,
                  Optional fpVels As FacePointVels() = Nothing,
                  Optional skipDryCells As Boolean = True)

      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Prep mesh
      Dim meshIdx = slopedArea.MeshIndex
      Dim mesh As MeshFV2D = _d2FlowArea.Meshes(meshIdx)

      'Prep faceWS values
      If faceWSValues Is Nothing OrElse faceWSValues.Count <> mesh.FaceCount Then
        faceWSValues = SlopingFactors.ComputeSlopingWSFaceFactors(_d2FlowArea, cellWaterSurface, slopedArea)
      End If

      'Prep face true velocities
      If faceTrueVels Is Nothing OrElse faceTrueVels.Count <> mesh.FaceCount Then
        faceTrueVels = mesh.ComputeFaceTrueVelocities_CStencilAveraged(faceWSValues, facePerpendicularValues, slopedArea)
      End If

      'Prep facepoint velocties
      If fpVels Is Nothing OrElse fpVels.Count <> mesh.FacePointCount Then
        fpVels = mesh.ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels, faceWSValues, slopedArea)
      End If

      'Paint it in parallel
      Parallel.ForEach(slopedArea.Cells, Sub(mapCell)

                                           Dim cIdx = mapCell.Index
                                           Dim cell = mesh.Cell(cIdx)

                                           ' With skipDryCells False, dry cells are painted too.
                                           ' cellWaterSurface is still required because the face
                                           ' WS values are derived from it.
                                           If skipDryCells Then
                                             Dim cellWSEL = cellWaterSurface(cIdx)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                           End If

                                           'Get the local facepoint velocities
                                           Dim fLocalVelocities() = GetLocalFaceValues(mesh, cIdx, faceTrueVels)
                                           ' The local facepoint velocity at index i belongs to
                                           ' face i, so it lines up with the face velocities in
                                           ' the 8-node stencil.
                                           Dim fpLocalVelocties() = GetLocalFacepointValues(mesh, cIdx, fpVels)

                                           PaintCell_8Stencil(mapCell, fpLocalVelocties, fLocalVelocities, clipPixelDepths, outputX, outputY, outputMagnitude)

                                         End Sub)

    End Sub

    'Paints a mesh area sloped area based on facepoint WSE values and the 8-way stencil method
    Protected Sub Render2D_NodeDonatedWeights_WaterSurface(
                   slopedArea As SlopingMeshMap,
                   faceWSValues As FaceValues(),
                   facePointValues As Single()(),
                   cellWaterSurface As Single(),
                   output As Single())

      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Prep mesh
      Dim meshIdx = slopedArea.MeshIndex
      Dim mesh As MeshFV2D = _d2FlowArea.Meshes(meshIdx)

      'Paint it in parallel
      Try
        Parallel.ForEach(slopedArea.Cells, Sub(mapCell)

                                             Dim cIdx = mapCell.Index
                                             Dim cell = mesh.Cell(cIdx)
                                             Dim cellWSEL = cellWaterSurface(cIdx)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                             'Get the local face values and see if the cell is only connected through shallow faces
                                             Dim cellFaceCount = cell.Faces.Count
                                             Dim allShallow As Boolean = True
                                             Dim fLocalValues(cellFaceCount - 1) As Single
                                             For cfIdx = 0 To cellFaceCount - 1
                                               Dim fIdx = cell.Faces(cfIdx)
                                               Dim fv = faceWSValues(fIdx)
                                               ' A face stores one value for each side. The side
                                               ' used is the one matching this cell: ValueA when
                                               ' the cell is the face's cellA, otherwise ValueB.
                                               If cIdx = mesh.Faces(fIdx).cellA Then
                                                 fLocalValues(cfIdx) = fv.ValueA
                                               Else
                                                 fLocalValues(cfIdx) = fv.ValueB
                                               End If
                                               ' The non-short-circuit And evaluates both operands.
                                               ' A face counts against "all shallow" only if it is
                                               ' connected and not DownhillShallow. A cell with no
                                               ' connected faces therefore stays allShallow and is
                                               ' painted flat in ReduceToHorizontal mode.
                                               If fv.IsHydraulicallyConnected And Not fv.HydraulicConnection = HydraulicConnection.DownhillShallow Then
                                                 allShallow = False
                                               End If
                                             Next

                                             If SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.ReduceToHorizontal AndAlso allShallow Then

                                               'Paint the cell horizontally at its water surface
                                               For Each pt In mapCell.MapPoints
                                                 output(pt.Index) = cellWSEL
                                               Next

                                             Else

                                               'Get the local facepoint values
                                               Dim fpLocalValues(cellFaceCount - 1) As Single
                                               For cfIdx = 0 To cellFaceCount - 1
                                                 Dim fIdx = cell.Faces(cfIdx)
                                                 Dim fpIdx = mesh.Faces(fIdx).GetFPPrev(cIdx)
                                                 ' facePointValues is indexed by facepoint and then
                                                 ' by the position of this face in that facepoint's
                                                 ' own face list, so each facepoint can hold a
                                                 ' different value for each face around it.
                                                 fpLocalValues(cfIdx) = facePointValues(fpIdx)(mesh.FacePoints(fpIdx).Faces.IndexOf(fIdx))
                                               Next

                                               'Do some adjustments where we extrapolate down to the bottom of the cell
                                               If SharedData.FacepointAdjustmentMode = SharedData.FacepointAdjustmentMethod.DragAverage Then
                                                 DownwardAdjustFPValues(cellWSEL, fpLocalValues)
                                               End If

                                               PaintCell_8Stencil(mapCell, fpLocalValues, fLocalValues, output)

                                             End If

                                           End Sub)
      Catch ex As Exception
        Throw
      End Try


    End Sub

    'Paints a mesh area sloped area based on facepoint WSE values and the 8-way stencil method
    Protected Sub Render2D_NodeDonatedWeights_WaterSurface(
                   slopedArea As SlopingMeshMap,
                   faceWSValues As FaceValues(),
                   facePointValues As Single()(),
                   cellWaterSurface As Single(),
                   output As Single(),
                   Optional cellRebalanceWeights As Single()() = Nothing)

      If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

      'Prep mesh
      Dim meshIdx = slopedArea.MeshIndex
      Dim mesh As MeshFV2D = _d2FlowArea.Meshes(meshIdx)

      'Paint it in parallel
      Try
        Parallel.ForEach(slopedArea.Cells, Sub(mapCell)

                                             Dim cIdx = mapCell.Index
                                             Dim cell = mesh.Cell(cIdx)
                                             Dim cellWSEL = cellWaterSurface(cIdx)

                                             'Don't paint as it is less than the cell minimum elevation
                                             If cellWSEL <= cell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                             'Get the local face values and see if the cell is only connected through shallow faces
                                             Dim cellFaceCount = cell.Faces.Count
                                             Dim allShallow As Boolean = True
                                             Dim fLocalValues(cellFaceCount - 1) As Single
                                             For cfIdx = 0 To cellFaceCount - 1
                                               Dim fIdx = cell.Faces(cfIdx)
                                               Dim fv = faceWSValues(fIdx)
                                               ' ValueA is taken when this cell is the face's
                                               ' cellA, otherwise ValueB. This keeps each face
                                               ' value on this cell's side.
                                               If cIdx = mesh.Faces(fIdx).cellA Then
                                                 fLocalValues(cfIdx) = fv.ValueA
                                               Else
                                                 fLocalValues(cfIdx) = fv.ValueB
                                               End If
                                               ' Only a connected face that is not DownhillShallow
                                               ' clears allShallow. Disconnected faces leave it
                                               ' True.
                                               If fv.IsHydraulicallyConnected And Not fv.HydraulicConnection = HydraulicConnection.DownhillShallow Then
                                                 allShallow = False
                                               End If
                                             Next

                                             If SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.ReduceToHorizontal AndAlso allShallow Then

                                               'Paint the cell horizontally at its water surface
                                               For Each pt In mapCell.MapPoints
                                                 output(pt.Index) = cellWSEL
                                               Next

                                             Else

                                               'Get the local facepoint values
                                               Dim fpLocalValues(cellFaceCount - 1) As Single
                                               For cfIdx = 0 To cellFaceCount - 1
                                                 Dim fIdx = cell.Faces(cfIdx)
                                                 Dim fpIdx = mesh.Faces(fIdx).GetFPPrev(cIdx)
                                                 fpLocalValues(cfIdx) = facePointValues(fpIdx)(mesh.FacePoints(fpIdx).Faces.IndexOf(fIdx))
                                               Next

                                               'Do some adjustments where we extrapolate down to the bottom of the cell
                                               If SharedData.FacepointAdjustmentMode = SharedData.FacepointAdjustmentMethod.DragAverage Then
                                                 DownwardAdjustFPValues(cellWSEL, fpLocalValues)
                                               End If

                                               'Do the painting
                                               If cellRebalanceWeights Is Nothing Then
                                                 PaintCell_8Stencil(mapCell, fpLocalValues, fLocalValues, output)
                                               Else
                                                 ' cellRebalanceWeights is indexed by cell. Each
                                                 ' entry must cover the full 2 * faceCount stencil of
                                                 ' that cell.
                                                 PaintCell_8Stencil_RebalanceWeights(mapCell, fpLocalValues, fLocalValues, output, cellRebalanceWeights(cIdx))
                                               End If

                                             End If

                                           End Sub)
      Catch ex As Exception
        Throw
      End Try


    End Sub

#End Region

#Region " Pixel Painters "

    'Paints using weights solely, plus the extra ones.
    Private Shared Sub PaintCell_8Stencil_RebalanceWeights(
                           cell As SlopingCellMap,
                           fpLocalValues As Single(),
                           fLocalValues As Single(),
                           output As Single(),
                           extraWeights As Single())

      'Get the point count
      Dim fpCount = fLocalValues.Length

      'Iterate the points
      For Each pt As SlopingCellPoint In cell.MapPoints

        'Get the index of the current point
        Dim ptIdx = pt.Index

        'Modify weights to account for the loss in the neighboring faces
        Dim newWeights(pt.VelocityWeights.Length - 1) As Single
        ' Each stencil weight is scaled by the matching extra weight, and the sum is renormalised.
        ' For example, weights 0.5/0.5 with extra weights 1/0 leave only the first node, giving
        ' (0.5*v1)/0.5 = v1. extraWeights must be at least as long as VelocityWeights.
        Dim sumWeights As Double = 0.0
        For nIdx = 0 To newWeights.Length - 1
          Dim w1 = pt.VelocityWeights(nIdx)
          Dim w2 = extraWeights(nIdx)
          Dim w3 = w1 * w2
          sumWeights += w3
          newWeights(nIdx) = w3
        Next

        'Sum the weighted facepoint values
        Dim val As Single = 0.0
        For fIdx = 0 To fpCount - 1
          Dim fpVal As Single = fpLocalValues(fIdx)
          val += fpVal * newWeights(fIdx)
        Next

        'Add the weighted face values
        For fIdx = 0 To fpCount - 1
          Dim fVal As Single = fLocalValues(fIdx)
          val += fVal * newWeights(fpCount + fIdx)
        Next

        'Scale the input values based on the weights
        output(ptIdx) = CType(val / sumWeights, Single)

      Next

    End Sub

    'Paints using the 8 node weights
    'This is not called in parallel, so define clip values if necessary
    Private Shared Sub PaintCell_8Stencil(
                           cell As SlopingCellMap,
                           fpLocalValues As Single(),
                           fLocalValues As Single(),
                           output As Single())

      'Get the point count
      Dim fpCount = fLocalValues.Length

      'Iterate the points
      For Each pt As SlopingCellPoint In cell.MapPoints

        'Get the index of the current point
        Dim ptIdx = pt.Index

        'Sum the weighted facepoint values
        Dim val As Single = 0.0
        ' Facepoint value i is paired with weight i and face value i with weight fpCount + i. Both
        ' local arrays must therefore be ordered by the cell's face order.
        For fIdx = 0 To fpCount - 1
          Dim fpVal As Single = fpLocalValues(fIdx)
          val += fpVal * pt.VelocityWeights(fIdx)
        Next

        'Add the weighted face values
        For fIdx = 0 To fpCount - 1
          Dim fVal As Single = fLocalValues(fIdx)
          val += fVal * pt.VelocityWeights(fpCount + fIdx)
        Next

        'Assign the weighted value
        output(ptIdx) = val

      Next

    End Sub

    'Paints using the 8 node weights
    'This is not called in parallel, so define clip values if necessary
    Private Shared Sub PaintCell_8Stencil(
                           cell As SlopingCellMap,
                           fpLocalValues As Vector2D(),
                           fLocalValues As Vector2D(),
                           clipPixelDepths As Single(),
                           outputX As Single(),
                           outputY As Single(),
                           outputMagnitude As Single())

      'Get the point count
      Dim fpCount = fLocalValues.Length

      'Iterate the points
      For Each pt In cell.MapPoints
        Dim ptIdx = pt.Index

        'Don't paint if we are clipping and it is not satisfied
        If Not clipPixelDepths Is Nothing AndAlso clipPixelDepths(ptIdx) <= 0.0F Then Continue For

        'Sum the weighted facepoint velocities
        Dim velocityX As Single = 0.0
        Dim velocityY As Single = 0.0
        For fIdx = 0 To fpCount - 1
          Dim val As Vector2D = fpLocalValues(fIdx)
          velocityX += val.X * pt.VelocityWeights(fIdx)
          velocityY += val.Y * pt.VelocityWeights(fIdx)
        Next

        'Add the weighted face velocities
        For fIdx = 0 To fpCount - 1
          Dim val As Vector2D = fLocalValues(fIdx)
          velocityX += val.X * pt.VelocityWeights(fpCount + fIdx)
          velocityY += val.Y * pt.VelocityWeights(fpCount + fIdx)
        Next

        'Assign the weighted values
        outputX(ptIdx) = velocityX
        outputY(ptIdx) = velocityY
        ' Magnitude is taken from the summed components, not summed from per-node magnitudes.
        outputMagnitude(ptIdx) = CType(Math.Sqrt(velocityX * velocityX + velocityY * velocityY), Single)

      Next

    End Sub

    'Paints using the 4 node previous facepoint weights.
    Private Shared Sub PaintCell_4Stencil(
                           cell As SlopingCellMap,
                           fpLocalValues As Vector2D(),
                           clipPixelDepths As Single(),
                           outputX As Single(),
                           outputY As Single(),
                           outputMagnitude As Single())

      'Get the point count
      Dim fpCount = fpLocalValues.Length

      'Iterate the points
      For Each pt In cell.MapPoints
        Dim ptIdx = pt.Index

        'Don't paint if we are clipping and it is not satisfied
        If clipPixelDepths(ptIdx) <= 0.0F Then Continue For

        'Recompute the facepoint velocities again in case they are derived like they may be for shallow facepoints
        Dim fpVelocityX As Single = 0.0
        Dim fpVelocityY As Single = 0.0
        For fIdx = 0 To fpCount - 1
          Dim val As Vector2D = fpLocalValues(fIdx)
          ' Only the facepoint weights are used. Face values take no part in this 4-node stencil.
          fpVelocityX += val.X * pt.FPPrevWeights(fIdx)
          fpVelocityY += val.Y * pt.FPPrevWeights(fIdx)
        Next

        'Scale the input values based on the weights
        outputX(pt.Index) = fpVelocityX
        outputY(pt.Index) = fpVelocityY
        outputMagnitude(pt.Index) = CType(Math.Sqrt(fpVelocityX * fpVelocityX + fpVelocityY * fpVelocityY), Single)

      Next

    End Sub

    'It is possible to have local facepoint values outside of the WSE of the cell when we do "shallow" facepoints
    '  Adjust the facepoint values dragging them back to the bottom of the cell.
    Private Shared Sub DownwardAdjustFPValues(
                         cellWS As Single,
                         fpLocalValues As Single())

      Dim fpAvg As Single = 0.0F
      Dim countFP = fpLocalValues.Length
      For fIdx = 0 To countFP - 1
        fpAvg += fpLocalValues(fIdx)
      Next
      ' A cell with no local facepoints gives countFP = 0, and 0/0 in Single arithmetic yields
      ' NaN, which then spreads to every adjusted value.
      fpAvg /= countFP

      'Create the downward translation value
      'NOTE: This can cause true face velocities to exceed their "maxes".
      Dim adjustVal As Single = (cellWS - fpAvg) / countFP

      'Adjust the facepoint values
      For fIdx = 0 To countFP - 1
        ' The values are changed in place. The caller's local array comes back shifted, and that
        ' shifted array is what gets painted next.
        fpLocalValues(fIdx) += adjustVal
      Next

    End Sub

    'Get the facepoint values for the cell specified
    Private Shared Function GetLocalFacepointValues(mesh As MeshFV2D,
                                                    c As Integer,
                                                    fpVelocityRing As FacePointVels()) As Vector2D()
      'Create the return array
      Dim cell As Cell = mesh.Cell(c)
      Dim cellFaceCount = cell.Faces.Count
      Dim localFPVelocities(cellFaceCount - 1) As Vector2D

      'Assign the values, going in the order consistent with the faces
      For cfIdx = 0 To cellFaceCount - 1
        Dim fIdx = cell.Faces(cfIdx)
        ' The preceding facepoint of each face, walked around this cell, gives one facepoint per
        ' face in face order.
        Dim fpIdx = mesh.Faces(fIdx).GetFPPrev(c)                         'Get the corresponding preceding fp
        ' A facepoint stores one velocity for each face around it. The entry for this face is
        ' found by its position in the facepoint's face list.
        localFPVelocities(cfIdx) = fpVelocityRing(fpIdx).Velocity(mesh.FacePoints(fpIdx).Faces.IndexOf(fIdx))
      Next

      Return localFPVelocities

    End Function

    'Get the face values for the cell specified
    Private Shared Function GetLocalFaceValues(mesh As MeshFV2D,
                                               c As Integer,
                                               faceTrueVels As Tuple(Of Vector2D, Vector2D)()) As Vector2D()
      'Create the return array
      Dim cell As Cell = mesh.Cell(c)
      Dim cellFaceCount = cell.Faces.Count
      Dim localFaceVelocities(cellFaceCount - 1) As Vector2D

      'Assign the values, going in the order consistent with the faces
      For cfIdx = 0 To cellFaceCount - 1
        Dim fIdx = cell.Faces(cfIdx)
        ' A face stores a true velocity for each side. Item1 goes with cellA and Item2 with cellB.
        If c = mesh.Faces(fIdx).cellA Then
          localFaceVelocities(cfIdx) = faceTrueVels(fIdx).Item1
        Else
          localFaceVelocities(cfIdx) = faceTrueVels(fIdx).Item2
        End If
      Next

      Return localFaceVelocities

    End Function

    'Paints values on the sloped cell based on the supplied facepoint values
    Private Shared Sub FacepointWeightedPaint(
                         slopedCell As SlopingCellMap,
                         fpLocalValues As Single(),
                         output As Single(),
                         Optional clipPixelDepth As Single() = Nothing)

      'Apply the facepoint values for each point using the weights provided by the sloped cell
      For Each fpCell As SlopingCellPoint In slopedCell.MapPoints

        'Don't paint if we are clipping and it is not satisfied
        If Not clipPixelDepth Is Nothing Then
          If clipPixelDepth(fpCell.Index) <= 0.0F Then Continue For
        End If

        ' Weights of facepoints that carry -9999 are dropped, not redistributed, so the result is
        ' a partial weighted sum. For example, weights 0.5/0.3/0.2 with values 10/-9999/20 give 5
        ' + 4 = 9, not a renormalised 11.4.
        Dim val As Single = 0.0
        Dim count As Integer = 0
        For fpIdx = 0 To fpLocalValues.Count - 1
          Dim fpVal = fpLocalValues(fpIdx)
          If Not fpVal = -9999.0F Then
            count += 1
            val += fpCell.FPPrevWeights(fpIdx) * fpVal
          End If
        Next

        'Only let the point receive a value if we didn't kill the entire element through no data check.
        If count > 0 Then
          output(fpCell.Index) = val
        End If

      Next

    End Sub

    'Paints values on the sloped cell based on the supplied facepoint values
    Private Shared Sub FacepointWeightedPaint(
                         slopedCell As SlopingCellMap,
                         fpLocalValues As Vector2D(),
                         output As Vector2D(),
                         Optional clipPixelDepth As Single() = Nothing)

      'Apply the facepoint values for each point using the weights provided by the sloped cell
      For Each fpCell In slopedCell.MapPoints

        'Don't paint if we are clipping and is it is not satisfied
        If Not clipPixelDepth Is Nothing Then
          If clipPixelDepth(fpCell.Index) <= 0.0F Then Continue For
        End If

        Dim val As New Vector2D
        Dim count As Integer = 0
        For fpIdx = 0 To fpLocalValues.Count - 1
          Dim fpVal = fpLocalValues(fpIdx)
          If fpVal <> Vector2D.NoData Then
            count += 1
            val += fpCell.FPPrevWeights(fpIdx) * fpVal
          End If
        Next

        'Only let the point receive a value if we didn't kill the entire element through no data check.
        If count > 0 Then
          output(fpCell.Index) = val
        End If

      Next

    End Sub

    Private Shared Sub FacepointWeightedPaintParallel(
                         slopedCell As SlopingCellMap,
                         fpLocalValues As Single(),
                         output As Single(),
                         Optional clipPixelDepth As Single() = Nothing)

      ' This runs inside the per-cell Parallel.ForEach, so pixels are split again with a smaller
      ' chunk size of 256. Each pixel index is written by only one iteration.
      Utility.Parallel.SmartFor(slopedCell.MapPoints.Count, Sub(start, finish)

                                                              For pIdx = start To finish

                                                                'Apply the facepoint values for each point using the weights provided by the sloped cell
                                                                Dim fpCell = slopedCell.MapPoints(pIdx)

                                                                'Don't paint if we are clipping and it is not satisfied
                                                                If Not clipPixelDepth Is Nothing Then
                                                                  If clipPixelDepth(fpCell.Index) <= 0.0F Then Continue For
                                                                End If

                                                                ' Same partial weighted sum as the serial version:
                                                                ' weights of -9999 facepoints are not redistributed.
                                                                Dim val As Single = 0.0
                                                                Dim count As Integer = 0
                                                                For fpIdx = 0 To fpLocalValues.Count - 1
                                                                  Dim fpVal = fpLocalValues(fpIdx)
                                                                  If Not fpVal = -9999.0F Then
                                                                    count += 1
                                                                    val += fpCell.FPPrevWeights(fpIdx) * fpVal
                                                                  End If
                                                                Next

                                                                'Only let the point receive a value if we didn't kill the entire element through no data check.
                                                                If count > 0 Then
                                                                  output(fpCell.Index) = val
                                                                End If

                                                              Next

                                                            End Sub, 256)


    End Sub

    Private Shared Sub SimplePaint(Of T)(flatCell As FlatCellMap, value As T, output As T(), clipPixelDepth As Single())

      'Rendering directly on cells
      If clipPixelDepth Is Nothing Then
        ' Every pixel of a flat cell gets the same value. With a clip array, only pixels deeper
        ' than zero are written.
        For Each pt As Integer In flatCell.MapPoints
          output(pt) = value
        Next
      Else
        For Each pt As Integer In flatCell.MapPoints
          If clipPixelDepth(pt) > 0.0F Then
            output(pt) = value
          End If
        Next
      End If

    End Sub

    Private Shared Sub SimplePaint(slopedCell As SlopingCellMap, value As Single, output As Single(), clipPixelDepth As Single())

      'Rendering directly on cells
      If clipPixelDepth Is Nothing Then
        For Each pt As SlopingCellPoint In slopedCell.MapPoints
          output(pt.Index) = value
        Next
      Else
        For Each pt As SlopingCellPoint In slopedCell.MapPoints
          If clipPixelDepth(pt.Index) > 0.0F Then
            output(pt.Index) = value
          End If
        Next
      End If

    End Sub

    Private Shared Sub SimplePaint(flatCell As FlatCellMap, value As Vector2D, outputX As Single(), outputY As Single(), outputMagnitude As Single(), Optional clipPixelDepth As Single() = Nothing)

      'Rendering directly on cells
      For Each pt In flatCell.MapPoints
        ' Magnitude is computed from the same X and Y that are written, so the three outputs
        ' always agree for a pixel.
        If clipPixelDepth Is Nothing OrElse clipPixelDepth(pt) > 0.0F Then
          Dim X = value.X
          Dim Y = value.Y
          outputX(pt) = X
          outputY(pt) = Y
          outputMagnitude(pt) = CType(Math.Sqrt(X * X + Y * Y), Single)
        End If
      Next

    End Sub

#End Region

#Region " Loaders "

    ''' <summary>
    ''' The interpolation surface table must be loaded before any cross-section interpolation
    ''' lookups.
    ''' </summary>
    Private Sub LoadGeometryData()
      _geometry.XSInterpolationSurface.FeatureTable() 'Ensures the xs interp surface feature table is loaded
    End Sub

    Protected Function GetWaterSurfaceDatasetNames() As Names

      'Create the names
      Dim wsNames As New Names

      ' When neither unsteady nor steady is set, every name is left empty.
      If _result.UnsteadyHydraulics Then

        wsNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Water Surface"
        wsNames.Max1DRow = 0
        wsNames.MaxSA = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/Maximum Water Surface"
        wsNames.MaxSARow = 0
        wsNames.Max2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxWaterSurface.Name(_d2FlowAreaNames)
        wsNames.Max2DRow = 0

        wsNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Water Surface"
        wsNames.Min1DRow = 0
        wsNames.MinSA = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/Minimum Water Surface"
        wsNames.MinSARow = 0
        wsNames.Min2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinWaterSurface.Name(_d2FlowAreaNames)
        wsNames.Min2DRow = 0

        wsNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
        wsNames.ProfileSA = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface"
        wsNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(_d2FlowAreaNames)

      ElseIf _result.SteadyHydraulics Then

        wsNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
        wsNames.ProfileSA = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Storage Areas/Water Surface"
        wsNames.Profile2D = Nothing

      End If

      Return wsNames

    End Function

    Protected Sub GetVelocityDatasetNames(ByRef velNames As Names, ByRef flowNames As Names, ByRef wsNames As Names)

      'Create the names
      velNames = New Names
      flowNames = New Names
      wsNames = New Names

      If _result.UnsteadyHydraulics Then

        velNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Velocity Flow Distribution"
        velNames.Max1DRow = 0
        wsNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Water Surface"
        wsNames.Max1DRow = 0
        velNames.Max2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxFaceVelocity.Name(_d2FlowAreaNames)
        velNames.Max2DRow = 0
        wsNames.Max2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxWaterSurface.Name(_d2FlowAreaNames)
        wsNames.Max2DRow = 0

        velNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Velocity Flow Distribution"
        velNames.Min1DRow = 0
        wsNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Channel Velocity"
        ' Only this water surface name reads row 1. Every other Max/Min name reads row 0.
        wsNames.Min1DRow = 1
        velNames.Min2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinFaceVelocity.Name(_d2FlowAreaNames)
        velNames.Min2DRow = 0
        wsNames.Min2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinWaterSurface.Name(_d2FlowAreaNames)
        wsNames.Min2DRow = 0

        flowNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
        wsNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
        wsNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(_d2FlowAreaNames)
        velNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(_d2FlowAreaNames)

      ElseIf _result.SteadyHydraulics Then

        wsNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
        flowNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"

      End If

    End Sub

    Protected Sub GetVelocity1DDatasetNames(ByRef velChanNames As Names, ByRef velTotalNames As Names)

      'Create the names
      velChanNames = New Names
      velTotalNames = New Names

      ' Steady results leave both names empty.
      If _result.UnsteadyHydraulics Then

        velChanNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Velocity Channel"
        velTotalNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Velocity Total"

      End If

    End Sub

    Protected Sub GetFlowDatasetNames(ByRef flowNames As Names, ByRef wsNames As Names)

      'Create the names
      flowNames = New Names
      wsNames = New Names

      If _result.UnsteadyHydraulics Then

        flowNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Flow"
        flowNames.Max1DRow = 0

        wsNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Flow"
        ' The water surface name points at row 1 of the maximum flow dataset, while the flow
        ' itself reads row 0.
        wsNames.Max1DRow = 1

        flowNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Flow"
        flowNames.Min1DRow = 0

        wsNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Flow"
        ' As with the maximum, the water surface reads row 1 of the minimum flow dataset.
        wsNames.Min1DRow = 1

        flowNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
        wsNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"

      ElseIf _result.SteadyHydraulics Then

        flowNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"
        wsNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"

      End If

    End Sub

    Protected Sub GetLPSurfaceDatasetNames(ByRef wsNames As Names, ByRef lpUNames As Names, ByRef lpVNames As Names)

      'Create the names
      wsNames = New Names
      lpUNames = New Names
      lpVNames = New Names

      ' Only unsteady results provide the Laplacian face datasets. Otherwise all three names stay
      ' empty.
      If _result.UnsteadyHydraulics Then

        wsNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(_d2FlowAreaNames)
        lpUNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceLaplacianU(_d2FlowAreaNames)
        lpVNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceLaplacianV(_d2FlowAreaNames)

      End If

    End Sub

    'Gets the 1-ring facepoints around all faces of cells in the specified map points
    Protected Function Get1RingFPsAroundFaces(mesh As MeshFV2D, slopedArea As SlopingMeshMap) As List(Of Integer)

      'Make sure stuff is valid
      If slopedArea Is Nothing OrElse slopedArea.UniqueFaces.IsNullOrEmpty Then
        ' No faces returns Nothing, not an empty list. The facepoint averagers treat that as "all
        ' facepoints".
        Return Nothing
      End If

      'Collect all the face points in a "1 ring" around each face in the unique faces list
      Dim fps As New HashSet(Of Integer)
      ' The HashSet removes facepoints shared by neighbouring faces, so the order of the returned
      ' list is unspecified.
      For Each f In slopedArea.UniqueFaces
        Dim fc As Face = mesh.Faces(f)
        fps.Add(fc.fpA)
        fps.Add(fc.fpB)
      Next

      Return fps.ToList

    End Function

#End Region

#Region " Exporters "

    Protected Sub TimeSeriesInitialize(Of T As Structure)(mps As RASGeometryMapPoints,
                                                          initialValue As T,
                                                          ByRef array As T()())

      'Ensure the array is ready
      If array Is Nothing OrElse array.Count <> mps.InputCount Then
        ReDim array(mps.InputCount - 1)
      End If

      'Go through each mesh and ensure the output array for each mesh is init
      Dim profCount = _result.ProfileNames.Count
      For meshIdx = 0 To mps.InputCount - 1
        ArraySetAllVB(array(meshIdx), initialValue, profCount)
      Next

    End Sub

    Protected Function ReadMappedMeshProfile(
                         meshDatasets As List(Of String),
                         readRow As Integer,
                         rowCache As H5RowCache(Of Single),
                         Optional mps As RASGeometryMapPoints = Nothing) As Single()()

      'Ensures there are some mesh datasets
      If meshDatasets Is Nothing OrElse meshDatasets.Count = 0 Then
        Return Nothing
      End If

      'Define the arrays for the data
      Dim meshValues(meshDatasets.Count - 1)() As Single

      'Get the list of which meshes we will grab
      Dim meshList As List(Of Integer)
      If Not mps Is Nothing Then
        meshList = mps.AllMappedMeshIndexes.ToList
      Else
        ' Without map points, every flow area is read, so meshDatasets must have one entry per
        ' flow area in the same order.
        meshList = Enumerable.Range(0, _d2FlowAreaNames.Count).ToList
      End If

      'Read the data from cache
      For Each meshIdx In meshList
        meshValues(meshIdx) = rowCache.EnsureGetRow(meshDatasets(meshIdx), readRow)
      Next

      Return meshValues

    End Function

    Protected Function ReadMappedXSProfile(
                       mps As RASGeometryMapPoints,
                       dataset As String,
                       rowCache As H5RowCache(Of Single)) As Dictionary(Of Integer, Single())

      Dim xsData As New Dictionary(Of Integer, Single())

      'Grab the list of upstream cross sections
      For Each pt In mps.MappedXSISs
        Dim xs_isID = pt.ID
        Dim lXSID = _XSIS.GetUpstreamXSID(xs_isID)
        Dim rXSID = _XSIS.GetDownstreamXSID(xs_isID)
        ' The row index is the cross section ID. A section shared by neighbouring surfaces is read
        ' only once.
        If Not xsData.ContainsKey(lXSID) Then
          xsData(lXSID) = rowCache.EnsureGetRow(dataset, lXSID)
        End If
        If Not xsData.ContainsKey(rXSID) Then
          xsData(rXSID) = rowCache.EnsureGetRow(dataset, rXSID)
        End If
      Next

      Return xsData

    End Function

    Protected Function ReadMappedXSProfile(
                       dataset As String,
                       rowCache As H5RowCache(Of Single)) As Single()()

      Dim xsData(_XS.FeatureCount - 1)() As Single

      'Grab the row of every cross section
      For xsIdx = 0 To _XS.FeatureCount - 1
        ' Here the row index is the cross section's position, 0..FeatureCount - 1.
        xsData(xsIdx) = rowCache.EnsureGetRow(dataset, xsIdx)
      Next

      Return xsData

    End Function

    Protected Function ReadMappedXSProfileDimensions(
                       dataset As String) As List(Of Long)

      Dim xsDims As New List(Of Long)

      Using hdf As New H5Reader(_result.SourceFilename)
        For xsIdx = 0 To _XS.FeatureCount - 1
          ' The same dataset's first dimension is taken once for each cross section, so every
          ' entry in the list is equal.
          Dim dims = hdf.GetDatasetDimensions(dataset)
          xsDims.Add(dims(0))
        Next
      End Using

      Return xsDims

    End Function

    Protected Function ReadMappedXSTimeseries(
                       mps As RASGeometryMapPoints,
                       dataset As String,
                       colCache As H5ColumnCache(Of Single)) As Dictionary(Of Integer, Single())

      Dim xsData As New Dictionary(Of Integer, Single())

      'Grab the list of upstream cross sections
      For Each pt In mps.MappedXSISs
        Dim xs_isID = pt.ID
        Dim lXSID = _XSIS.GetUpstreamXSID(xs_isID)
        Dim rXSID = _XSIS.GetDownstreamXSID(xs_isID)
        ' The column index is the cross section ID. Each section is read at most once.
        If Not xsData.ContainsKey(lXSID) Then
          xsData(lXSID) = colCache.EnsureGetColumn(dataset, lXSID)
        End If
        If Not xsData.ContainsKey(rXSID) Then
          xsData(rXSID) = colCache.EnsureGetColumn(dataset, rXSID)
        End If
      Next

      Return xsData

    End Function

    Public Function ReadTimeSeries(Of T As Structure)(
                             dataset As String,
                             columns As IEnumerable(Of Integer),
                             Optional colCache As H5ColumnCache(Of T) = Nothing) As Dictionary(Of Integer, T())
      ' Without a supplied cache, a new one is opened on the post-process file for this call only,
      ' so nothing is reused between calls.
      If colCache Is Nothing Then colCache = New H5ColumnCache(Of T)(_postProcessFilename)
      Dim output As New Dictionary(Of Integer, T())
      For Each c As Integer In columns
        output(c) = colCache.EnsureGetColumn(dataset, c)
      Next
      Return output
    End Function

    Public Function ReadTimeSeries(Of T As Structure)(
                             dataset As String,
                             column As Integer,
                             Optional colCache As H5ColumnCache(Of T) = Nothing) As T()
      If colCache Is Nothing Then colCache = New H5ColumnCache(Of T)(_postProcessFilename)
      Return colCache.EnsureGetColumn(dataset, column)
    End Function


    Protected Function ReadMappedSATimeseries(
                             mps As RASGeometryMapPoints,
                             dataset As String,
                             colCache As H5ColumnCache(Of Single)) As Dictionary(Of Integer, Single())

      Dim saData As New Dictionary(Of Integer, Single())

      'Grab the columns of the mapped storage areas
      For Each pt In mps.MappedSAs
        ' The column index is the storage area ID. A repeated ID just reads the same column again.
        saData(pt.ID) = colCache.EnsureGetColumn(dataset, pt.ID)
      Next

      Return saData

    End Function

    Protected Function ReadMapped2DCellTimeseries(
                             mps As RASGeometryMapPoints,
                             meshDatasets As List(Of String),
                             colCache As H5ColumnCache(Of Single)) As Dictionary(Of Integer, Dictionary(Of Integer, Single()))

      Dim mesh2DData As New Dictionary(Of Integer, Dictionary(Of Integer, Single()))

      'Phase 1 is to read all the data into an array that holds for every mesh that has a cell being mapped.
      For Each meshIdx In mps.AllMappedMeshIndexes
        Dim meshHash As New Dictionary(Of Integer, Single())
        For Each pt In mps.AllMappedCells(meshIdx)
          ' Cells listed more than once simply overwrite their entry with the same column.
          meshHash(pt.Index) = colCache.EnsureGetColumn(meshDatasets(meshIdx), pt.Index)
        Next
        mesh2DData(meshIdx) = meshHash
      Next

      Return mesh2DData

    End Function

    'Use a ring 1 around the points
    Protected Function ReadMappedAndConnected2DCellTimeseries(
                         mps As RASGeometryMapPoints,
                         meshDatasets As List(Of String),
                         colCache As H5ColumnCache(Of Single)) As Dictionary(Of Integer, Dictionary(Of Integer, Single()))

      Dim mesh2DData As New Dictionary(Of Integer, Dictionary(Of Integer, Single()))

      'Phase 1 is to read all the data into an array that holds for every mesh that has a cell being mapped.
      For Each meshIdx In mps.AllMappedMeshIndexes
        Dim mesh As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
        Dim meshHash As New Dictionary(Of Integer, Single())

        'Read the associated cells
        For Each pt In mps.AllMappedCells(meshIdx)
          Dim cIdx = pt.Index
          If Not meshHash.ContainsKey(cIdx) Then
            meshHash(cIdx) = colCache.EnsureGetColumn(meshDatasets(meshIdx), cIdx)
          End If

          'Read the surrounding cells, too
          For Each fpIdx In mesh.CellFacePoints(cIdx)
            Dim fp As FacePoint = mesh.FacePoints(fpIdx)
            For Each fIdx In fp.Faces
              Dim f As Face = mesh.Faces(fIdx)
              Dim cIdx2 As Integer = -1
              ' A face's fpA pairs with cellA and its other end with cellB. -1 means there is no
              ' cell on that side.
              If f.fpA = fpIdx Then
                cIdx2 = f.cellA
              Else
                cIdx2 = f.cellB
              End If
              If cIdx2 <> -1 Then
                If Not meshHash.ContainsKey(cIdx2) Then
                  meshHash(cIdx2) = colCache.EnsureGetColumn(meshDatasets(meshIdx), cIdx2)
                End If
              End If
            Next
          Next

          ' The mesh dictionary is stored after each cell, and it is the same object each time, so
          ' the last store holds every cell read.
          mesh2DData(meshIdx) = meshHash

        Next

      Next

      Return mesh2DData

    End Function

    'Use the faces around the next facepoint of each face of the mapped cells
    Protected Function ReadMappedAndConnected2DFaceTimeseries(
                         mps As RASGeometryMapPoints,
                         meshDatasets As List(Of String),
                         colCache As H5ColumnCache(Of Single)) As Dictionary(Of Integer, Dictionary(Of Integer, Single()))

      Dim mesh2DData As New Dictionary(Of Integer, Dictionary(Of Integer, Single()))

      'Phase 1 is to read all the data into an array that holds for every mesh that has a cell being mapped.
      For Each meshIdx In mps.AllMappedMeshIndexes
        Dim mesh As MeshFV2D = _d2FlowArea.Meshes(meshIdx)
        Dim meshHash As New Dictionary(Of Integer, Single())

        'Read the associated faces
        For Each pt In mps.AllMappedCells(meshIdx)
          Dim faces = mesh.CellFaces(pt.Index)
          For f = 0 To faces.Length - 1
            Dim fIdx = faces(f)
            ' Only the faces around each face's next facepoint are read. Going around the cell,
            ' these cover every facepoint of the cell.
            Dim nextFpIdx = mesh.Faces(fIdx).GetFPNext(pt.Index)
            For Each fIdx2 In mesh.FacePoints(nextFpIdx).Faces
              If Not meshHash.ContainsKey(fIdx2) Then
                meshHash(fIdx2) = colCache.EnsureGetColumn(meshDatasets(meshIdx), fIdx2)
              End If
            Next
          Next
        Next
        mesh2DData(meshIdx) = meshHash

      Next

      Return mesh2DData

    End Function

    Protected Sub ReadMappedMeshProfileSubValues(
                  meshDatasets As List(Of String),
                  isSubcell As Boolean,
                  readRow As Integer,
                  rowCache As H5RowCache(Of Single),
                  ByRef meshInitialElevs As Single()()(),
                  ByRef meshElevs As Single()()(),
                  Optional mps As RASGeometryMapPoints = Nothing,
                  Optional infoDSetPerMesh As List(Of String) = Nothing,
                  Optional lengthAttributeDataset As String = Nothing)

      ' Exactly one of infoDSetPerMesh or lengthAttributeDataset must be given. Passing neither or
      ' both throws.
      If infoDSetPerMesh Is Nothing AndAlso lengthAttributeDataset Is Nothing Then
        Throw New ArgumentException("Must pass in an info dataset or a length attribute, but not both")
      End If
      If Not infoDSetPerMesh Is Nothing AndAlso Not lengthAttributeDataset Is Nothing Then
        Throw New ArgumentException("Info dataset and length attribute should be mutually exclusive")
      End If

      'Read the 1D terrain profile data
      Dim t = ReadMappedMeshProfile(meshDatasets, readRow, rowCache, mps)

      'Get the list of which meshes we will grab
      Dim meshList As List(Of Integer)
      If Not mps Is Nothing Then
        meshList = mps.AllMappedMeshIndexes.ToList
      Else
        meshList = Enumerable.Range(0, _d2FlowAreaNames.Count).ToList
      End If

      'Get the cell indexes of interest
      Dim cellIndexes(meshDatasets.Count - 1)() As Integer
      For Each meshIdx In meshList
        ' mps is read here without a null check, so this path needs map points even though the
        ' parameter is optional.
        Dim indexes = mps.AllMappedCells(meshIdx).ToList.Select(Function(mappedCell) mappedCell.Index).ToArray
        cellIndexes(meshIdx) = indexes
      Next

      'Expands data into subcell variables
      meshElevs = AuxillaryRenderer.ReadSubcellElevations(
        meshDatasets.Count,
        isSubcell,
        cellIndexes,
        _result,
        infoDSetPerMesh,
        lengthAttributeDataset,
        t,
        meshList,
        meshInitialElevs,
        False)

    End Sub

    Protected Function Read2DColumns(
                         columns As List(Of Integer),
                         dataset As String,
                         colCache As H5ColumnCache(Of Single)) As Dictionary(Of Integer, Single())

      Dim output As New Dictionary(Of Integer, Single())

      For Each c In columns
        ' Duplicate columns are read once.
        If Not output.ContainsKey(c) Then
          output(c) = colCache.EnsureGetColumn(dataset, c)
        End If
      Next

      Return output

    End Function

    Protected Sub Compute1DFromSubsections(
                    xsSubsectionValues As Dictionary(Of Integer, Single()),
                    mps As RASGeometryMapPoints,
                    clipDepths As Single(),
                    output As Single())

      ' Surfaces run in parallel and pixels within a surface run in parallel again. Each pixel is
      ' written once, by the surface that owns it.
      Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface)

                                          Dim ldatum = _XSIS.GetUpstreamXSID(interpSurface.ID)
                                          Dim rdatum = _XSIS.GetDownstreamXSID(interpSurface.ID)
                                          Dim lXSValues = xsSubsectionValues(ldatum)
                                          Dim rXSValues = xsSubsectionValues(rdatum)
                                          ' Each map point's M is converted into each section's
                                          ' own stationing before lookup, since the two sections
                                          ' are stationed independently.
                                          Dim lConverter = _XS.GetStationComputer(ldatum)
                                          Dim rConverter = _XS.GetStationComputer(rdatum)
                                          Utility.Parallel.SmartFor(interpSurface.MapPoints.Count, Sub(start, finish)
                                                                                                     For pIdx = start To finish
                                                                                                       Dim mp = interpSurface.MapPoints(pIdx)
                                                                                                       ' clipDepths must be non-null. Pixels with depth
                                                                                                       ' zero or below are left untouched.
                                                                                                       If clipDepths(mp.Index) <= 0.0F Then Continue For
                                                                                                       Dim lVal = Me._flowDistribution.AveragedMValue(ldatum, lConverter(mp.M), lXSValues)
                                                                                                       Dim rVal = Me._flowDistribution.AveragedMValue(rdatum, rConverter(mp.M), rXSValues)
                                                                                                       ' mp.Z is the weight of the upstream section, and 1
                                                                                                       ' - Z goes to the downstream one. For example, with
                                                                                                       ' Z = 0.25, lVal = 2 and rVal = 4, the result is 0.5
                                                                                                       ' + 3 = 3.5.
                                                                                                       output(mp.Index) = lVal * mp.Z + rVal * (1.0F - mp.Z)
                                                                                                     Next
                                                                                                   End Sub, 4000)

                                        End Sub)

    End Sub

#End Region

  End Class

End Namespace
