' Maps hydraulic results for one profile onto map points as velocity X, Y and magnitude arrays.
' Each array starts filled with -9999 for no data. For that profile the code looks up the
' velocity, water-surface and flow dataset names and reads rows through a shared row cache. Points
' in 1D areas get values from cross-section flow and water surface, or from stored cross-section
' velocities for the Integer.MaxValue/MinValue profiles. Wet storage-area points get zero, and 2D
' points get values from face velocities and cell water surfaces. The Compute methods write
' straight into caller arrays. The GetComputer-style methods read and preprocess once, then return
' a closure that fills pooled buffers for each batch of map points. Depths are obtained first
' because every branch uses them to skip dry points.
Imports System.Runtime.InteropServices
Imports H5Assist.Caching.VB
Imports RasMapperLib.Mesh
Imports Utility.Extensions

Namespace Render
''' <summary>
''' Moved this class out of RenderModule in case adjustments are made for higher order interpolation near shorelines.
''' </summary>
''' <remarks></remarks>
Public Class VelocityRenderer
    Inherits Renderer

    ''' <summary>
    ''' Dataset-name sets for velocity, water surface and flow. They are filled ByRef by
    ''' GetVelocityDatasetNames in the constructor and checked against the results file there. Every
    ''' method then calls Get1D/Get2D on them to find, per profile, which dataset and row to read.
    ''' </summary>
    Private ReadOnly _velNames As Names
    Private ReadOnly _wsNames As Names
    Private ReadOnly _flowNames As Names

    ''' <summary>
    ''' Row cache of Single rows for the results file. Every dataset read in this class goes through
    ''' it (EnsureGetRow, ReadMappedMeshProfile, ReadMappedXSProfile), and ForceLoadProfileDatasets
    ''' pins datasets in it.
    ''' </summary>
    Private ReadOnly _rowCache As H5RowCache(Of Single)
    ''' <summary>
    ''' Depth renderer used only by the direct Compute and Compute2DInternal paths. The
    ''' closure-returning methods instead build their own depth computer through
    ''' DepthRenderer.GetComputer.
    ''' </summary>
    Private ReadOnly _depthRenderer As DepthRenderer

    Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache, True, False)
        ' The three Names fields are ReadOnly, so they can only be assigned here in the
        ' constructor, which passes them ByRef to the lookup.
        GetVelocityDatasetNames(_velNames, _flowNames, _wsNames)

        ' Validation runs after the names are filled and before any reads, so every later
        ' Get1D/Get2D works on names already checked against _hdfFilename.
        _velNames.Validate(_hdfFilename)
        _flowNames.Validate(_hdfFilename)
        _wsNames.Validate(_hdfFilename)
        ' Uses _cache as held by the base class rather than the optional cache argument. The row
        ' cache therefore comes from whatever collection the base constructor set up, even when
        ' the caller passed Nothing.
        _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
        ' The depth renderer receives the same results and cache argument, so depths and
        ' velocities are read from the same source.
        _depthRenderer = New DepthRenderer(res, cache, 0)
    End Sub
    ''' <summary>
    ''' This is just needed for the forcing of something
    ''' </summary>
    Public Sub ForceLoadProfileDatasets()
        ' Each pin is skipped when its name is Nothing or empty. This lets a model without 1D,
        ' storage-area or 2D output call this without error. For velocity and water surface, the
        ' 1D, storage-area and every 2D profile dataset are pinned.
        If Not String.IsNullOrEmpty(_velNames.Profile1D) Then _rowCache.PinDataset(_velNames.Profile1D)
        If Not String.IsNullOrEmpty(_velNames.ProfileSA) Then _rowCache.PinDataset(_velNames.ProfileSA)
        For Each ds In _velNames.Profile2D
            If Not String.IsNullOrEmpty(ds) Then _rowCache.PinDataset(ds)
        Next

        ' Water-surface profile datasets are pinned with the same empty-name guard as the velocity
        ' ones.
        If Not String.IsNullOrEmpty(_wsNames.Profile1D) Then _rowCache.PinDataset(_wsNames.Profile1D)
        If Not String.IsNullOrEmpty(_wsNames.ProfileSA) Then _rowCache.PinDataset(_wsNames.ProfileSA)
        For Each ds In _wsNames.Profile2D
            If Not String.IsNullOrEmpty(ds) Then _rowCache.PinDataset(ds)
        Next

        ' Only the 1D flow profile is pinned. Flow has no storage-area or 2D dataset pinned here.
        If Not String.IsNullOrEmpty(_flowNames.Profile1D) Then _rowCache.PinDataset(_flowNames.Profile1D)
    End Sub


    ''' <summary>
    ''' Compute the velocities for all points of a certain profile.
    ''' </summary>
    ''' <param name="res">RASResults</param>
    ''' <param name="profile">Profile number index</param>
    ''' <param name="mps">MapPoints container</param>
    ''' <param name="terrain">Terrain elevations</param>
    ''' <param name="outVelocityX">Output velocity in x direction</param>
    ''' <param name="outVelocityY">Output velocity in y direction</param>
    ''' <param name="outVelocityMag">Output velocity magnitude</param>
    ''' <param name="cache">An optional CacheCollection for datasets</param>
    ''' <remarks>Saves the outDepths back into the DepthArrays to allow for quick depth retrieval</remarks>
    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef outVelocityX() As Single, ByRef outVelocityY() As Single, ByRef outVelocityMag() As Single, Optional cache As CacheCollection = Nothing, Optional ByRef outDepths As Single() = Nothing)
        ' Each call builds a new renderer, so dataset names are looked up and validated again
        ' every time. outDepths is passed ByRef, so the caller receives the depth array the
        ' instance computes.
        Dim comp As New VelocityRenderer(res, cache)
        comp.Compute(profile, mps, terrain, outVelocityX, outVelocityY, outVelocityMag, outDepths)
    End Sub


    ''' <summary>
    ''' A utility to provide a velocity computer function.
    ''' </summary>
    ''' <param name="res">RASResults</param>
    ''' <param name="profile">Profile number</param>
    ''' <param name="cache">A CacheCollection</param>
    ''' <param name="GetReusableBuffer">A function to get a reusable buffer of 4 bytes</param>
    ''' <param name="ReturnReusableBuffer">A function to return a reusable buffer of 4 bytes</param>
    ''' <returns>A function capable of returning a velocity magnitude array</returns>
    Public Shared Function GetComputer(res As RASResults, profile As Integer, cache As CacheCollection, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())
        ' Thin shared wrapper: builds a renderer for res and cache and returns its instance
        ' closure. The renderer stays alive for as long as the closure is held.
        Dim comp As New VelocityRenderer(res, cache)
        Return comp.GetComputer(profile, GetReusableBuffer, ReturnReusableBuffer)
    End Function

    Public Shared Function GetComputerAllValues(res As RASResults, profile As Integer, cache As CacheCollection, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single()), Optional TrueFaceVelocitiesPreprocessed As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single()())
        ' Same wrapper pattern for the all-values closure. TrueFaceVelocitiesPreprocessed is
        ' passed through unchanged, choosing whether face true velocities are read from the
        ' results file or computed.
        Dim comp As New VelocityRenderer(res, cache)
        Return comp.GetComputerAllValues(profile, GetReusableBuffer, ReturnReusableBuffer, TrueFaceVelocitiesPreprocessed)
    End Function

    ''' <summary>
    ''' Runs the three per-mesh 2D preprocessing steps into the ByRef arrays. Step 2 is only run for
    ''' meshes whose entry in meshFaceTrueVels is still Nothing, so a caller may pre-fill some
    ''' meshes. Nothing is done unless both the velocity and water-surface 2D name lists are
    ''' non-empty, and consoleWrite only adds timing output.
    ''' </summary>
    Private Sub DoFaceComputations(vel2D As List(Of String), ws2D As List(Of String), meshFaceVels As Single()(), meshCellWS As Single()(), ByRef meshFaceWSValues As FaceValues()(), ByRef meshFaceTrueVels As Tuple(Of Vector2D, Vector2D)()(), ByRef meshFPVels As FacePointVels()(), Optional consoleWrite As Boolean = False)
        Dim timers As New Stopwatch
        'Step 1: Compute face WS values (Hydraulic Connectivity)
        If Not vel2D.IsNullOrEmpty AndAlso Not ws2D.IsNullOrEmpty Then
            Dim mc As Integer = _d2FlowArea.MeshCount
            ' ReDim discards any face-value and facepoint arrays the caller passed in; only
            ' meshFaceTrueVels keeps existing entries.
            ReDim meshFaceWSValues(mc - 1)
            ReDim meshFPVels(mc - 1)
            ' meshCellWS and meshFaceVels must hold one entry per mesh in the same order as
            ' _d2FlowArea.Meshes, because both are indexed by m.
            For m = 0 To mc - 1
                Dim mesh = _d2FlowArea.Meshes(m)
                timers.Restart()
                ' Face water-surface values come from the mesh geometry and this mesh's cell water
                ' surfaces. Steps 2 and 3 both consume them, so this step must run first.
                meshFaceWSValues(m) = SlopingFactors.ComputeSlopingWSFaceFactors(mesh, meshCellWS(m))
                If consoleWrite Then Console.WriteLine("It took " & timers.ElapsedMilliseconds.ToString() & " ms to STEP 1: Compute face WS values (Hydraulic Connectivity)")

                timers.Restart()

                'STEP 2: Compute face true velocities
                If meshFaceTrueVels Is Nothing Then ReDim meshFaceTrueVels(mc - 1)
                ' Existing true velocities for this mesh are kept as they are; only missing meshes
                ' are computed from face WS values and face perpendicular velocities.
                If meshFaceTrueVels(m) Is Nothing Then
                    meshFaceTrueVels(m) = mesh.ComputeFaceTrueVelocities_CStencilAveraged(meshFaceWSValues(m), meshFaceVels(m), Nothing)
                End If
                If consoleWrite Then Console.WriteLine("It took " & timers.ElapsedMilliseconds.ToString() & " ms to STEP 2: Compute face true velocities")

                timers.Restart()

                'STEP 3: Compute facepoint true velocities
                meshFPVels(m) = mesh.ComputeSlopingFacepointVelocities_AvgTrueVels(meshFaceTrueVels(m), meshFaceWSValues(m), Nothing)
                If consoleWrite Then Console.WriteLine("It took " & timers.ElapsedMilliseconds.ToString() & " ms to STEP 3: Compute facepoint true velocities")
                timers.Restart()
            Next

        End If
    End Sub

    ''' <summary>
    ''' A function to return computer that provides all values of face velocity X, Face velocity Y, Facepoint Velocity X, Facepoint velocity Y.
    ''' </summary>
    ''' <param name="profile"></param>
    ''' <param name="GetReusableBuffer"></param>
    ''' <param name="ReturnReusableBuffer"></param>
    ''' <returns></returns>
    Public Function GetComputerAllValues(profile As Integer, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single()), Optional faceTrueVelocityPreprocessed As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single()())
        ' The stopwatch and the consoleWrite flag below only produce timing text. consoleWrite is
        ' fixed to False, so nothing is printed.
        Dim timers = Stopwatch.StartNew

        ' Depth computer built once per profile and called inside the returned closure for each
        ' batch of map points. It uses the same buffer pool as the velocity arrays.
        Dim compdepth = DepthRenderer.GetComputer(_result, profile, _cache, GetReusableBuffer, ReturnReusableBuffer, False)
        timers.Restart()

        ' Name lookups per profile. The 1D velocity lookup returns only a dataset name, because
        ' that path reads the whole mapped cross-section profile rather than a single row.
        Dim wsn1d As String = "", wsn1dIdx As Integer
        Dim vn1D As String = Nothing, vn2D As List(Of String) = Nothing, vn2DIdx As Integer
        Dim ws2d As List(Of String) = Nothing, ws2dIdx As Integer
        Dim fn1D As String = "", fn1DIdx As Integer
        _velNames.Get1D(profile, vn1D)
        _velNames.Get2D(profile, vn2D, vn2DIdx)
        _flowNames.Get1D(profile, fn1D, fn1DIdx)
        _wsNames.Get1D(profile, wsn1d, wsn1dIdx)
        _wsNames.Get2D(profile, ws2d, ws2dIdx)

        Dim xsProfile1d As Single()() = Nothing
        ' Integer.MaxValue and Integer.MinValue select the stored 1D cross-section velocity
        ' profile. Ordinary profiles (0 up to MaxValue-1) instead read one flow row and one
        ' water-surface row below.
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
            If vn1D IsNot Nothing Then
                xsProfile1d = ReadMappedXSProfile(vn1D, _rowCache)
            End If
        End If

        'Get the XSFlow and XSWS for the profile.
        Dim xsFlow As Single() = Nothing
        Dim xsWS As Single() = Nothing
        ' Other negative profiles fall into neither 1D read, so xsFlow and xsWS stay Nothing.
        If profile >= 0 AndAlso profile < Integer.MaxValue Then
            If fn1D IsNot Nothing AndAlso wsn1d IsNot Nothing Then
                ' Rows are fetched with the indices returned by the name lookups (fn1DIdx,
                ' wsn1dIdx), not with the profile number itself.
                xsFlow = _rowCache.EnsureGetRow(fn1D, fn1DIdx)
                xsWS = _rowCache.EnsureGetRow(wsn1d, wsn1dIdx)
            End If
        End If

        Dim meshFaceVels As Single()() = Nothing
        Dim meshCellWS As Single()() = Nothing

        ' Local switch for the timing output in the loop below.
        Dim consoleWrite As Boolean = False

        Dim meshFaceWSValues As FaceValues()() = Nothing
        Dim meshFaceTrueVels As Tuple(Of Vector2D, Vector2D)()() = Nothing
        Dim meshFPVels As FacePointVels()() = Nothing
        'Step 0: Load the transient datasets for faces and cell values.
        If Not vn2D.IsNullOrEmpty AndAlso Not ws2d.IsNullOrEmpty Then
            ' Nothing is passed instead of a map-point set, because map points are only known when
            ' the closure runs.
            meshCellWS = ReadMappedMeshProfile(ws2d, ws2dIdx, _rowCache, Nothing)
            meshFaceVels = ReadMappedMeshProfile(vn2D, vn2DIdx, _rowCache, Nothing)
            ' One slot per mesh in each of the three derived arrays, filled in mesh order below.
            Dim mc As Integer = _d2FlowArea.MeshCount
            ReDim meshFaceWSValues(mc - 1)
            ReDim meshFaceTrueVels(mc - 1)
            ReDim meshFPVels(mc - 1)
            timers.Restart()
            For m = 0 To mc - 1
                Dim mesh = _d2FlowArea.Meshes(m)
                'STEP 1: Compute face WS values (Hydraulic Connectivity)
                meshFaceWSValues(m) = SlopingFactors.ComputeSlopingWSFaceFactors(mesh, meshCellWS(m))
                If consoleWrite Then Console.WriteLine("It took " & timers.ElapsedMilliseconds.ToString() & " ms to STEP 1: Compute face WS values (Hydraulic Connectivity)")

                timers.Restart()

                'STEP 2: Compute face true velocities
                If Not faceTrueVelocityPreprocessed Then
                    ' Step 2 computes face true velocities from the face WS values and raw face
                    ' velocities, unless the caller said they are already stored in the results
                    ' file.
                    meshFaceTrueVels(m) = mesh.ComputeFaceTrueVelocities_CStencilAveraged(meshFaceWSValues(m), meshFaceVels(m), Nothing)
                Else
                    ' Reads the stored true velocities for this mesh from a dataset under the
                    ' mesh's 2D flow area name. The face count is taken from the length of the
                    ' face velocity row.
                    meshFaceTrueVels(m) = ReadFaceTrueVelocitiesForProfile("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas/" & _d2FlowAreaNames(m) & "/Face True Velocity", profile, meshFaceVels(m).Count)
                End If
                If consoleWrite Then Console.WriteLine("It took " & timers.ElapsedMilliseconds.ToString() & " ms to STEP 2: Compute face true velocities")

                timers.Restart()

                'STEP 3: Compute facepoint true velocities
                meshFPVels(m) = mesh.ComputeSlopingFacepointVelocities_AvgTrueVels(meshFaceTrueVels(m), meshFaceWSValues(m), Nothing)
                If consoleWrite Then Console.WriteLine("It took " & timers.ElapsedMilliseconds.ToString() & " ms to STEP 3: Compute facepoint true velocities")
                timers.Restart()
            Next
        End If

        ' The closure captures all per-profile data read above, so each call only does point-level
        ' work. It can be called many times with different map points and terrain.
        Return Function(mps, terrain)
                   ' Three buffers come from the caller's pool, and this closure does not return
                   ' them. They are handed back to the caller in the result array.
                   Dim velMag = GetReusableBuffer()
                   Dim velX = GetReusableBuffer()
                   Dim velY = GetReusableBuffer()
                   ' Only velMag is filled with -9999 for mps.InputCount entries. The two
                   ' BlockCopy calls then copy velMag.Count*4 bytes (4 bytes per Single), so velX
                   ' and velY start identical to it. velX and velY must each hold at least
                   ' velMag.Count elements.
                   Utility.Buffers.ArraySetAllVB(velMag, -9999.0F, mps.InputCount)
                   Buffer.BlockCopy(velMag, 0, velX, 0, velMag.Count * 4)
                   Buffer.BlockCopy(velMag, 0, velY, 0, velMag.Count * 4)

                   Dim tasks As New List(Of Task)
                   ' Depths are computed before any task starts, because every task reads them to
                   ' decide which points are wet.
                   Dim depths = compdepth(mps, terrain)

                   ' Same profile split as during setup: special profiles use stored cross-section
                   ' velocities, and ordinary ones derive velocity from flow and water surface.
                   ' Both require mapped 1D areas.
                   If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
                       If vn1D IsNot Nothing AndAlso mps.HasMapped1DAreas Then
                           tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromVelocity(xsProfile1d, mps, depths, velX, velY, velMag)))
                       End If
                   ElseIf fn1D IsNot Nothing AndAlso wsn1d IsNot Nothing AndAlso mps.HasMapped1DAreas Then
                       tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromFlow(xsFlow, xsWS, mps, depths, velX, velY, velMag)))
                   End If

                   ' Wet storage area points get zero in velX, velY and the magnitude.
                   If mps.HasMappedStorageAreas Then
                       ' Only points with depth above zero are set to zero. Dry points and points
                       ' whose depth is -9999 keep the -9999 fill in all three arrays.
                       tasks.Add(Task.Factory.StartNew(Sub()
                                                           For Each sa In mps.MappedSAs
                                                               ' Each storage area's point list is split into
                                                               ' chunks for the parallel loop; 4000 is passed as
                                                               ' SmartFor's last argument.
                                                               Utility.Parallel.SmartFor(sa.MapPoints.Count, Sub(start, finish)
                                                                                                                 For i = start To finish
                                                                                                                     Dim idx = sa.MapPoints(i)
                                                                                                                     If depths(idx) > 0 Then
                                                                                                                         velX(idx) = 0
                                                                                                                         velY(idx) = 0
                                                                                                                         velMag(idx) = 0
                                                                                                                     End If
                                                                                                                 Next
                                                                                                             End Sub, 4000)
                                                           Next
                                                       End Sub))
                   End If

                   ' The 2D task reuses the per-mesh face WS values, true velocities and facepoint
                   ' velocities prepared once during setup.
                   If Not vn2D.IsNullOrEmpty AndAlso Not ws2d.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
                       tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocity2D(meshFaceVels, meshCellWS, mps, depths, velX, velY, velMag, meshFaceWSValues, meshFaceTrueVels, meshFPVels)))
                   End If

                   ' All tasks write into the same three arrays, so the results are only complete
                   ' after WaitAll. Any task exception surfaces here as an AggregateException.
                   Task.WaitAll(tasks.ToArray) 'Wait for all tasks to finish.
                   ' Returns a five-slot array: velX, velY, velMag and depths, with the fifth slot
                   ' Nothing. Ownership of the four pooled buffers passes to the caller.
                   Return New Single()() {velX, velY, velMag, depths, Nothing}
               End Function
    End Function

    ''' <summary>
    ''' Estimates bytes for one computer from geometry counts. Per cross section this is profiles*4
    ''' + 4, plus 8 more for the flow and WS rows. For 2D it adds 29 bytes per face, 4 per cell and
    ''' 32 per facepoint. Example: 10 cross sections, 5 profiles, 100 faces, 40 cells and 70
    ''' facepoints give 10*24 + 80 + 2900 + 160 + 2240 = 5620 bytes.
    ''' </summary>
    Public Function GetNumBytesForComputer() As Long
        With _result.Geometry
            ' Profile count multiplies the per-cross-section flow storage in the loop below.
            Dim profilecnt As Integer = _result.ProfileCount
            Dim xscnt As Integer = .XS.FeatureCount
            'Add up all cells, faces, and facepoints.
            Dim cellCount = 0
            Dim faceCount As Integer = 0
            Dim fpCount As Integer = 0
            ' The counts are summed over every mesh as Integer. They are only widened to Long when
            ' multiplied below.
            For meshNum = 0 To .D2FlowArea.MeshCount - 1
                cellCount += .D2FlowArea.Mesh(meshNum).CellCount
                faceCount += .D2FlowArea.Mesh(meshNum).FaceCount
                fpCount += .D2FlowArea.Mesh(meshNum).FacePointCount
            Next

            ' Long accumulator, so large face and facepoint counts do not overflow the total.
            Dim total As Long = 0
            '1D Flows for all profiles and 1D WSEs
            For i = 0 To xscnt - 1
                'Xsflows
                total += profilecnt * Marshal.SizeOf(GetType(Single))
                total += Marshal.SizeOf(GetType(Integer)) 'For the centroid that is "collapsed"
            Next

            'XsFlow and XsWs1D values
            total += xscnt * Marshal.SizeOf(GetType(Single)) 'xsflow
            ' One more Single per cross section for the water-surface row, matching the flow row
            ' just above.
            total += xscnt * Marshal.SizeOf(GetType(Single)) 'xsws

            'G0: CellVels, FaceVels, FaceTrueVels, FPVels, FlVels, BathySum, BathyDiff
            'Face Readings
            total += CLng(faceCount) * Marshal.SizeOf(GetType(Single)) 'FaceVels
            ' Cell readings cost one Single each.
            total += CLng(cellCount) * Marshal.SizeOf(GetType(Single)) 'CellVels

            'Face True Velocities
            total += CLng(faceCount) * (Marshal.SizeOf(GetType(Single)) * 2 + Marshal.SizeOf(GetType(Byte))) 'Face Values

            'Facepoint Computations
            total += CLng(faceCount) * Marshal.SizeOf(GetType(Single)) * 4 '4 Single values for velocities
            ' Facepoints are charged eight 4-byte values each, which is 32 bytes.
            total += CLng(fpCount) * Marshal.SizeOf(GetType(Single)) * 8 '4 Single values for velocities, 4 integers for faces

            Return total
        End With
    End Function
    ''' <summary>
    ''' Reads face true velocities stored as four rows per profile: u0, v0, u1, v1. Profile 3, for
    ''' example, reads rows 12, 13, 14 and 15. Each face i becomes a pair of vectors (u0,v0) and
    ''' (u1,v1). Every row must hold at least numFaces values.
    ''' </summary>
    Private Function ReadFaceTrueVelocitiesForProfile(faceTrueVelocityDatasetPath As String, profile As Integer, numFaces As Integer) As Tuple(Of Vector2D, Vector2D)()
        Dim faceVelocities(numFaces - 1) As Tuple(Of Vector2D, Vector2D)
        Dim timers = Stopwatch.StartNew
        ' profile*4 is Integer arithmetic, so the row index grows four times faster than the
        ' profile number.
        Dim u0 As Single() = _rowCache.EnsureGetRow(faceTrueVelocityDatasetPath, profile * 4)
        Dim v0 As Single() = _rowCache.EnsureGetRow(faceTrueVelocityDatasetPath, profile * 4 + 1)
        Dim u1 As Single() = _rowCache.EnsureGetRow(faceTrueVelocityDatasetPath, profile * 4 + 2)
        Dim v1 As Single() = _rowCache.EnsureGetRow(faceTrueVelocityDatasetPath, profile * 4 + 3)


        ' Faces are filled in parallel chunks. Each index is written by one iteration only, so the
        ' slots of faceVelocities do not overlap between chunks.
        Utility.Parallel.SmartFor(numFaces, Sub(start, fin)
                                                For i = start To fin
                                                    faceVelocities(i) = New Tuple(Of Vector2D, Vector2D)(New Vector2D(u0(i), v0(i)), New Vector2D(u1(i), v1(i)))
                                                Next
                                            End Sub, 4000)

        Return faceVelocities
    End Function


    ''' <summary>
    ''' Get a function that will compute the velocity array using map points and a terrain array.
    ''' </summary>
    ''' <param name="profile">Profile number index</param>
    ''' <param name="GetReusableBuffer">Function to fetch a reusable buffer of 4 bytes</param>
    ''' <param name="ReturnReusableBuffer">Function to return a reusable buffer of 4 bytes</param>
    ''' <returns></returns>
    ''' <remarks>Depth buffers are requested for the depth array.  The out value of depth is taken care of in 2D since that array doesn't depend on the terrain.  If the caller needs depths on the output, can use the computer that provides depths also.</remarks>
    Public Function GetComputer(profile As Integer, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())

        ' Same setup as GetComputerAllValues, but face true velocities are always computed here
        ' and the closure returns only the magnitude array.
        Dim compdepth = DepthRenderer.GetComputer(_result, profile, _cache, GetReusableBuffer, ReturnReusableBuffer, False)
        Dim wsn1d As String = "", wsn1dIdx As Integer
        Dim vn1D As String = Nothing, vn2D As List(Of String) = Nothing, vn2DIdx As Integer
        Dim ws2d As List(Of String) = Nothing, ws2dIdx As Integer
        Dim fn1D As String = "", fn1DIdx As Integer
        _velNames.Get1D(profile, vn1D)
        _velNames.Get2D(profile, vn2D, vn2DIdx)
        _flowNames.Get1D(profile, fn1D, fn1DIdx)
        _wsNames.Get1D(profile, wsn1d, wsn1dIdx)
        _wsNames.Get2D(profile, ws2d, ws2dIdx)

        Dim xsProfile1d As Single()() = Nothing
        ' Special profiles Integer.MaxValue/MinValue read the stored cross-section velocity
        ' profile instead of flow and WS rows.
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
            If vn1D IsNot Nothing Then
                xsProfile1d = ReadMappedXSProfile(vn1D, _rowCache)
            End If
        End If

        'Get the XSFlow and XSWS for the profile.
        Dim xsFlow As Single() = Nothing
        Dim xsWS As Single() = Nothing
        ' Flow and WS rows are read once here, only for profiles 0 up to MaxValue-1 and only when
        ' both names were found.
        If profile >= 0 AndAlso profile < Integer.MaxValue Then
            If fn1D IsNot Nothing AndAlso wsn1d IsNot Nothing Then
                xsFlow = _rowCache.EnsureGetRow(fn1D, fn1DIdx)
                xsWS = _rowCache.EnsureGetRow(wsn1d, wsn1dIdx)
            End If
        End If

        Dim meshFaceVels As Single()() = Nothing
        Dim meshCellWS As Single()() = Nothing

        Dim meshFaceWSValues As FaceValues()() = Nothing
        Dim meshFaceTrueVels As Tuple(Of Vector2D, Vector2D)()() = Nothing
        Dim meshFPVels As FacePointVels()() = Nothing
        'Add 2D routing.
        'Step 0: Load the transient datasets for faces and cell values.
        If Not vn2D.IsNullOrEmpty AndAlso Not ws2d.IsNullOrEmpty Then
            ' Map points are unknown until the closure runs, so Nothing is passed and the data is
            ' read for the mesh profile without a map-point set.
            meshFaceVels = ReadMappedMeshProfile(vn2D, vn2DIdx, _rowCache, Nothing)
            meshCellWS = ReadMappedMeshProfile(ws2d, ws2dIdx, _rowCache, Nothing)

            Dim mc As Integer = _d2FlowArea.MeshCount
            ReDim meshFaceWSValues(mc - 1)
            ReDim meshFaceTrueVels(mc - 1)
            ReDim meshFPVels(mc - 1)
            ' Per mesh, the steps must run in order: face WS values, then face true velocities
            ' from them, then facepoint velocities from both.
            For m = 0 To mc - 1
                Dim mesh = _d2FlowArea.Meshes(m)
                'STEP 1: Compute face WS values (Hydraulic Connectivity)
                meshFaceWSValues(m) = SlopingFactors.ComputeSlopingWSFaceFactors(mesh, meshCellWS(m))


                'STEP 2: Compute face true velocities
                meshFaceTrueVels(m) = mesh.ComputeFaceTrueVelocities_CStencilAveraged(meshFaceWSValues(m), meshFaceVels(m), Nothing)


                'STEP 3: Compute facepoint true velocities
                meshFPVels(m) = mesh.ComputeSlopingFacepointVelocities_AvgTrueVels(meshFaceTrueVels(m), meshFaceWSValues(m), Nothing)

            Next
        End If

        ' The closure does only point-level work with the data captured above. It can be reused
        ' for many batches of map points.
        Return Function(mps, terrain)
                   Dim velMag = GetReusableBuffer()
                   Dim velX = GetReusableBuffer()
                   Dim velY = GetReusableBuffer()
                   ' velMag is filled with -9999 for InputCount entries, then copied byte for byte
                   ' into velX and velY, so all three start as no data.
                   Utility.Buffers.ArraySetAllVB(velMag, -9999.0F, mps.InputCount)
                   Buffer.BlockCopy(velMag, 0, velX, 0, velMag.Count * 4)
                   Buffer.BlockCopy(velMag, 0, velY, 0, velMag.Count * 4)

                   Dim tasks As New List(Of Task)
                   ' Depths are computed synchronously before any task, because the 1D,
                   ' storage-area and 2D tasks all read them.
                   Dim depths = compdepth(mps, terrain)

                   If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
                       If vn1D IsNot Nothing AndAlso mps.HasMapped1DAreas Then
                           tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromVelocity(xsProfile1d, mps, depths, velX, velY, velMag)))
                       End If
                   ElseIf fn1D IsNot Nothing AndAlso wsn1d IsNot Nothing AndAlso mps.HasMapped1DAreas Then
                       tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromFlow(xsFlow, xsWS, mps, depths, velX, velY, velMag)))
                   End If

                   ' In this closure only velMag is zeroed for wet storage-area points. velX and
                   ' velY keep -9999 there, but they are discarded before returning anyway.
                   If mps.HasMappedStorageAreas Then
                       tasks.Add(Task.Factory.StartNew(Sub()
                                                           For Each sa In mps.MappedSAs
                                                               Utility.Parallel.SmartFor(sa.MapPoints.Count, Sub(start, finish)
                                                                                                                 For i = start To finish
                                                                                                                     Dim idx = sa.MapPoints(i)
                                                                                                                     If depths(idx) > 0 Then
                                                                                                                         velMag(idx) = 0
                                                                                                                     End If
                                                                                                                 Next
                                                                                                             End Sub, 4000)
                                                           Next
                                                       End Sub))
                   End If

                   ' The 2D task uses the per-mesh preprocessed face and facepoint data prepared
                   ' during setup.
                   If Not vn2D.IsNullOrEmpty AndAlso Not ws2d.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
                       tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocity2D(meshFaceVels, meshCellWS, mps, depths, velX, velY, velMag, meshFaceWSValues, meshFaceTrueVels, meshFPVels)))
                   End If

                   ' The buffers can only be given back after every task has finished writing into
                   ' them.
                   Task.WaitAll(tasks.ToArray) 'Wait for all tasks to finish.
                   ' velX, velY and depths go back to the pool. Only velMag is returned, and the
                   ' caller then owns it.
                   ReturnReusableBuffer(velX)
                   ReturnReusableBuffer(velY)
                   ReturnReusableBuffer(depths)
                   Return velMag
               End Function
    End Function

    Public Shared Function GetDVProfileComputer(res As RASResults, profile As Integer, dvMethod As DepthVelocityMethod, cache As CacheCollection, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())
        ' Shared wrapper that builds a renderer for res and cache and returns its depth-velocity
        ' closure.
        Dim vc = New VelocityRenderer(res, cache)
        Return vc.GetDVProfileComputer(profile, dvMethod, GetReusableBuffer, ReturnReusableBuffer)
    End Function

    Public Function GetDVProfileComputer(profile As Integer, dvMethod As DepthVelocityMethod, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())
        ' Only ordinary profiles from 0 to MaxValue-1 are accepted. Integer.MaxValue and all
        ' negative values throw, so this path never uses the stored cross-section velocity
        ' profile.
        If profile = Integer.MaxValue OrElse profile < 0 Then Throw New NotImplementedException()
        ' All dataset reads and 2D preprocessing happen once here. The closure then reads
        ' everything from the helper.
        Dim helper = PreprocessComputer(profile, GetReusableBuffer, ReturnReusableBuffer)
        Return Function(mps, terrain)
                   Dim velMag = GetReusableBuffer()
                   Dim velX = GetReusableBuffer()
                   Dim velY = GetReusableBuffer()
                   Utility.Buffers.ArraySetAllVB(velMag, -9999.0F, mps.InputCount)
                   Buffer.BlockCopy(velMag, 0, velX, 0, velMag.Count * 4)
                   Buffer.BlockCopy(velMag, 0, velY, 0, velMag.Count * 4)

                   Dim tasks As New List(Of Task)
                   ' Depths come from the helper's depth computer and are kept until after the
                   ' derived values are computed, since every formula below needs them.
                   Dim depths = helper.DepthComputer(mps, terrain)

                   ' The 1D task runs only if the helper found and read both the flow row and the
                   ' WS row.
                   If helper.FlowXS IsNot Nothing AndAlso helper.WsXS IsNot Nothing AndAlso mps.HasMapped1DAreas Then
                       tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromFlow(helper.FlowXS, helper.WsXS, mps, depths, velX, velY, velMag)))
                   End If

                   ' Wet storage-area points get a zero magnitude, which the derived formulas
                   ' below turn into zero (D*V, D*V², Froude) or pure depth (energy).
                   If mps.HasMappedStorageAreas Then
                       tasks.Add(Task.Factory.StartNew(Sub()
                                                           For Each sa In mps.MappedSAs
                                                               Utility.Parallel.SmartFor(sa.MapPoints.Count, Sub(start, finish)
                                                                                                                 For i = start To finish
                                                                                                                     Dim idx = sa.MapPoints(i)
                                                                                                                     If depths(idx) > 0 Then
                                                                                                                         velMag(idx) = 0
                                                                                                                     End If
                                                                                                                 Next
                                                                                                             End Sub, 4000)
                                                           Next
                                                       End Sub))
                   End If

                   ' The 2D task requires both mesh arrays the helper reads when the 2D velocity
                   ' and WS names exist.
                   If helper.MeshCellWS IsNot Nothing AndAlso helper.MeshFaceVels IsNot Nothing AndAlso mps.HasMapped2DCells Then
                       tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocity2D(helper.MeshFaceVels, helper.MeshCellWS, mps, depths, velX, velY, velMag, helper.MeshFaceWSValues, helper.MeshFaceTrueVels, helper.MeshFPVels)))
                   End If

                   Task.WaitAll(tasks.ToArray) 'Wait for all tasks to finish.
                   ' velX and velY are no longer needed after the tasks finish. Only magnitude and
                   ' depth feed the derived quantities, so the two buffers go back to the pool
                   ' early.
                   ReturnReusableBuffer(velX)
                   ReturnReusableBuffer(velY)

                   ' Each derived value is written back into velMag in place. A point stays -9999
                   ' when either its velocity or its depth is -9999. Example: depth 2 and velocity
                   ' 1.5 give 3.
                   If dvMethod = DepthVelocityMethod.DepthTimesVelocity Then
                       Utility.Parallel.SmartFor(depths.Length, Sub(start, fin)
                                                                    For i = start To fin
                                                                        Dim vel = velMag(i)
                                                                        Dim depth = depths(i)
                                                                        If vel <> -9999.0F AndAlso depth <> -9999.0F Then
                                                                            velMag(i) = depth * vel
                                                                        Else
                                                                            velMag(i) = -9999.0F
                                                                        End If
                                                                    Next
                                                                End Sub, 256)
                   ElseIf dvMethod = DepthVelocityMethod.DepthTimesVelocitySquared Then
                       ' Depth times velocity squared. Example: depth 2 and velocity 1.5 give
                       ' 2*1.5*1.5 = 4.5.
                       Utility.Parallel.SmartFor(depths.Length, Sub(start, fin)
                                                                    For i = start To fin
                                                                        Dim vel = velMag(i)
                                                                        Dim depth = depths(i)
                                                                        If vel <> -9999.0F AndAlso depth <> -9999.0F Then
                                                                            velMag(i) = depth * vel * vel
                                                                        Else
                                                                            velMag(i) = -9999.0F
                                                                        End If
                                                                    Next
                                                                End Sub, 256)
                   ElseIf dvMethod = DepthVelocityMethod.Froude Then
                       ' Froude number vel/sqrt(g*depth). Example: with gravity 9.81, depth 2 and
                       ' velocity 1.5 give 1.5/4.43 ≈ 0.34. A depth of exactly 0 divides by zero,
                       ' giving infinity or NaN rather than -9999.
                       Dim gravity = SharedData.Gravity
                       Utility.Parallel.SmartFor(depths.Length, Sub(start, fin)
                                                                    For i = start To fin
                                                                        Dim vel = velMag(i)
                                                                        Dim depth = depths(i)
                                                                        If vel <> -9999.0F AndAlso depth <> -9999.0F Then
                                                                            velMag(i) = CSng(vel / Math.Sqrt(gravity * depth))
                                                                        Else
                                                                            velMag(i) = -9999.0F
                                                                        End If
                                                                    Next
                                                                End Sub, 256)
                   ElseIf dvMethod = DepthVelocityMethod.EnergyDepth OrElse dvMethod = DepthVelocityMethod.EnergyElevation Then
                       ' Energy depth is depth + v²/(2g). Energy elevation also adds the terrain
                       ' at that index. Example: with gravity 9.81, depth 2, velocity 1.5 and
                       ' terrain 100, energy depth is 2.115 and energy elevation is 102.115.
                       Dim gravity = SharedData.Gravity
                       Dim addTerrain = dvMethod = DepthVelocityMethod.EnergyElevation
                       ' terrain is indexed over depths.Length, so it must be at least as long as
                       ' the depth buffer.
                       Utility.Parallel.SmartFor(depths.Length, Sub(start, fin)
                                                                    For i = start To fin
                                                                        Dim vel = velMag(i)
                                                                        Dim depth = depths(i)
                                                                        If vel <> -9999.0F AndAlso depth <> -9999.0F Then
                                                                            velMag(i) = If(addTerrain, terrain(i), 0.0F) + depth + vel * vel / (2.0F * gravity)
                                                                        Else
                                                                            velMag(i) = -9999.0F
                                                                        End If
                                                                    Next
                                                                End Sub, 256)
                   End If

                   ' For any other dvMethod, velMag is returned as the plain velocity magnitude.
                   ' The depth buffer is returned to the pool in all cases.
                   ReturnReusableBuffer(depths)
                   Return velMag
               End Function
    End Function

    ''' <summary>
    ''' Holds what PreprocessComputer reads and derives once per profile, so the depth-velocity
    ''' closure does no dataset reads.
    ''' </summary>
    Private Class VelocityComputerHelper
        ''' <summary>
        ''' Raw per-mesh face velocities and cell water surfaces. Both are Nothing when the 2D names
        ''' are missing.
        ''' </summary>
        Public MeshFaceVels As Single()() = Nothing
        Public MeshCellWS As Single()() = Nothing

        ''' <summary>
        ''' Per-mesh results of the three 2D preprocessing steps, indexed in mesh order.
        ''' </summary>
        Public MeshFaceWSValues As FaceValues()() = Nothing
        Public MeshFaceTrueVels As Tuple(Of Vector2D, Vector2D)()() = Nothing
        Public MeshFPVels As FacePointVels()() = Nothing
        ''' <summary>
        ''' Depth closure built for the same profile and buffer pool as the velocity closure.
        ''' </summary>
        Public DepthComputer As Func(Of RASGeometryMapPoints, Single(), Single())
        ''' <summary>
        ''' One flow row and one WS row across cross sections. Both are set only for profiles 0 to
        ''' MaxValue-1 when both names were found.
        ''' </summary>
        Public FlowXS As Single() = Nothing
        Public WsXS As Single() = Nothing

    End Class

    ''' <summary>
    ''' Mirrors the setup in GetComputer but stores the results in a helper object instead of
    ''' closure locals.
    ''' </summary>
    Private Function PreprocessComputer(profile As Integer, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As VelocityComputerHelper
        'Read all the datasets required for the computation.  Need the 1D and 2D velocities
        Dim w As New VelocityComputerHelper

        ' Passes the same buffer pool delegates, so depth buffers and velocity buffers share one
        ' pool.
        w.DepthComputer = DepthRenderer.GetComputer(_result, profile, _cache, GetReusableBuffer, ReturnReusableBuffer, False)

        Dim wsn1D As String = "", wsn1DIdx As Integer
        Dim vn1D As String = Nothing, vn2D As List(Of String) = Nothing, vn2DIdx As Integer
        Dim ws2D As List(Of String) = Nothing, ws2DIdx As Integer
        Dim fn1D As String = "", fn1DIdx As Integer
        _velNames.Get1D(profile, vn1D)
        _velNames.Get2D(profile, vn2D, vn2DIdx)
        _flowNames.Get1D(profile, fn1D, fn1DIdx)
        _wsNames.Get1D(profile, wsn1D, wsn1DIdx)
        _wsNames.Get2D(profile, ws2D, ws2DIdx)

        Dim xsProfile1d As Single()() = Nothing
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
            If vn1D IsNot Nothing Then
                xsProfile1d = ReadMappedXSProfile(vn1D, _rowCache)
            End If
        End If

        'Get the XSFlow and XSWS for the profile.
        If profile >= 0 AndAlso profile < Integer.MaxValue Then
            If fn1D IsNot Nothing AndAlso wsn1D IsNot Nothing Then
                w.FlowXS = _rowCache.EnsureGetRow(fn1D, fn1DIdx)
                w.WsXS = _rowCache.EnsureGetRow(wsn1D, wsn1DIdx)
            End If
        End If

        'Add 2D routing.
        'Step 0: Load the transient datasets for faces and cell values.
        If Not vn2D.IsNullOrEmpty AndAlso Not ws2D.IsNullOrEmpty Then
            w.MeshFaceVels = ReadMappedMeshProfile(vn2D, vn2DIdx, _rowCache, Nothing)
            w.MeshCellWS = ReadMappedMeshProfile(ws2D, ws2DIdx, _rowCache, Nothing)

            Dim mc As Integer = _d2FlowArea.MeshCount
            ReDim w.MeshFaceWSValues(mc - 1)
            ReDim w.MeshFaceTrueVels(mc - 1)
            ReDim w.MeshFPVels(mc - 1)
            ' Per mesh, face WS values feed the true-velocity step, and both feed the facepoint
            ' step, so the order of the three steps matters.
            For m = 0 To mc - 1
                Dim mesh = _d2FlowArea.Meshes(m)
                'STEP 1: Compute face WS values (Hydraulic Connectivity)
                w.MeshFaceWSValues(m) = SlopingFactors.ComputeSlopingWSFaceFactors(mesh, w.MeshCellWS(m))


                'STEP 2: Compute face true velocities
                w.MeshFaceTrueVels(m) = mesh.ComputeFaceTrueVelocities_CStencilAveraged(w.MeshFaceWSValues(m), w.MeshFaceVels(m), Nothing)


                'STEP 3: Compute facepoint true velocities
                w.MeshFPVels(m) = mesh.ComputeSlopingFacepointVelocities_AvgTrueVels(w.MeshFaceTrueVels(m), w.MeshFaceWSValues(m), Nothing)
            Next

        End If
        Return w
    End Function


    ''' <summary>
    ''' Compute the velocities for all points of a certain profile.
    ''' </summary>
    ''' <param name="profile">Profile number index</param>
    ''' <param name="mps">MapPoints container</param>
    ''' <param name="terrain">Terrain elevations</param>
    ''' <param name="outVelocityX">Output velocity in x direction</param>
    ''' <param name="outVelocityY">Output velocity in y direction</param>
    ''' <param name="outVelocityMag">Output velocity magnitude</param>
    ''' <param name="outDepths">Optional Output depths variable (can save in DepthArray variable)</param>
    ''' <remarks>Saves the outDepths back into the DepthArrays to allow for quick depth retrieval</remarks>
    Public Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef outVelocityX() As Single, ByRef outVelocityY() As Single, ByRef outVelocityMag() As Single, Optional ByRef outDepths() As Single = Nothing)
        ' The caller's arrays are filled with -9999 for the InputCount points before depths or
        ' velocities are computed.
        Utility.Buffers.ArraySetAllVB(outVelocityMag, -9999.0F, mps.InputCount)
        Utility.Buffers.ArraySetAllVB(outVelocityX, -9999.0F, mps.InputCount)
        Utility.Buffers.ArraySetAllVB(outVelocityY, -9999.0F, mps.InputCount)

        'Compute depths
        _depthRenderer.Compute(profile, mps, terrain, outDepths, False)

        ' Name lookups for this profile. The 2D entries are used only when both lists are
        ' non-empty.
        Dim wsn1D As String = "", wsn1DIdx As Integer
        Dim vn1D As String = Nothing, vn2D As List(Of String) = Nothing, vn2DIdx As Integer
        Dim ws2D As List(Of String) = Nothing, ws2DIdx As Integer
        Dim fn1D As String = "", fn1DIdx As Integer
        _velNames.Get1D(profile, vn1D)
        _velNames.Get2D(profile, vn2D, vn2DIdx)
        _flowNames.Get1D(profile, fn1D, fn1DIdx)
        _wsNames.Get1D(profile, wsn1D, wsn1DIdx)
        _wsNames.Get2D(profile, ws2D, ws2DIdx)

        'Start a list of compute tasks that can be run in parallel
        Dim tasks As New List(Of Task)
        ' The ByRef parameters are copied to locals because Visual Basic lambdas cannot capture
        ' ByRef parameters. The locals point to the same arrays, so task writes reach the caller.
        Dim velMag = outVelocityMag
        Dim velX = outVelocityX
        Dim velY = outVelocityY
        Dim depths = outDepths

        'Call compute for each.  If MP is in the 1d or SA or 2d areas we want to compute on
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then '1D
            If vn1D IsNot Nothing Then '1D Geometry is available
                If mps.HasMapped1DAreas Then

                    'Get velocities from the velocities in the cross section
                    Dim xsDists = ReadMappedXSProfile(mps, vn1D, _rowCache)
                    ' This ReadMappedXSProfile call takes the map points as well, unlike the
                    ' closure paths, which read without them.
                    tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromVelocity(xsDists, mps, depths, velX, velY, velMag)))
                End If
            End If
        Else
            ' Flow and WS rows are read synchronously on this thread before the 1D task starts.
            If fn1D IsNot Nothing AndAlso wsn1D IsNot Nothing AndAlso mps.HasMapped1DAreas Then
                'Get velocities from values at the xsmappoints
                Dim xsFlows = _rowCache.EnsureGetRow(fn1D, fn1DIdx)
                Dim xsWss = _rowCache.EnsureGetRow(wsn1D, wsn1DIdx)

                tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromFlow(xsFlows, xsWss, mps, depths, velX, velY, velMag)))
            End If
        End If

        ' Wet storage-area points get zero in all three outputs. Points with zero, negative or
        ' -9999 depth keep -9999.
        If mps.HasMappedStorageAreas Then
            tasks.Add(Task.Factory.StartNew(Sub()
                                                For Each sa In mps.MappedSAs
                                                    Utility.Parallel.SmartFor(sa.MapPoints.Count, Sub(start, finish)
                                                                                                      For i = start To finish
                                                                                                          Dim idx = sa.MapPoints(i)
                                                                                                          If depths(idx) > 0 Then
                                                                                                              velX(idx) = 0
                                                                                                              velY(idx) = 0
                                                                                                              velMag(idx) = 0
                                                                                                          End If
                                                                                                      Next
                                                                                                  End Sub, 4000)
                                                Next
                                            End Sub))
        End If


        'Call compute for each.  If MP is in the 1d or SA or 2d areas we want to compute on
        If Not vn2D.IsNullOrEmpty AndAlso Not ws2D.IsNullOrEmpty Then
            ' 2D velocity and WS rows are read with mps passed in, and no preprocessed face or
            ' facepoint data is supplied. ComputeVelocity2D therefore receives Nothing for all
            ' three and hands Nothing on to the stencil renderer.
            If mps.HasMapped2DCells Then
                'Read all datasets for the 2D area.
                Dim meshFaceVels = ReadMappedMeshProfile(vn2D, vn2DIdx, _rowCache, mps)
                Dim meshCellWS = ReadMappedMeshProfile(ws2D, ws2DIdx, _rowCache, mps)
                tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocity2D(meshFaceVels, meshCellWS, mps, depths, velX, velY, velMag, Nothing, Nothing, Nothing)))


            End If
        End If

        ' Outputs are complete only after this wait. An exception in any task surfaces here as an
        ' AggregateException.
        Task.WaitAll(tasks.ToArray) 'Wait for all tasks to finish.

    End Sub

    ''' <summary>
    ''' Computes the V2D velocities when depths have already been computed.
    ''' </summary>
    ''' <param name="mps">Map points to compute</param>
    ''' <param name="terrain">Terrain values at the map points.</param>
    ''' <param name="outVelocityX">Output velocities in the X direction</param>
    ''' <param name="outVelocityY">Output velocities in the Y direction</param>
    ''' <param name="outVelocityMag">Output velocity magnitudes</param>
    ''' <param name="inDepths">Input depths, if not supplied, will be computed.</param>
    ''' <remarks>This method does not impose any depth thresholds.  It merely computes velocities.</remarks>
    Public Sub Compute2DWithKnownDepths(profile As Integer, mps As RASGeometryMapPoints, terrain() As Single,
                                        ByRef outVelocityX() As Single, ByRef outVelocityY() As Single,
                                        ByRef outVelocityMag() As Single, Optional inDepths As Single() = Nothing)
        ' Passes Nothing as the ByRef outDepths. When inDepths is also Nothing, the depths
        ' computed internally are not returned to the caller.
        Compute2DInternal(profile, mps, terrain, outVelocityX, outVelocityY, outVelocityMag, inDepths, Nothing)
    End Sub

    ''' <summary>
    ''' Works like Compute but without any 1D branch. Only storage-area zeroing and 2D velocities
    ''' are computed.
    ''' </summary>
    Protected Sub Compute2DInternal(profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef outVelocityX() As Single, ByRef outVelocityY() As Single, ByRef outVelocityMag() As Single, inDepths As Single(), ByRef outDepths As Single())
        Utility.Buffers.ArraySetAllVB(outVelocityMag, -9999.0F, mps.InputCount)
        Utility.Buffers.ArraySetAllVB(outVelocityX, -9999.0F, mps.InputCount)
        Utility.Buffers.ArraySetAllVB(outVelocityY, -9999.0F, mps.InputCount)


        'Compute depths
        If inDepths IsNot Nothing Then
            ' Supplied depths are used as they are, without copying, and they decide which
            ' storage-area points are wet.
            outDepths = inDepths
        Else
            _depthRenderer.Compute(profile, mps, terrain, outDepths, False)
        End If

        Dim vn2D As List(Of String) = Nothing, vn2DIdx As Integer
        _velNames.Get2D(profile, vn2D, vn2DIdx)
        Dim ws2D As List(Of String) = Nothing, ws2DIdx As Integer
        _wsNames.Get2D(profile, ws2D, ws2DIdx)

        'Start a list of compute tasks that can be run in parallel
        Dim tasks As New List(Of Task)
        ' Locals let the task lambdas reach the ByRef arrays, which the lambdas cannot capture
        ' directly.
        Dim velMag = outVelocityMag
        Dim velX = outVelocityX
        Dim velY = outVelocityY
        Dim depths = outDepths

        ' Wet storage-area points get zero in X, Y and magnitude. All other storage-area points
        ' keep -9999.
        If mps.HasMappedStorageAreas Then
            tasks.Add(Task.Factory.StartNew(Sub()
                                                For Each sa In mps.MappedSAs
                                                    Utility.Parallel.SmartFor(sa.MapPoints.Count, Sub(start, finish)
                                                                                                      For i = start To finish
                                                                                                          Dim idx = sa.MapPoints(i)
                                                                                                          If depths(idx) > 0 Then
                                                                                                              velX(idx) = 0
                                                                                                              velY(idx) = 0
                                                                                                              velMag(idx) = 0
                                                                                                          End If
                                                                                                      Next
                                                                                                  End Sub, 4000)
                                                Next
                                            End Sub))
        End If

        'Call compute for each.  If MP is in the 1d or SA or 2d areas we want to compute on
        If Not vn2D.IsNullOrEmpty AndAlso Not ws2D.IsNullOrEmpty Then
            ' The 2D work needs both dataset lists and at least one mapped 2D cell.
            If mps.HasMapped2DCells Then
                'Read all datasets for the 2D area.
                Dim meshFaceVels = ReadMappedMeshProfile(vn2D, vn2DIdx, _rowCache, mps)
                Dim meshCellWS = ReadMappedMeshProfile(ws2D, ws2DIdx, _rowCache, mps)
                ' Runs ComputeVelocity2D without preprocessed face or facepoint data (Nothing for
                ' all three).
                tasks.Add(Task.Factory.StartNew(Sub() ComputeVelocity2D(meshFaceVels, meshCellWS, mps, depths, velX, velY, velMag, Nothing, Nothing, Nothing)))
            End If
        End If

        Task.WaitAll(tasks.ToArray) 'Wait for all tasks to finish.
    End Sub


    ''' <summary>
    ''' Works per mesh over the joined mapped meshes. Item1 holds the flat-mapped points and goes to
    ''' ComputeFromFacePerpValues. Item2 holds the sloping-mapped points and goes to
    ''' Render2D_8Stencil with the optional preprocessed data. When an outer preprocessed array is
    ''' Nothing, Nothing is passed for that mesh. The mesh index from the key selects each per-mesh
    ''' row, so all arrays must share mesh order.
    ''' </summary>
    Protected Sub ComputeVelocity2D(meshFaceVectors As Single()(), meshCellWS As Single()(), mps As RASGeometryMapPoints, clipPixelDepths() As Single,
                                   valueX() As Single, valueY() As Single, valueMagnitude() As Single,
                                   Optional meshFaceWSValues As FaceValues()() = Nothing, Optional meshFaceTrueVels As Tuple(Of Vector2D, Vector2D)()() = Nothing,
                                   Optional meshFPVels As FacePointVels()() = Nothing)
        'Each point is on a 2D face.  Each 2D face creates 2 classic faces
        'Each classic face has a face perpendicular velocity associated with it
        'This can be used to generate an estimate of the true velocity at that point.
        For Each joinedMapMeshes In mps.JoinedMappedMeshes()
            ' Key is the mesh index used to pick this mesh's rows from every per-mesh array.
            Dim meshNum = joinedMapMeshes.Key
            Dim flatMap = joinedMapMeshes.Value.Item1
            Dim slopingMap = joinedMapMeshes.Value.Item2

            'Get the Cell WS for the mesh being computed
            Dim cwse = meshCellWS(meshNum)
            'Get the face perp velocities for the mesh being computed
            Dim fpvs = meshFaceVectors(meshNum)
            'Compute Velocity
            ComputeFromFacePerpValues(flatMap, fpvs, valueX, valueY, valueMagnitude, cwse, clipPixelDepths)

            ' When the outer array is missing, Nothing is passed for this mesh and the stencil
            ' renderer receives no preprocessed face WS values.
            Dim fwsv As FaceValues() = Nothing
            If meshFaceWSValues IsNot Nothing Then
                fwsv = meshFaceWSValues(meshNum)
            End If

            ' Same pattern for face true velocities: the entry for this mesh, or Nothing.
            Dim mfvs As Tuple(Of Vector2D, Vector2D)() = Nothing
            If meshFaceTrueVels IsNot Nothing Then
                mfvs = meshFaceTrueVels(meshNum)
            End If

            ' Same pattern for facepoint velocities, which feed the sloping render below.
            Dim mfpvs As FacePointVels() = Nothing
            If meshFPVels IsNot Nothing Then
                mfpvs = meshFPVels(meshNum)
            End If

            'Renders the velocities using the eight stencil method if specified.
            Render2D_8Stencil(slopingMap, fpvs, valueX, valueY, valueMagnitude, cwse, clipPixelDepths, fwsv, mfvs, mfpvs, True)

        Next
    End Sub

    ''' <summary>
    ''' Derives 1D velocity from cross-section flow and water surface. When _flowDistribution is
    ''' Nothing, nothing is computed and 1D points keep -9999.
    ''' </summary>
    Private Sub ComputeVelocityInternal1DFromFlow(xsFlows() As Single, xsWaterSurfaces() As Single, mps As RASGeometryMapPoints, clipDepths() As Single, velX() As Single, velY() As Single, velMag() As Single)
        ' Interpolation surfaces are processed in parallel.
        If _flowDistribution IsNot Nothing Then
            'Run the velocity computations in parallel
            Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface)
                                                  ' A new VelocityComputer1D per surface means no
                                                  ' computer instance is shared between the parallel
                                                  ' iterations.
                                                  Dim velComputer As New VelocityComputer1D(_flowDistribution, _XS, _XSIS)
                                                  ' UpdateXSIS is given this surface's ID with the
                                                  ' flow and WS rows before ComputeVelocity uses it on
                                                  ' the surface's map points.
                                                  velComputer.UpdateXSIS(interpSurface.ID, xsWaterSurfaces, xsFlows)
                                                  velComputer.ComputeVelocity(interpSurface.MapPoints, clipDepths, velMag, velX, velY)
                                              End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Adapter for velocity subsections keyed by cross-section ID in a dictionary. A missing ID
    ''' throws KeyNotFoundException when looked up.
    ''' </summary>
    Private Sub ComputeVelocityInternal1DFromVelocity(xsVelSubsections As Dictionary(Of Integer, Single()), mps As RASGeometryMapPoints, clipDepths() As Single, velX() As Single, velY() As Single, velMag() As Single)
        ComputeVelocityInternal1DFromVelocity(Function(idx) xsVelSubsections(idx), mps, clipDepths, velX, velY, velMag)
    End Sub

    ''' <summary>
    ''' Adapter for velocity subsections in a jagged array indexed directly by cross-section ID.
    ''' </summary>
    Private Sub ComputeVelocityInternal1DFromVelocity(xsVelSubsections As Single()(), mps As RASGeometryMapPoints, clipDepths() As Single, velX() As Single, velY() As Single, velMag() As Single)
        ComputeVelocityInternal1DFromVelocity(Function(idx) xsVelSubsections(idx), mps, clipDepths, velX, velY, velMag)
    End Sub

    ''' <summary>
    ''' Interpolates stored velocity between the upstream and downstream cross sections of each
    ''' surface. Each point's M value is converted to a station and averaged over subsections with
    ''' AveragedMValue. The two results are blended by mpt.Z, and the blend is split along the
    ''' stream direction.
    ''' </summary>
    Private Sub ComputeVelocityInternal1DFromVelocity(xsVelSubsections As Func(Of Integer, Single()), mps As RASGeometryMapPoints, clipDepths() As Single, velX() As Single, velY() As Single, velMag() As Single)
        Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface)
                                              ' The two bounding cross sections come from the
                                              ' interpolation-surface lookup by surface ID.
                                              Dim upstreamXsid = _XSIS.GetUpstreamXSID(interpSurface.ID)
                                              Dim downstreamXsid = _XSIS.GetDownstreamXSID(interpSurface.ID)

                                              Dim usVelSubs = xsVelSubsections(upstreamXsid)
                                              Dim dsVelSubs = xsVelSubsections(downstreamXsid)

                                              ' Station computers convert a point's M value into a
                                              ' station on each cross section for the averaging
                                              ' below.
                                              Dim mToStationUpstream = _XS.GetStationComputer(upstreamXsid)
                                              Dim mToStationDownstream = _XS.GetStationComputer(downstreamXsid)
                                              Utility.Parallel.SmartFor(interpSurface.MapPoints.Count, Sub(start, finish)
                                                                                                           For i = start To finish
                                                                                                               Dim mpt = interpSurface.MapPoints(i)
                                                                                                               ' Written as Not (<= 0) so that any depth that is
                                                                                                               ' not positive is skipped, including -9999. Skipped
                                                                                                               ' points keep their prior values.
                                                                                                               If Not (clipDepths(mpt.Index) <= 0) Then

                                                                                                                   Dim usAvgVel = _flowDistribution.AveragedMValue(upstreamXsid, mToStationUpstream(mpt.M), usVelSubs)
                                                                                                                   Dim dsAvgVel = _flowDistribution.AveragedMValue(downstreamXsid, mToStationDownstream(mpt.M), dsVelSubs)

                                                                                                                   ' Linear blend weighted by Z. Example: upstream 2.0,
                                                                                                                   ' downstream 1.0 and Z 0.25 give 2.0*0.25 + 1.0*0.75
                                                                                                                   ' = 1.25. Z = 1 takes the upstream value alone.
                                                                                                                   Dim intVel = usAvgVel * mpt.Z + dsAvgVel * (1 - mpt.Z)

                                                                                                                   ' Components are the blended speed times the stream
                                                                                                                   ' direction components. Example: speed 1.25 with
                                                                                                                   ' direction (0.6, 0.8) gives X 0.75 and Y 1.0.
                                                                                                                   Dim velX1 = intVel * mpt.StreamNX
                                                                                                                   Dim velY1 = intVel * mpt.StreamNY

                                                                                                                   velX(mpt.Index) = velX1
                                                                                                                   velY(mpt.Index) = velY1
                                                                                                                   ' The magnitude is the blended value itself, so a
                                                                                                                   ' negative blended velocity stays negative here.
                                                                                                                   velMag(mpt.Index) = intVel
                                                                                                               End If
                                                                                                           Next
                                                                                                       End Sub, 4000)
                                          End Sub)

    End Sub

End Class
End Namespace
