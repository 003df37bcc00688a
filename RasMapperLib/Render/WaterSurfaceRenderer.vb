' Maps RAS water-surface results onto map points by combining three sources: 1D cross-section
' values interpolated between upstream and downstream sections within levee and encroachment
' limits, storage-area values copied to each mapped point, and 2D mesh cell values rendered flat
' or sloped. Outputs start filled with -9999, and each source runs as its own task writing its own
' indices. Once all tasks finish, the result can be clipped against terrain. Compute reads rows
' through a shared row cache on every call and can also fill a time array for Max or Min profiles.
' GetComputer reads and precomputes once and returns a reusable per-tile closure.
Imports H5Assist.Caching.VB
Imports Utility
Imports Utility.Extensions
Imports RasMapperLib.Mesh
Imports RasMapperLib.Mapping

Namespace Render

Public Class WaterSurfaceRenderer : Inherits Renderer

    ''' <summary>
    ''' When True, Compute also fills its outputTimes array and accepts only the Integer.MaxValue or
    ''' Integer.MinValue profile, throwing for any other. ComputeWaterSurfaceInternal2D also reads
    ''' this flag and then expects mesh time arrays to be supplied.
    ''' </summary>
    Public ReportTimeAtWaterSurface As Boolean = False

    ''' <summary>
    ''' One-shot helper that fills both water surfaces and times by turning ReportTimeAtWaterSurface
    ''' on before calling Compute, so profile must be Integer.MaxValue or Integer.MinValue. The
    ''' renderer is built with no depth threshold and discarded after the call.
    ''' </summary>
    Public Shared Sub ComputeTimeAtWaterSurface(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, ByRef waterSurfaces As Single(), ByRef times As Single(), Optional clipTerrain As Single() = Nothing, Optional cache As CacheCollection = Nothing)
        Dim wsr = New WaterSurfaceRenderer(res, cache)
        wsr.ReportTimeAtWaterSurface = True
        wsr.Compute(profile, mps, waterSurfaces, clipTerrain, times)
    End Sub

    ''' <summary>
    ''' One-shot water-surface computation with a fresh renderer that uses no depth threshold and
    ''' reports no times. When clipTerrain is given, points below the ground are blanked.
    ''' </summary>
    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, ByRef waterSurfaces As Single(), Optional clipTerrain As Single() = Nothing, Optional cache As CacheCollection = Nothing)
        Dim wsr = New WaterSurfaceRenderer(res, cache)
        wsr.Compute(profile, mps, waterSurfaces, clipTerrain)
    End Sub

    Protected _names As Names 'Base names of the plan variable to map
    ''' <summary>
    ''' Row cache for this result's HDF file, obtained once in the constructor. Result datasets are
    ''' read row by row through EnsureGetRow on it.
    ''' </summary>
    Protected _rowCache As H5RowCache(Of Single)
    ''' <summary>
    ''' Minimum 2D cell depth. When it is greater than zero, cells shallower than this have their
    ''' water surface lowered to the cell minimum elevation before rendering. The default of 0 turns
    ''' the adjustment off, and only the instance constructor can set it.
    ''' </summary>
    Private _depthThreshold As Double = 0

    ''' <summary>
    ''' Dataset names are resolved and checked against the results file before the row cache is
    ''' fetched.
    ''' </summary>
    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing, Optional depthThreshold As Double = 0)
        MyBase.New(res, cache, False, False)
        _names = GetWaterSurfaceDatasetNames()
        _depthThreshold = depthThreshold

        _names.Validate(_hdfFilename)

        _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
    End Sub

    ''' <summary>
    ''' Shared entry that builds a renderer with no depth threshold and returns its per-tile
    ''' closure; see the instance overload.
    ''' </summary>
    Public Shared Function GetComputer(res As RASResults, profile As Integer, cache As CacheCollection, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single()), Optional allowNegativeValues As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single())
        Dim wsr = New WaterSurfaceRenderer(res, cache)
        Return wsr.GetComputer(profile, allowNegativeValues, GetReusableBuffer, ReturnReusableBuffer)
    End Function

    ''' <summary>
    ''' Does all the reading that does not depend on map points up front: the 1D row and
    ''' encroachments, the storage-area row, and the 2D mesh values with their sloping facepoint
    ''' values split per cell. The returned function can then be called many times with different
    ''' map points and a terrain array. Each call takes a buffer from GetReusableBuffer, fills it
    ''' and returns it. Unlike Compute, this path applies no depth threshold and reports no times.
    ''' </summary>
    Public Function GetComputer(profile As Integer, allowNegativeValues As Boolean, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())
        Dim sw = Stopwatch.StartNew

        'Get the datasets and values
        Dim xsDSName As String = Nothing
        Dim xsDSindex As Integer
        ' Each Get call resolves the dataset name and row index for one source. An empty name or
        ' list means the result has no such source, and the matching step below is skipped.
        _names.Get1D(profile, xsDSName, xsDSindex)
        Dim saDSName As String = Nothing
        Dim saDSindex As Integer
        _names.GetSA(profile, saDSName, saDSindex)
        Dim wsPoint As List(Of String) = Nothing
        Dim wsPointindex As Integer
        _names.Get2D(profile, wsPoint, wsPointindex)

        'Get the 1D water surface
        Dim xsWSVals As Single() = Nothing
        Dim xsEncroachments As Tuple(Of Single, Single)() = Nothing
        If Not String.IsNullOrEmpty(xsDSName) Then
            Try
                xsWSVals = _rowCache.EnsureGetRow(xsDSName, xsDSindex)
                xsEncroachments = _result.ReadXSEncroachments(profile)
            Catch ex As Exception
                Throw
            End Try
        End If

        'Get the SA
        Dim saWaterSurface As Single() = Nothing
        If Not String.IsNullOrEmpty(saDSName) Then
            saWaterSurface = _rowCache.EnsureGetRow(saDSName, saDSindex)
        End If

        sw.Restart()
        Dim showTimings As Boolean = False
        Dim wsMeshFacepointValues As Single()() = Nothing
        Dim slopedAreaFacepointValues As FaceValues()() = Nothing
        Dim cellFPLocalValues As Single()()() = Nothing
        Dim meshCellFPValues As Single()()() = Nothing
        If Not wsPoint.IsNullOrEmpty Then
            ' Read with no map points, because this runs before any call supplies them. The result
            ' is indexed by mesh.
            wsMeshFacepointValues = ReadMappedMeshProfile(wsPoint, wsPointindex, _rowCache, Nothing)
            If showTimings Then Console.WriteLine("It took " + sw.ElapsedMilliseconds.ToString + " ms to do water surface renderer step 4: ReadMappedMeshProfile")

            sw.Restart()
            'Compute the mesh cell ws values

            'It is ideal to compute and cache the facepoint transition values for the top of the terrain.
            'The key challenge is in generating the proper mapping tables.
            'This mapping for WSL and Terrain will be pretty much the same.
            'Its just the mapping of values that will be different
            '
            'The challenge is that the current way we mapping variables in sloped grid cells requires
            'that we transition values across each face

            SlopingFactors.ComputeAllSlopingWSFacePointValues(_d2FlowArea, wsMeshFacepointValues, slopedAreaFacepointValues, cellFPLocalValues)

            If showTimings Then Console.WriteLine("It took " + sw.ElapsedMilliseconds.ToString + " ms to do water surface renderer step 4: ComputeAllSlopingWSFacePointValues")

            sw.Restart()

            ' cellFPLocalValues holds per-mesh local facepoint values from the sloping
            ' computation. This loop splits each mesh's values into one array per cell through
            ' GetFPLocalValues, giving meshCellFPValues(mesh)(cell), the layout that the Pretty
            ' sloped renderer in the closure reads.
            meshCellFPValues = New Single(_d2FlowArea.MeshCount - 1)()() {}
            For i As Integer = 0 To _d2FlowArea.MeshCount - 1
                Dim mesh As MeshFV2D = _d2FlowArea.Meshes(i)

                Dim meshLocalValues = cellFPLocalValues(i)

                Dim allCellWSValues(mesh.CellCount - 1)() As Single

                ' Each worker gets an inclusive start..fin range, and each cell index writes only
                ' its own slot of allCellWSValues, so workers never touch the same element.
                Parallel.SmartFor(mesh.CellCount, Sub(start, fin)
                                                      For j As Integer = start To fin
                                                          allCellWSValues(j) = mesh.GetFPLocalValues(j, meshLocalValues)
                                                      Next
                                                  End Sub, 1000)
                If showTimings Then Console.WriteLine("It took " + sw.ElapsedMilliseconds.ToString + " ms to do water surface renderer step 4: assign cellFPLocalValues")

                sw.Restart()
                meshCellFPValues(i) = allCellWSValues
            Next
        End If

        ' The closure is called once per request. terrain must hold at least as many entries as
        ' the buffer, because the final pass indexes it at every buffer position.
        Return Function(mps, terrain)
                   Dim outWS As Single() = GetReusableBuffer()
                   ' Only the first mps.InputCount entries are reset to -9999, so each call starts
                   ' blank for the points it maps even when the buffer is reused.
                   ArraySetAllVB(outWS, -9999.0F, mps.InputCount)

                   Dim jobs = New List(Of Task)
                   ' Each source becomes a task only when its dataset exists and the map points
                   ' actually touch it, so a tile with no 1D sections starts no 1D work.
                   If Not String.IsNullOrEmpty(xsDSName) AndAlso mps.MappedXSISs.Count > 0 Then
                       jobs.Add(Task.Factory.StartNew(Sub()
                                                          'Compute the 1D Values using XS interpolation surfaces
                                                          ComputeWaterSurface1DInternal(mps, xsWSVals, xsEncroachments, outWS, Nothing)
                                                      End Sub))
                   End If

                   If Not String.IsNullOrEmpty(saDSName) AndAlso mps.MappedSAs.Count > 0 Then
                       jobs.Add(Task.Factory.StartNew(Sub()
                                                          ComputeWaterSurfaceInternalSA(mps, saWaterSurface, outWS)
                                                      End Sub))
                   End If

                   ' Flat areas render each cell's single value. Sloped areas are chosen by
                   ' CellRenderMode: AsComputed also renders them flat, while Pretty uses the
                   ' per-cell facepoint values precomputed above.
                   If Not wsMeshFacepointValues.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
                       For Each flatArea In mps.FlatMapped2DAreas
                           Dim cellWS As Single() = wsMeshFacepointValues(flatArea.MeshIndex)
                           jobs.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(flatArea, cellWS, outWS, Nothing, cellWS)))
                       Next

                       For Each slopedArea In mps.SlopingMapped2DAreas
                           Dim cellWS As Single() = wsMeshFacepointValues(slopedArea.MeshIndex)
                           Dim cellFPValues As Single()() = meshCellFPValues(slopedArea.MeshIndex)
                           If CellRenderMode = CellRenderMethod.AsComputed Then
                               jobs.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(slopedArea, cellWS, outWS, Nothing, cellWS)))
                           ElseIf CellRenderMode = CellRenderMethod.Pretty Then
                               jobs.Add(Task.Factory.StartNew(Sub() ComputeFromFacepointValuesPixelParallelCellLocal(slopedArea, cellFPValues, outWS, Nothing, cellWS)))
                           Else
                               Throw New NotImplementedException
                           End If
                       Next
                   End If

                   ' Post-processing runs only when at least one source started a task. With
                   ' allowNegativeValues, only points whose terrain is -9999 are blanked.
                   ' Otherwise, points are also blanked when the water surface is below terrain
                   ' plus MinWSPlotTolerance. If the tolerance were 0.01, ground 100.00 with water
                   ' 100.005 would be blanked, because 100.005 < 100.01.
                   If jobs.Count <> 0 Then
                       Task.WaitAll(jobs.ToArray)

                       If allowNegativeValues Then
                           Parallel.SmartFor(outWS.Count, Sub(start, fin)
                                                              For i As Integer = start To fin
                                                                  If terrain(i) = -9999.0F Then
                                                                      outWS(i) = -9999.0F
                                                                  End If
                                                              Next
                                                          End Sub, 256)
                       Else
                           Parallel.SmartFor(outWS.Count, Sub(start, fin)
                                                              For i As Integer = start To fin
                                                                  If outWS(i) < terrain(i) + MinWSPlotTolerance OrElse terrain(i) = -9999.0F Then
                                                                      outWS(i) = -9999.0F
                                                                  End If
                                                              Next
                                                          End Sub, 256)
                       End If
                   End If
                   Return outWS
               End Function
    End Function

    ''' <summary>
    ''' Fills waterSurfaces for every map point, and also outputTimes when ReportTimeAtWaterSurface
    ''' is on. The 1D, storage-area and 2D jobs run as concurrent tasks. The method waits for all of
    ''' them and then, when clipTerrain is given, blanks points below the ground. The time check
    ''' comes first, so a non-Max/Min profile with times requested throws before any output is
    ''' touched.
    ''' </summary>
    Public Overridable Sub Compute(profile As Integer, mps As RASGeometryMapPoints, ByRef waterSurfaces As Single(), Optional clipTerrain As Single() = Nothing, Optional ByRef outputTimes As Single() = Nothing)
        If ReportTimeAtWaterSurface Then
            If profile <> Integer.MaxValue AndAlso profile <> Integer.MinValue Then Throw New Exception("Option ReportTimeAtWaterSurface can only be used with Max or Min profiles.")

            ' Times get the same -9999 prefill as water surfaces, so points that no source reaches
            ' stay blank in both arrays.
            ArraySetAllVB(outputTimes, -9999.0F, mps.InputCount)
        End If

        ValidateProfileIndex(profile)
        ArraySetAllVB(waterSurfaces, -9999.0F, mps.InputCount)

        Dim jobs = New List(Of Task) 'This list of tasks assumes that no two tasks write in the same indicies of the output array.
        ' VB does not allow ByRef parameters inside lambdas, so the tasks capture this local copy,
        ' which refers to the same array.
        Dim waterSurfacesX = waterSurfaces

        'Get the 1D WS
        Dim xsDSName As String = Nothing
        Dim xsDSindex As Integer
        _names.Get1D(profile, xsDSName, xsDSindex)

        If Not String.IsNullOrEmpty(xsDSName) AndAlso mps.MappedXSISs.Count > 0 Then
            Dim xsWSVals = _rowCache.EnsureGetRow(xsDSName, xsDSindex)
            Dim xsEncroachments = _result.ReadXSEncroachments(profile)
            Dim xsTimesVals As Single() = Nothing
            Dim injector As Action(Of Integer, Integer, XSISMapPoint, Single) = Nothing

            ' In time mode, an injector is handed to the 1D interpolation. It is called only for
            ' points that receive an interpolated water surface, and it writes a time interpolated
            ' between the two sections with the same weight Z. For Z = 0.25, upstream time 10 and
            ' downstream time 14, the time is 10*0.25 + 14*0.75 = 13. The times come from row 2 of
            ' the same 1D dataset.
            If ReportTimeAtWaterSurface Then
                Dim outputTimesX = outputTimes
                xsTimesVals = _rowCache.EnsureGetRow(xsDSName, 2)
                injector = Sub(usxs, dsxs, pixel, ws)
                               ' A point whose interpolated water surface equals the -9999 marker
                               ' gets a blank time rather than an interpolated one.
                               If ws = -9999.0F Then
                                   outputTimesX(pixel.Index) = -9999.0F
                                   Return
                               End If

                               Dim usTime = xsTimesVals(usxs)
                               Dim dsTime = xsTimesVals(dsxs)
                               Dim sw1 = 1 - pixel.Z
                               Dim stimetime = usTime * pixel.Z + dsTime * sw1
                               outputTimesX(pixel.Index) = stimetime
                           End Sub
            End If

            jobs.Add(Task.Factory.StartNew(Sub()
                                               ComputeWaterSurface1DInternal(mps, xsWSVals, xsEncroachments, waterSurfacesX, injector)
                                           End Sub))
        End If

        'Get the SA
        Dim saDSName As String = Nothing
        Dim saDSindex As Integer
        _names.GetSA(profile, saDSName, saDSindex)
        If Not String.IsNullOrEmpty(saDSName) AndAlso mps.MappedSAs.Count > 0 Then
            Dim saWaterSurface = _rowCache.EnsureGetRow(saDSName, saDSindex)

            ' Storage-area times are written synchronously here, before the storage-area
            ' water-surface task starts. Each area's single time, taken from row 1 of the dataset,
            ' is copied to every one of its map points. When clipTerrain is given, points later
            ' blanked by clipping lose their time again below.
            If ReportTimeAtWaterSurface Then
                Dim outputTimesX = outputTimes
                Dim saWaterTime = _rowCache.EnsureGetRow(saDSName, 1)
                For Each m In mps.MappedSAs
                    Dim time = saWaterTime(m.ID)
                    Dim ids = m.MapPoints
                    Parallel.SmartFor(ids.Count, Sub(start, fin)
                                                     For i As Integer = start To fin
                                                         outputTimesX(ids(i)) = time
                                                     Next
                                                 End Sub, 256)
                Next
            End If

            jobs.Add(Task.Factory.StartNew(Sub()
                                               ComputeWaterSurfaceInternalSA(mps, saWaterSurface, waterSurfacesX)
                                           End Sub))
        End If

        'Get the 2D WL
        Dim wsPoint As List(Of String) = Nothing
        Dim wsPointindex As Integer
        _names.Get2D(profile, wsPoint, wsPointindex)

        Dim wsMeshFacepointValues = ReadMappedMeshProfile(wsPoint, wsPointindex, _rowCache, mps)
        Dim inMeshTimes As Single()() = Nothing

        If ReportTimeAtWaterSurface Then
            ' Mesh times are read from row 1 of the same 2D datasets and are indexed by mesh like
            ' the water surfaces.
            inMeshTimes = ReadMappedMeshProfile(wsPoint, 1, _rowCache, mps)
        End If

        ' The 2D jobs are already running when returned. Adding them to the list lets the single
        ' WaitAll below cover every source.
        jobs.AddRange(ComputeWaterSurfaceInternal2D(mps, wsMeshFacepointValues, waterSurfaces, inMeshTimes, outputTimes))

        ' With no jobs, nothing is clipped and both outputs stay at their -9999 prefill.
        If jobs.Count <> 0 Then
            Task.WaitAll(jobs.ToArray)

            'Clip to the ground
            If clipTerrain IsNot Nothing Then
                ' For example, ground 50.0 with water 49.9 gives a blank point, and ground -9999
                ' always gives a blank point whatever the water surface.
                Parallel.SmartFor(waterSurfaces.Count, Sub(start, fin)
                                                           For i As Integer = start To fin
                                                               If waterSurfacesX(i) < clipTerrain(i) + MinWSPlotTolerance OrElse clipTerrain(i) = -9999.0F Then
                                                                   waterSurfacesX(i) = -9999.0F
                                                               End If
                                                           Next
                                                       End Sub, 4000)

                ' Time clipping reads waterSurfacesX after the first pass, where clipped points
                ' already hold -9999. Its test is therefore true for them, so their times are
                ' blanked too. Times at points with valid ground but no water surface are also
                ' blanked.
                If ReportTimeAtWaterSurface Then
                    Dim outputTimesX = outputTimes
                    Parallel.SmartFor(waterSurfaces.Count, Sub(start, fin)
                                                               For i As Integer = start To fin
                                                                   If waterSurfacesX(i) < clipTerrain(i) + MinWSPlotTolerance OrElse clipTerrain(i) = -9999.0F Then
                                                                       outputTimesX(i) = -9999.0F
                                                                   End If
                                                               Next
                                                           End Sub, 4000)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns raw per-mesh cell water surfaces for a profile. They are read without map points, so
    ''' nothing is filtered to an area or clipped.
    ''' </summary>
    Public Function GetMeshCellWaterSurface(profile As Integer) As Single()()
        Dim wsPoint As List(Of String) = Nothing
        Dim wsPointindex As Integer
        _names.Get2D(profile, wsPoint, wsPointindex)
        Return ReadMappedMeshProfile(wsPoint, wsPointindex, _rowCache, Nothing)
    End Function

    ''' <summary>
    ''' 1D-only counterpart of Compute. It fills outWSEL for the mapped cross-section surfaces with
    ''' no times and no terrain clipping, and points outside 1D surfaces stay -9999.
    ''' </summary>
    Public Sub ComputeWaterSurface1D(mps As RASGeometryMapPoints, profile As Integer, ByRef outWSEL As Single())
        ArraySetAllVB(outWSEL, -9999.0F, mps.InputCount)

        Dim xsDSName As String = Nothing
        Dim xsDSindex As Integer = Nothing
        _names.Get1D(profile, xsDSName, xsDSindex)

        Dim cache As H5RowCache(Of Single) = _cache.GetRowCache(Of Single)(_hdfFilename)

        If Not String.IsNullOrEmpty(xsDSName) AndAlso mps.MappedXSISs.Count > 0 Then
            Dim xsWSVals = cache.EnsureGetRow(xsDSName, xsDSindex)
            Dim xsEncroachments = _result.ReadXSEncroachments(profile)
            ComputeWaterSurface1DInternal(mps, xsWSVals, xsEncroachments, outWSEL)
        End If
    End Sub

    ''' <summary>
    ''' Returns the raw per-section water-surface row instead of mapped values, or Nothing when the
    ''' profile has no 1D dataset name.
    ''' </summary>
    Public Sub ComputeWaterSurface1D(profile As Integer, ByRef outWSEL As Single())
        outWSEL = Nothing

        Dim xsDSName As String = Nothing
        Dim xsDSindex As Integer = Nothing
        _names.Get1D(profile, xsDSName, xsDSindex)

        Dim cache As H5RowCache(Of Single) = _cache.GetRowCache(Of Single)(_hdfFilename)

        If xsDSName IsNot Nothing Then
            outWSEL = cache.EnsureGetRow(xsDSName, xsDSindex)
        End If
    End Sub

    ''' <summary>
    ''' 2D-only mapping that waits for its own jobs before returning, and the depth threshold still
    ''' applies. It passes no time arrays, so ReportTimeAtWaterSurface must be off when calling it.
    ''' </summary>
    Public Sub ComputeWaterSurface2D(mps As RASGeometryMapPoints, profile As Integer, ByRef outWSEL As Single())
        ArraySetAllVB(outWSEL, -9999.0F, mps.InputCount)

        Dim wsPoint As List(Of String) = Nothing
        Dim wsPointindex As Integer
        _names.Get2D(profile, wsPoint, wsPointindex)
        Dim cache As H5RowCache(Of Single) = _cache.GetRowCache(Of Single)(_hdfFilename)
        Task.WaitAll(ComputeWaterSurfaceInternal2D(mps, ReadMappedMeshProfile(wsPoint, wsPointindex, cache, mps), outWSEL, Nothing, Nothing).ToArray)
    End Sub

    ''' <summary>
    ''' Raw per-mesh cell values. outWSEL stays Nothing when the profile has no 2D dataset list.
    ''' </summary>
    Public Sub ComputeWaterSurface2D(profile As Integer, ByRef outWSEL As Single()())
        outWSEL = Nothing

        Dim wsPoint As List(Of String) = Nothing
        Dim wsPointindex As Integer
        _names.Get2D(profile, wsPoint, wsPointindex)
        Dim cache As H5RowCache(Of Single) = _cache.GetRowCache(Of Single)(_hdfFilename)
        If wsPoint IsNot Nothing Then
            outWSEL = ReadMappedMeshProfile(wsPoint, wsPointindex, cache, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Interpolates each mapped interpolation surface between its upstream and downstream sections,
    ''' with surfaces handled in parallel. pixel.Z weights the upstream value: with upstream 100,
    ''' downstream 96 and Z = 0.25, the water surface is 100*0.25 + 96*0.75 = 97. Points are then
    ''' skipped for active levees or set to -9999 outside the encroachment range. The value and, if
    ''' given, the injector are applied only to points that pass both checks.
    ''' </summary>
    Protected Sub ComputeWaterSurface1DInternal(mps As RASGeometryMapPoints, xsWaterSurfaces As Single(), xsEncroachments As Tuple(Of Single, Single)(), outWaterSurfaces As Single(), Optional injector As Action(Of Integer, Integer, XSISMapPoint, Single) = Nothing)
        Dim xsis = _geometry.XSInterpolationSurface
        Dim xss = _geometry.XS
        xss.FeatureTable() 'Force initialization of the XS table before the paralll loop to make sure numXS is computed.  In the past, it was a dependency on thread access order.
        xsis.EnsureInterpolationSurface()

        System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs,
                               Sub(interpSurface)

                                   Dim upstreamXSID = _XSIS.GetUpstreamXSID(interpSurface.ID)
                                   Dim downstreamXSID = _XSIS.GetDownstreamXSID(interpSurface.ID)

                                   ' A surface whose upstream or downstream section index is past
                                   ' the end of the water-surface row is skipped entirely, leaving
                                   ' its points as they were.
                                   If xsWaterSurfaces.Length <= upstreamXSID OrElse xsWaterSurfaces.Length <= downstreamXSID Then
                                       Return
                                   End If

                                   Dim upstreamWSEL = xsWaterSurfaces(upstreamXSID)
                                   Dim downstreamWSEL = xsWaterSurfaces(downstreamXSID)

                                   Dim upstreamPoly = xss.GetLeveeProperties(upstreamXSID)
                                   Dim downstreamPoly = xss.GetLeveeProperties(downstreamXSID)

                                   ' A levee side counts only when both bounding sections have
                                   ' that levee and each levee elevation stands above the water
                                   ' surface at its own section. If either section is overtopped,
                                   ' that side is ignored and points behind it are mapped.
                                   Dim leftActive As Boolean = False
                                   If upstreamPoly.LeftExists AndAlso downstreamPoly.LeftExists AndAlso
                                       upstreamPoly.LeftElevation > upstreamWSEL AndAlso
                                       downstreamPoly.LeftElevation > downstreamWSEL Then
                                       leftActive = True
                                   End If

                                   Dim rightActive As Boolean = False
                                   If upstreamPoly.RightExists AndAlso downstreamPoly.RightExists AndAlso
                                       upstreamPoly.RightElevation > upstreamWSEL AndAlso
                                       downstreamPoly.RightElevation > downstreamWSEL Then
                                       rightActive = True
                                   End If

                                   ' The default bounds of -2 and 2 apply when there are no
                                   ' encroachments, so only points with M from -2 to 2 are kept. A
                                   ' side's bounds are replaced only when both sections have a
                                   ' non-NaN encroachment on that side, each converted with
                                   ' ComputeM.
                                   Dim usLeftEncConst As Single = -2.0F
                                   Dim usRightEncConst As Single = 2.0F
                                   Dim dsLeftEncConst As Single = -2.0F
                                   Dim dsRightEncConst As Single = 2.0F

                                   If Not xsEncroachments.IsNullOrEmpty Then
                                       Dim usEnc = xsEncroachments(upstreamXSID)
                                       Dim dsEnc = xsEncroachments(downstreamXSID)
                                       If Not Single.IsNaN(usEnc.Item1) AndAlso Not Single.IsNaN(dsEnc.Item1) Then
                                           usLeftEncConst = xss.ComputeM(upstreamXSID, usEnc.Item1)
                                           dsLeftEncConst = xss.ComputeM(downstreamXSID, dsEnc.Item1)
                                       End If
                                       If Not Single.IsNaN(usEnc.Item2) AndAlso Not Single.IsNaN(dsEnc.Item2) Then
                                           usRightEncConst = xss.ComputeM(upstreamXSID, usEnc.Item2)
                                           dsRightEncConst = xss.ComputeM(downstreamXSID, dsEnc.Item2)
                                       End If
                                   End If

                                   ' Levee-masked points are skipped without any write, so they
                                   ' keep whatever the output held and the injector is not called
                                   ' for them. Encroachment-masked points are written as -9999
                                   ' explicitly. Both limits are interpolated between the sections
                                   ' with the same Z weight as the water surface.
                                   For Each pixel In interpSurface.MapPoints
                                       Dim sw2 = 1 - pixel.Z
                                       Dim stWS = upstreamWSEL * pixel.Z + downstreamWSEL * sw2

                                       'If left levees are active and the point is under the levee, null it.
                                       If leftActive AndAlso pixel.M < (upstreamPoly.LeftM * pixel.Z + downstreamPoly.LeftM * sw2) Then
                                           Continue For
                                       End If

                                       'If right levees are active and the point is out past the levee, null it.
                                       If rightActive AndAlso pixel.M > (upstreamPoly.RightM * pixel.Z + downstreamPoly.RightM * sw2) Then
                                           Continue For
                                       End If

                                       Dim leftEncConst As Single = usLeftEncConst * pixel.Z + dsLeftEncConst * sw2
                                       Dim rightEncConst As Single = usRightEncConst * pixel.Z + dsRightEncConst * sw2

                                       'If computed WS is left or right of the encroched zone, null it.
                                       'This is based on river miles.
                                       If pixel.M < leftEncConst OrElse pixel.M > rightEncConst Then
                                           outWaterSurfaces(pixel.Index) = -9999.0F
                                       Else
                                           outWaterSurfaces(pixel.Index) = stWS

                                           If injector IsNot Nothing Then
                                               injector(upstreamXSID, downstreamXSID, pixel, stWS)
                                           End If
                                       End If
                                   Next
                               End Sub)
    End Sub

    ''' <summary>
    ''' Every mapped point of a storage area gets that area's single water surface,
    ''' saWaterSurfaces(m.ID). Areas are processed one after another, with each area's points
    ''' written in parallel.
    ''' </summary>
    Protected Sub ComputeWaterSurfaceInternalSA(mps As RASGeometryMapPoints, saWaterSurfaces As Single(), waterSurfaces As Single())
        For Each m In mps.MappedSAs
            Dim ws = saWaterSurfaces(m.ID)
            Dim ids As List(Of Integer) = m.MapPoints
            Parallel.SmartFor(ids.Count, Sub(start, fin)
                                             For i As Integer = start To fin
                                                 waterSurfaces(ids(i)) = ws
                                             Next
                                         End Sub, 256)
        Next
    End Sub

    ''' <summary>
    ''' Starts one task per mapped 2D area, plus one time task per area in time mode, and returns
    ''' them still running, so the caller must wait on them. The depth-threshold adjustment runs
    ''' synchronously before each area's task starts, so the task reads the adjusted values.
    ''' </summary>
    Protected Function ComputeWaterSurfaceInternal2D(mps As RASGeometryMapPoints, meshCellWaterSurfaces As Single()(), outWaterSurfaces As Single(), Optional meshInTimes As Single()() = Nothing, Optional outTimes As Single() = Nothing) As List(Of Task)
        Dim jobs As New List(Of Task)

        If meshCellWaterSurfaces Is Nothing Then Return jobs 'General bail if we have no cell value

        For Each meshCells In mps.FlatMapped2DAreas

            Dim cellWaterSurfaces As Single() = meshCellWaterSurfaces(meshCells.MeshIndex)
            Dim cellTimes As Single() = Nothing

            If ReportTimeAtWaterSurface Then
                cellTimes = meshInTimes(meshCells.MeshIndex)
            End If

            ' The adjustment changes the mesh's cell array in place. With a threshold of 0.1,
            ' minimum elevation 50.0 and water surface 50.05, the depth is 0.05 < 0.1, so the cell
            ' is set to 50.0.
            If _depthThreshold > 0 Then
                Dim mesh = _d2FlowArea.Meshes(meshCells.MeshIndex)

                Parallel.SmartFor(meshCells.Cells.Count,
                     Sub(start, fin)
                         For i = start To fin
                             Dim cInd = meshCells.Cells(i).Index
                             Dim cMinEl = mesh.CellMinimumElevation(cInd)
                             If cellWaterSurfaces(cInd) - cMinEl < _depthThreshold Then
                                 cellWaterSurfaces(cInd) = cMinEl
                             End If
                         Next
                     End Sub, 4000)
            End If

            jobs.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(meshCells, cellWaterSurfaces, outWaterSurfaces, Nothing, cellWaterSurfaces)))

            If ReportTimeAtWaterSurface Then
                ' The time task renders the mesh times with the same flat method. Like the
                ' water-surface task, it still passes the water-surface array as the last
                ' argument.
                jobs.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(meshCells, cellTimes, outTimes, Nothing, cellWaterSurfaces)))
            End If
        Next

        For Each slopedCell In mps.SlopingMapped2DAreas

            Dim cellWaterSurfaces As Single() = meshCellWaterSurfaces(slopedCell.MeshIndex)
            Dim cellTimes As Single() = Nothing

            If ReportTimeAtWaterSurface Then
                cellTimes = meshInTimes(slopedCell.MeshIndex)
            End If

            If _depthThreshold > 0 Then
                Dim mesh = _d2FlowArea.Meshes(slopedCell.MeshIndex)

                Parallel.SmartFor(slopedCell.Cells.Count,
                     Sub(start, fin)
                         For i = start To fin
                             Dim cInd = slopedCell.Cells(i).Index
                             Dim cMinEl = mesh.CellMinimumElevation(cInd)
                             If cellWaterSurfaces(cInd) - cMinEl < _depthThreshold Then
                                 cellWaterSurfaces(cInd) = cMinEl
                             End If
                         Next
                     End Sub, 4000)
            End If

            ' For sloped areas, AsComputed renders each cell flat like a flat area, Pretty builds
            ' sloped facepoint values per area in ComputeWS2DSloped, and any other mode throws.
            ' Times are always rendered flat.
            If CellRenderMode = CellRenderMethod.AsComputed Then
                jobs.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(slopedCell, cellWaterSurfaces, outWaterSurfaces, Nothing, cellWaterSurfaces)))
            ElseIf CellRenderMode = CellRenderMethod.Pretty Then
                jobs.Add(Task.Factory.StartNew(Sub() ComputeWS2DSloped(slopedCell, cellWaterSurfaces, outWaterSurfaces)))
            Else
                Throw New NotImplementedException
            End If

            If ReportTimeAtWaterSurface Then
                jobs.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(slopedCell, cellTimes, outTimes, Nothing, cellWaterSurfaces)))
            End If
        Next

        Return jobs
    End Function

    ''' <summary>
    ''' Computes this area's sloping facepoint values on every call, unlike GetComputer, which
    ''' precomputes them. The values are then rendered with the WithFaces or JustFacepoints stencil
    ''' chosen by CellStencilMode, and any other mode throws. A missing or empty area writes
    ''' nothing.
    ''' </summary>
    Protected Sub ComputeWS2DSloped(slopedArea As SlopingMeshMap, cellWaterSurface As Single(), output As Single())

        If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Return

        Dim allValues As FaceValues() = Nothing
        Dim valuesByFace As Single()() = Nothing
        SlopingFactors.ComputeSlopingWSFPValues(_d2FlowArea, slopedArea, cellWaterSurface, allValues, valuesByFace)

        If CellStencilMode = CellStencilMethod.WithFaces Then
            Render2D_NodeDonatedWeights_WaterSurface(slopedArea, allValues, valuesByFace, cellWaterSurface, output)
        ElseIf CellStencilMode = CellStencilMethod.JustFacepoints Then
            ComputeFromFacepointValues_SpecialWaterSurfaceMode(slopedArea, cellWaterSurface, allValues, valuesByFace, output)
        Else
            Throw New NotImplementedException
        End If
    End Sub

    ''' <summary>
    ''' Integer.MaxValue and Integer.MinValue are accepted as the Max and Min profiles. Any other
    ''' index must lie between 0 and ProfileCount - 1. With ProfileCount 10, indices 0 to 9 pass,
    ''' while 10 or -1 throws.
    ''' </summary>
    Private Sub ValidateProfileIndex(pfIndex As Integer)
        If pfIndex = Integer.MaxValue OrElse pfIndex = Integer.MinValue Then Return
        If pfIndex < 0 OrElse pfIndex >= _result.ProfileCount Then Throw New Exception("Invalid profile index: " + pfIndex.ToString)
    End Sub
End Class

End Namespace
