' Computes shear stress at map points for one results profile, from 1D cross sections and 2D mesh
' flow areas. The constructor resolves and validates dataset names, opens the post-process cache,
' reads face Manning values once per mesh and builds a depth renderer for clipping. Compute
' resolves the per-profile names first, then fills the output with -9999 and gets clip depths. For
' the Integer.MaxValue or Integer.MinValue profiles it maps stored shear from the post-process
' file. For any other profile it derives shear from flows, water surfaces, face velocities and
' hydraulic radius. The per-profile name and row fields are overwritten by each Compute call.
Imports RasMapperLib.Mesh
Imports Utility.Extensions

Namespace Render
Public Class ShearRenderer
    Inherits Renderer

    Const UsePostProcessShear As Boolean = True

    Private ReadOnly _shearNames As Names

    Private ReadOnly _velNames As Names
    Private ReadOnly _flowNames As Names
    Private ReadOnly _wsNames As Names
    ''' <summary>
    ''' Created only when the post-process file exists, otherwise left Nothing; it is the cache used
    ''' for shear and hydraulic radius reads.
    ''' </summary>
    Private ReadOnly _ppCache As H5Assist.Caching.VB.H5RowCache(Of Single)
    ''' <summary>
    ''' One face Manning array per mesh, indexed by mesh index, matching the mesh index keys used in
    ''' ComputeShearInternal2D.
    ''' </summary>
    Private ReadOnly _meshFaceManns As Single()()
    ''' <summary>
    ''' Supplies the per-pixel clip depths that every shear path receives.
    ''' </summary>
    Private ReadOnly _depthRenderer As DepthRenderer

    ''' <summary>
    ''' 1D dataset names and rows for the current profile, filled by LoadAllNames at the start of
    ''' Compute.
    ''' </summary>
    Private _ws1D As String
    Private _flow1D As String
    Private _shear1D As String
    Private _ws1DRow As Integer
    Private _flow1DRow As Integer
    Private _shear1DRow As Integer

    ''' <summary>
    ''' 2D dataset names (one per flow area) and rows for the current profile, also filled by
    ''' LoadAllNames.
    ''' </summary>
    Private _ws2D As List(Of String)
    Private _vel2D As List(Of String)
    Private _shear2D As List(Of String)
    Private _ws2DRow As Integer
    Private _vel2DRow As Integer
    Private _shear2DRow As Integer
    ''' <summary>
    ''' Builds a new renderer per call, so the constructor's work, including reading Manning values
    ''' for every mesh, is repeated each time.
    ''' </summary>
    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef shearStress As Single(), Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
        Dim renderer As New ShearRenderer(res, cache)
        renderer.Compute(profile, mps, terrain, shearStress)
    End Sub

    Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
        MyBase.New(res, cache, True, True)

        _postProcessor.EnsureHydraulicFacePropertiesPopup()
        _postProcessor.EnsureShearPopup()
        GetDatasetNames(_shearNames, _velNames, _flowNames, _wsNames)

        ' Velocity, flow and water surface names are checked against the results HDF file, while
        ' shear names are checked against the post-process file where shear is stored.
        _velNames.Validate(_hdfFilename)
        _flowNames.Validate(_hdfFilename)
        _wsNames.Validate(_hdfFilename)
        _shearNames.Validate(_postProcessFilename)

        If IO.File.Exists(_postProcessFilename) Then _ppCache = New H5Assist.Caching.VB.H5RowCache(Of Single)(_postProcessFilename)

        'This part could be moved to the MapGenerator
        Dim meshCount As Integer = _d2FlowArea.MeshCount
        ' With zero meshes this gives an empty array and the loop does not run.
        ReDim _meshFaceManns(meshCount - 1)
        For i = 0 To meshCount - 1
            Dim meshName = _d2FlowArea.GetFeatureName(i)
            _meshFaceManns(i) = _d2FlowArea.ReadFaceMannValues(meshName, Nothing)
        Next

        _depthRenderer = New DepthRenderer(res, cache, 0.0)

    End Sub

    ''' <summary>
    ''' Only the names each path needs are resolved: flow is read only in 1D, velocity only in 2D,
    ''' and water surface and shear in both.
    ''' </summary>
    Private Sub LoadAllNames(profile As Integer)
        _wsNames.Get1D(profile, _ws1D, _ws1DRow)
        _wsNames.Get2D(profile, _ws2D, _ws2DRow)

        _velNames.Get2D(profile, _vel2D, _vel2DRow)

        _flowNames.Get1D(profile, _flow1D, _flow1DRow)

        _shearNames.Get1D(profile, _shear1D, _shear1DRow)
        _shearNames.Get2D(profile, _shear2D, _shear2DRow)

    End Sub


    ''' <summary>
    ''' Output size comes from mps.InputCount, which sets how many elements are reset, and the 2D
    ''' vector buffer is sized from the output's length.
    ''' </summary>
    Public Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef shearStress As Single())

        LoadAllNames(profile)

        '// Reset the data cube to append in a subsequent call.
        Utility.Buffers.ArraySetAllVB(shearStress, -9999.0F, mps.InputCount)

        ' Row cache on the results file, separate from _ppCache, which reads the post-process
        ' file.
        Dim cache As H5Assist.Caching.VB.H5RowCache(Of Single) = Me._cache.GetRowCache(Of Single)(_hdfFilename)

        Dim clipDepths As Single() = Nothing

        ' clipDepths starts as Nothing and receives the depth renderer's output, which later masks
        ' shear to wet pixels.
        _depthRenderer.Compute(profile, mps, terrain, clipDepths, False)

        'Create the flat shear, from max|min so we can map it to 2d
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then

            ' Max and min shear already exist per cross section, so the 1D values are taken from
            ' the post-process file rather than recomputed.
            If Not String.IsNullOrEmpty(_shear1D) Then
                Dim xsSS As Dictionary(Of Integer, Single()) = ReadMappedXSProfile(mps, _shear1D, _ppCache)
                Compute1DFromSubsections(xsSS, mps, clipDepths, shearStress)
            End If

            ' The 2D summary path needs both stored shear and the matching max or min water
            ' surface so that shear is spread only over wet coverage.
            If Not _shear2D.IsNullOrEmpty AndAlso Not _ws2D.IsNullOrEmpty Then

                Dim meshFaceWaterElevations = ReadMappedMeshProfile(_ws2D, _ws2DRow, cache, mps)
                Dim meshFaceShear As Single()() = Nothing
                meshFaceShear = ReadMappedMeshProfile(_shear2D, _shear2DRow, _ppCache, mps)

                '// We're using the data available in geometry to calculate shear on the same point surface of the mesh. Output the same.
                ComputeFromFaceScalarValues(mps, meshFaceShear, meshFaceWaterElevations, Mapping.Coverage.Wet, shearStress, clipDepths)
                ' When 2D summary data exists, the profile-specific branch below is not reached.
                Return
            End If

        Else 'continue with profile specific computation

            ' Flow-based 1D shear also needs a flow distribution; without one the 1D cross
            ' sections keep -9999.
            If _ws1D IsNot Nothing AndAlso _flow1D IsNot Nothing AndAlso _flowDistribution IsNot Nothing Then
                Dim xsFlows As Single() = cache.EnsureGetRow(_flow1D, _flow1DRow)
                Dim xsWSELs As Single() = cache.EnsureGetRow(_ws1D, _ws1DRow)

                ' 1D values are written first; the 2D block below overwrites only pixels that a
                ' mesh touched.
                ComputeShearInternal1DFromFlow(xsFlows, xsWSELs, mps, clipDepths, shearStress)

            End If

            If Not _vel2D.IsNullOrEmpty AndAlso Not _ws2D.IsNullOrEmpty Then

                '// Compute the rest of it if we have all the requisite information
                Dim meshFaceWaterElevations As Single()() = ReadMappedMeshProfile(_ws2D, _ws2DRow, cache, mps)
                ' Hydraulic radius is read from the post-process file and indexed directly by the
                ' profile number instead of a row resolved by LoadAllNames.
                Dim hydroRadiusNames = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicRadius(_d2FlowAreaNames)
                Dim meshFaceVelocities = ReadMappedMeshProfile(_vel2D, _vel2DRow, cache, mps)
                Dim faceMeshHR = ReadMappedMeshProfile(hydroRadiusNames, profile, _ppCache, mps)

                ' Each map point starts as Vector2D.NoData so that points no mesh reaches can be
                ' told apart after the 2D pass; 4000 sets the chunk size for the parallel fill.
                Dim shearVectors(shearStress.Count() - 1) As Vector2D
                Utility.Parallel.SmartFor(shearStress.Count(),
                                          Sub(start As Integer, finish As Integer)
                                              For j = start To finish
                                                  shearVectors(j) = Vector2D.NoData
                                              Next
                                          End Sub, 4000)

                ' Fills shearVectors with shear vectors for covered points; magnitudes are taken
                ' afterwards.
                ComputeShearInternal2D(mps, faceMeshHR, meshFaceWaterElevations, meshFaceVelocities, _meshFaceManns, shearVectors, clipDepths)

                ' This is the same array as shearStress, not a copy, so these writes go to the
                ' caller's output. The loop writes only elements that a mesh touched; others keep their value.
                Dim shearValues As Single() = shearStress
                Utility.Parallel.SmartFor(shearStress.Count(),
                                          Sub(start As Integer, finish As Integer)
                                              For j = start To finish
                                                  If shearVectors(j) <> Vector2D.NoData Then
                                                      shearValues(j) = shearVectors(j).Magnitude
                                                  End If
                                              Next
                                          End Sub, 4000)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Runs one task per mapped cross-section interpolation surface. Each task creates its own
    ''' VelocityComputer1D, so per-surface state is not shared, and all tasks write into the same
    ''' values array at their surface's map points.
    ''' </summary>
    Private Sub ComputeShearInternal1DFromFlow(xsFlows As Single(), xsWSELs As Single(), mps As RASGeometryMapPoints, clipDepths As Single(), values As Single())
        Parallel.ForEach(mps.MappedXSISs,
                         Sub(interpSurface)
                             Dim shear1D As New VelocityComputer1D(_flowDistribution, _XS, _XSIS)

                             '// Set up the VelocityRenderer with the info for the interp surface
                             shear1D.UpdateXSIS(interpSurface.ID, xsWSELs, xsFlows)

                             shear1D.ComputeShear(interpSurface.MapPoints, clipDepths, values)
                         End Sub)

    End Sub


    ''' <summary>
    ''' Walks each mesh that has mapped points. The key is the mesh index used to pick that mesh's
    ''' water surface, velocity, Manning and hydraulic radius arrays. The value pairs the flat map
    ''' with the sloped map. The sloped part is computed before the flat part, and both write into
    ''' outShear.
    ''' </summary>
    Private Sub ComputeShearInternal2D(
            mps As RASGeometryMapPoints,
            meshHydrRadius As Single()(),
            meshCellWaterSurfaces As Single()(),
            meshFacePerpendicularVelocities As Single()(),
            meshFaceMann As Single()(),
            outShear As Vector2D(),
            clipPixelDepths As Single()
            )
        For Each bothMaps In mps.JoinedMappedMeshes
            Dim meshIndex = bothMaps.Key
            Dim flatArea = bothMaps.Value.Item1
            Dim slopedArea = bothMaps.Value.Item2

            Dim cellWaterSurface = meshCellWaterSurfaces(meshIndex)
            Dim facePerpendicularVelocities = meshFacePerpendicularVelocities(meshIndex)
            Dim faceMann = meshFaceMann(meshIndex)
            Dim hydrRadius = meshHydrRadius(meshIndex)

            ' A part that is Nothing or has no cells is skipped.
            If slopedArea IsNot Nothing AndAlso slopedArea.Cells.Count > 0 Then
                ComputeShearInternal2D(slopedArea, cellWaterSurface, facePerpendicularVelocities, hydrRadius, faceMann, outShear, clipPixelDepths)
            End If
            If flatArea IsNot Nothing AndAlso flatArea.Cells.Count > 0 Then
                ComputeShearInternal2D(flatArea, cellWaterSurface, facePerpendicularVelocities, hydrRadius, faceMann, outShear, clipPixelDepths)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Sloped pipeline: face water surface factors, then least-squares facepoint velocities using
    ''' one-ring neighbours, then true face velocity vectors, then face shear from velocity, Manning
    ''' n and hydraulic radius. The face shear is averaged to the unique facepoints and interpolated
    ''' from them to the pixels.
    ''' </summary>
    Private Sub ComputeShearInternal2D(slopedArea As Mapping.SlopingMeshMap, cellWaterSurface As Single(), faceNormalVelocities As Single(), hydrRadius As Single(), faceMann As Single(), outShear As Vector2D(), clipPixelDepths As Single())

        Dim meshIndex = slopedArea.MeshIndex
        Dim mesh = _d2FlowArea.Meshes(meshIndex)
        Dim slopingFaceFactors As FaceValues() = SlopingFactors.ComputeSlopingWSFaceFactors(_d2FlowArea, cellWaterSurface, slopedArea)
        ' Neighbouring facepoints around each face supply the least-squares fit in the next step.
        Dim pointNeighborReferences = Get1RingFPsAroundFaces(mesh, slopedArea)
        Dim slopingFacepointVels As FacePointVels() = mesh.ComputeSlopingFacepointVelocities_LeastSquares(faceNormalVelocities, slopingFaceFactors, pointNeighborReferences)
        Dim faceTrueVels As Vector2D() = mesh.ComputeFaceTrueVelocities(slopingFaceFactors, slopingFacepointVels, slopedArea)
        Dim faceShear As Vector2D() = mesh.ComputeFaceTrueShear(faceTrueVels, faceMann, hydrRadius, slopedArea)

        Dim fpShear = AverageFaceVectorsToFacepointValuesSA(mesh, faceShear, slopedArea.UniqueFacePoints)

        ComputeFromFacepointValues(slopedArea, fpShear, outShear, clipPixelDepths, cellWaterSurface)

    End Sub

    ''' <summary>
    ''' Flat pipeline: the same velocity and shear steps as the sloped case, but the result is
    ''' averaged to cells and each pixel takes the value of its cell.
    ''' </summary>
    Private Sub ComputeShearInternal2D(flatArea As Mapping.FlatMeshMap, cellWaterSurface As Single(), facePerpendicularVelocities As Single(), hydrRadius As Single(), faceMann As Single(), outShear As Vector2D(), clipPixelDepths As Single())

        Dim meshIndex = flatArea.MeshIndex
        Dim mesh = _d2FlowArea.Mesh(meshIndex)
        Dim meshName As String = _d2FlowArea.GetFeatureName(meshIndex)
        ' An empty sloping map, with no cells, lets the shared face factor routine serve the flat
        ' case.
        Dim slopedArea As New Mapping.SlopingMeshMap(meshIndex, New List(Of Mapping.SlopingCellMap), Nothing, Nothing)
        Dim flatFaceFactors As FaceValues() = SlopingFactors.ComputeSlopingWSFaceFactors(_d2FlowArea, cellWaterSurface, slopedArea)


        ' No neighbour references are passed here, unlike the sloped case.
        Dim slopingFacepointVels As FacePointVels() = mesh.ComputeSlopingFacepointVelocities_LeastSquares(facePerpendicularVelocities, flatFaceFactors)

        Dim faceTrueVels As Vector2D() = mesh.ComputeFaceTrueVelocities(flatFaceFactors, slopingFacepointVels, Nothing)
        Dim faceShear As Vector2D() = mesh.ComputeFaceTrueShear(faceTrueVels, faceMann, hydrRadius, Nothing)

        ' Face shear vectors are averaged only for the cells listed as covered by this flat map.
        Dim cellShear = AverageFaceVectorsToCellValues(mesh, faceShear, flatArea.UniqueCells)

        ComputeCellValuesFlat(flatArea, cellShear, outShear, clipPixelDepths, cellWaterSurface)
    End Sub

    ''' <summary>
    ''' Replaces all four Names objects, so any earlier assignment is discarded. Unsteady results
    ''' set max and min 2D water surface and shear at row 0, max and min 1D shear, 1D flow and water
    ''' surface time series, and 2D face velocity and water surface. Steady results set only the 1D
    ''' flow and water surface profiles. If neither flag is set, all four stay as new, unassigned
    ''' Names.
    ''' </summary>
    Protected Sub GetDatasetNames(ByRef shearNames As Names, ByRef velNames As Names, ByRef flowNames As Names, ByRef wsNames As Names)

        flowNames = New Names
        wsNames = New Names
        velNames = New Names
        shearNames = New Names
        If _result.UnsteadyHydraulics Then

            wsNames.Max2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxWaterSurface.Name(_d2FlowAreaNames)
            wsNames.Max2DRow = 0

            shearNames.Max1D = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MaxShear

            shearNames.Min1D = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MinShear

            shearNames.Max2D = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxShear(_d2FlowAreaNames)
            shearNames.Max2DRow = 0

            shearNames.Min2D = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinShear(_d2FlowAreaNames)
            shearNames.Min2DRow = 0

            wsNames.Min2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinWaterSurface.Name(_d2FlowAreaNames)
            wsNames.Min2DRow = 0

            ' 1D flow and water surface use fixed dataset paths, unlike the 2D names, which are
            ' built from _d2FlowAreaNames.
            flowNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"

            wsNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"

            velNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(_d2FlowAreaNames)
            wsNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(_d2FlowAreaNames)

        ElseIf _result.SteadyHydraulics Then

            flowNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"

            wsNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
        End If
    End Sub

End Class
End Namespace
