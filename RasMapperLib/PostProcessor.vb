' Builds and maintains a post-processing HDF file beside a hydraulic results file. It holds
' column-chunked copies of unsteady time series plus derived per-face and per-cross-section
' statistics. Public Ensure methods call Needs predicates that test the file's existence, compute
' timestamp, VERSION attribute and dataset presence, then run the matching Compute routines only
' for what is missing. The base pass transposes 1D, storage-area and 2D time series and records
' local minima and maxima for water-surface series. Later passes depend on it, and the 2D D·V and
' shear passes need the per-face hydraulic area, depth and radius datasets written first.
Imports Utility
Imports Utility.Progress

Public Class PostProcessor

    ''' <summary>
    ''' The first two of these names match the suffixes that IncreasingValuesDataset and
    ''' IncreasingInfoDataset append to a source dataset path.
    ''' </summary>
    Public Const sIncreasingValues As String = "Increasing Regions Values"
    Public Const sIncreasingInfo As String = "Increasing Regions Info"
    Public Const sIncreasingMinMaxWS As String = "Increasing Regions Min Max WS"

    ''' <summary>
    ''' _result supplies geometry, output folder, profile counts and flow distribution; _geometry is
    ''' taken from it once in the constructor.
    ''' </summary>
    Private _result As RASResults
    Private _geometry As RASGeometry

    ''' <summary>
    ''' _resName is the raw results HDF that every results reader and row cache opens; _filename is
    ''' the post-process HDF that every writer targets.
    ''' </summary>
    Private _resName As String
    Private _filename As String

    ''' <summary>
    ''' Per cross-section local extrema lists, loaded lazily by EnsureXSRegionsLoaded and kept for
    ''' the instance's lifetime; Nothing until then.
    ''' </summary>
    Private _XSRegions As List(Of RasMapperLib.ArrivalTime.LocalExtrema)()

    ''' <summary>
    ''' Written as the root VERSION attribute; NeedsBaseFileUpdate forces a full rebuild whenever
    ''' the stored value, after trimming, differs from this.
    ''' </summary>
    Private Const POSTPROCESS_VERSION As String = "1.0"

    Public Shared UseNewTransposeMethod As Boolean = True

    Public ReadOnly Property Filename() As String
        Get
            Return _filename
        End Get
    End Property

    Public Sub New(res As RASResults)
        _result = res
        _geometry = res.Geometry
        _resName = res.SourceFilename
        ' Full path of PostProcessing.hdf in the results output folder; fixed per instance, so all
        ' Ensure calls on one instance share one file.
        _filename = IO.Path.GetFullPath(IO.Path.Combine(_result.OutputFolder, "PostProcessing.hdf"))
    End Sub

    Public Sub EnsurePostProcessPopup()
        ' Runs the base build only when NeedsBaseFileUpdate reports the file missing, stale or of
        ' another version.
        EnsureIfPredicatePopup(Function() NeedsBaseFileUpdate(),
                               Sub(reporter) CreatePostProcessBase(reporter))
    End Sub

    Public Sub EnsurePostProcess(Optional reporter As Utility.Progress.ProgressReporter = Nothing)
        If reporter Is Nothing Then
            reporter = ProgressReporter.None
        End If
        ' Unlike the popup variant, the caller's reporter is passed through to the build.
        If NeedsBaseFileUpdate() Then
            CreatePostProcessBase(reporter)
        End If
    End Sub

    ''' <summary>
    ''' Ensures the base file, then adds dset only if it is absent, as a plain transpose without
    ''' extrema tables; popup only selects which base-build path runs.
    ''' </summary>
    Public Sub EnsureExists(dset As String, popup As Boolean)
        If popup Then
            EnsurePostProcessPopup()
        Else
            EnsurePostProcess()
        End If
        ' EnsurePostProcess never builds a file for steady results, so there may still be no file
        ' to add the dataset to.
        If IO.File.Exists(_filename) = False Then Exit Sub
        Using hdfPost As New H5Assist.VB.H5Reader(Filename)
            ' An existing dataset is kept as it is; its freshness rests only on the base-file
            ' check above.
            If hdfPost.ExistsAsDataset(dset) = True Then Exit Sub
        End Using
        ' EnsurePostProcess runs again inside this call, which does nothing once the base file is
        ' current.
        PostProcessWithVerticalChunking(dset, False)
    End Sub

    Public Sub EnsureMaxMinDVPopup()
        ' Non-unsteady results skip both the Needs checks and the compute.
        EnsureIfPredicatePopup(Function() _result.UnsteadyHydraulics AndAlso NeedsMaxMinDVorDVSq(True),
                               Sub(reporter) EnsureDV(reporter))
    End Sub

    ''' <summary>
    ''' Nothing happens for results that are not unsteady.
    ''' </summary>
    Public Sub EnsureDV(Optional reporter As Utility.Progress.ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = ProgressReporter.None
        If _result.UnsteadyHydraulics = False Then Exit Sub
        ' 2D goes first here and 1D first in EnsureDVSquared; each path ensures the base file on
        ' its own, so either order reaches the same state.
        EnsureMaxMinDVorDVSq2D(True, reporter)
        EnsureMaxMinDVorDVSq1D(True, reporter)
    End Sub

    Public Sub EnsureMaxMinDVSquaredPopup()
        EnsureIfPredicatePopup(Function() _result.UnsteadyHydraulics AndAlso NeedsMaxMinDVorDVSq(False),
                               Sub(reporter) EnsureDVSquared(reporter))
    End Sub

    Public Sub EnsureDVSquared(Optional reporter As Utility.Progress.ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = ProgressReporter.None
        If _result.UnsteadyHydraulics = False Then Exit Sub
        EnsureMaxMinDVorDVSq1D(False, reporter)
        EnsureMaxMinDVorDVSq2D(False, reporter)
    End Sub

    Public Sub EnsureShearPopup()
        ' Shear is only considered for unsteady results, and only when the base file, the 1D pair
        ' or any mesh's pair needs work.
        EnsureIfPredicatePopup(Function() _result.UnsteadyHydraulics AndAlso NeedsMaxMinShear(),
                               Sub(reporter) EnsureShear(reporter))
    End Sub

    Public Sub EnsureShear(Optional reporter As Utility.Progress.ProgressReporter = Nothing)
        If reporter Is Nothing Then
            reporter = ProgressReporter.None
        End If
        If _result.UnsteadyHydraulics = False Then Exit Sub
        ' The 1D pass rebuilds the base if needed; the 2D pass ensures hydraulic face properties
        ' first because 2D shear reads the hydraulic radius.
        EnsureMaxShear1D(reporter)
        EnsureMaxMinShear2D(reporter)
    End Sub

    Public Sub EnsureHydraulicFacePropertiesPopup()
        ' Any mesh missing hydraulic area, depth or radius triggers the computation.
        EnsureIfPredicatePopup(Function() NeedsHydrFaceProperties.Count > 0,
                               Sub(reporter) EnsureHydraulicFaceProperties(reporter))
    End Sub

    ''' <summary>
    ''' Computes hydraulic area, depth and radius for each 2D mesh that lacks any of them; no 2D
    ''' areas or no meshes means nothing to do.
    ''' </summary>
    Public Sub EnsureHydraulicFaceProperties(Optional reporter As Utility.Progress.ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = ProgressReporter.None
        Dim d2f As RASD2FlowArea = _geometry.D2FlowArea
        If d2f Is Nothing Then Exit Sub
        If d2f.Meshes.Count = 0 Then Exit Sub
        ' The base file must be current before per-mesh datasets are added, because a base rebuild
        ' deletes the file and would discard them.
        EnsurePostProcess(reporter)
        ' Only meshes lacking at least one of the three datasets are listed, and each listed mesh
        ' gets all three rewritten.
        Dim meshIIdxList As List(Of Integer) = NeedsHydrFaceProperties()
        If meshIIdxList.Count > 0 Then
            For Each meshIdx As Integer In meshIIdxList
                reporter.ReportMessage("Processing Hydraulic Properties for " & d2f.GetFeatureName(meshIdx))
                ComputePostProcessHydraulicFaceProperties(d2f, meshIdx, reporter)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Central implementation for EnsureMaxMinDVPopup,
    ''' EnsureMaxMinDVSquaredPopup and EnsureMaxMinShearPopup
    ''' </summary>
    Private Sub EnsureIfPredicatePopup(predicate As Func(Of Boolean), compute As Action(Of ProgressReporter))
        ' The predicate is evaluated once; nothing runs when it is False.
        Dim needed As Boolean = predicate()
        If needed = False Then Exit Sub


        If SharedData.IsHeadless() Then
            compute(ProgressReporter.None)
        Else
            compute(ProgressReporter.None)
        End If


    End Sub

    ''' <summary>
    ''' True when the post file must be rebuilt from scratch by CreatePostProcessBase.
    ''' </summary>
    Public Function NeedsBaseFileUpdate() As Boolean
        ' Steady results never use this file, so they never report a needed update.
        If _result.SteadyHydraulics = True Then Return False
        ' A missing folder or file means the base must be built.
        If IO.Directory.Exists(IO.Path.GetDirectoryName(_filename)) = False Then Return True
        If IO.File.Exists(_filename) = False Then Return True

        ' A compute time later than the file's last write means the results were recomputed after
        ' the file was made.
        If _result.GetBestAvailableComputeTimestamp > IO.File.GetLastWriteTime(_filename) Then Return True

        ' Any failure opening the file or reading its attribute is treated as needing a rebuild.
        Try
            Dim version As String = ""
            Using hdfPost As New H5Assist.VB.H5Reader(_filename)
                hdfPost.TryReadAttributeScalar("/", "VERSION", version)
            End Using

            ' Trim tolerates padding around the stored version text.
            If version.Trim <> POSTPROCESS_VERSION Then Return True
        Catch ex As Exception
            Return True
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the whole file: deletes it, writes VERSION, then transposes every available time
    ''' series. Derived per-mesh and per-XS datasets from earlier runs are lost, so their Needs
    ''' checks report them missing afterwards.
    ''' </summary>
    Private Sub CreatePostProcessBase(reporter As Utility.Progress.ProgressReporter)
        reporter.ReportMessage("Generating Time Series Post Process File ...")
        Dim dir As String = IO.Path.GetDirectoryName(_filename)
        If IO.Directory.Exists(dir) = False Then IO.Directory.CreateDirectory(dir)
        ' File.Delete does not throw when the file is absent, so a first build passes through
        ' here.
        IO.File.Delete(_filename)

        Dim sw As Stopwatch = Stopwatch.StartNew()
        Using hdfPost As New H5Assist.VB.H5Writer(_filename)
            ' The file is created here holding only VERSION; every later writer in this pass
            ' reopens it and adds datasets.
            hdfPost.WriteAttribute("/", "VERSION", POSTPROCESS_VERSION)
        End Using

        Dim total As Integer = 0
        If _geometry.XSInterpolationSurface.FeatureCount > 0 Then total += 3 'wd+flow
        If _geometry.StorageArea.FeatureCount > 0 Then total += 1
        Dim d2f As RASD2FlowArea = _result.Geometry.D2FlowArea
        Dim d2fCount As Integer = d2f.FeatureCount
        total += (2 * d2fCount)
        If _geometry.XSInterpolationSurface.FeatureCount > 0 Then
            Dim r As Utility.Progress.ProgressReporter
            ' The two 1D passes split the reporter into halves, starting at offsets 0 and 50, each
            ' with factor 0.5.
            r = reporter.WithProgressModifier(0, 0.5)
            reporter.ReportMessage("Writing 1D Data: Water-Surface")
            ' Water surface stores local-extrema tables (True), which ReadExtrema1D reads back
            ' later; flow is transposed only. A False return means the dataset was missing or the
            ' pass failed, and is reported as a warning, not an error.
            If PostProcessWithVerticalChunkingInternal("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface", True, r) = False Then
                reporter.ReportMessage("Warning: Unsteady XS Water-Surface dataset not found.")
            End If
            r = reporter.WithProgressModifier(50, 0.5)
            reporter.ReportMessage("Writing 1D Data: Flow")
            If PostProcessWithVerticalChunkingInternal("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow", False, r) = False Then
                reporter.ReportMessage("Warning: Unsteady XS Flow dataset not found.")
            End If
            If _result.UncertaintyAnalysis = True Then
                ' Uncertainty output is transposed only, with the unscaled reporter.
                If PostProcessWithVerticalChunkingInternal(RasMapperLib.Names.ResultsDatasets.Uncertainty.CrossSections, False, reporter) = False Then
                    reporter.ReportMessage("Warning: Uncertainty Analysis XS dataset not found.")
                End If
            End If
        End If


        If _geometry.StorageArea.FeatureCount > 0 Then
            reporter.ReportMessage("Writing SA Data: Water-Surface")
            ' Return values are ignored here, so a missing storage-area dataset produces no
            ' warning.
            PostProcessWithVerticalChunkingInternal("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface", True, reporter)
            reporter.ReportMessage("Writing SA Data: Inflow")
            PostProcessWithVerticalChunkingInternal("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Flow", False, reporter)
        End If

        ' Each mesh gets an equal share of the progress range, split in two. For example, with 4
        ' meshes, mesh 1 uses offset 25 for water surface and 37.5 for velocity, each with factor
        ' 0.125.
        For m As Integer = 0 To d2fCount - 1
            Dim r As Utility.Progress.ProgressReporter
            r = reporter.WithProgressModifier(100 * m / d2fCount, 0.5 / d2fCount)
            reporter.ReportMessage("Writing 2D Data: Water-Surface")
            ' Mesh water surface keeps local extrema; face velocity is transposed only.
            If PostProcessWithVerticalChunkingInternal(RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(d2f.GetFeatureName(m)), True, r) = False Then
                reporter.ReportMessage("Warning: 2D Water-Surface dataset not found.")
            End If
            r = reporter.WithProgressModifier(100 * m / d2fCount + 50 / d2fCount, 0.5 / d2fCount)
            reporter.ReportMessage("Writing 2D Data: Velocity")
            If PostProcessWithVerticalChunkingInternal(RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(d2f.GetFeatureName(m)), False, r) = False Then
                reporter.ReportMessage("Warning: 2D Face-Velocity dataset not found.")
            End If
        Next

        sw.Stop()
        reporter.ReportMessage("Time Series Post Process file generated [" & Format(sw.ElapsedMilliseconds, "") & " ms]")
    End Sub

    ''' <summary>
    ''' Returns indices of meshes whose hydraulic area, depth or radius dataset is absent. With no
    ''' 2D areas the list is empty. With no post file every feature index is returned, so 3 areas
    ''' give {0,1,2}.
    ''' </summary>
    Private Function NeedsHydrFaceProperties() As List(Of Integer)
        Dim meshList As New List(Of Integer)
        Dim flowAreas As RASD2FlowArea = _geometry.D2FlowArea
        If flowAreas Is Nothing Then Return meshList
        If flowAreas.FeatureCount = 0 Then Return meshList

        If IO.File.Exists(_filename) = False Then
            Return Enumerable.Range(0, flowAreas.FeatureCount).ToList
        End If

        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            For m As Integer = 0 To flowAreas.Meshes.Count - 1
                Dim mFV2D As MeshFV2D = flowAreas.Meshes(m)
                Dim name As String = flowAreas.GetFeatureName(m)

                Dim hydAreaDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicArea(name)
                Dim hydDepthDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicDepth(name)
                Dim hydRadiusDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicRadius(name)

                ' A mesh is listed if any one of the three is missing.
                If hdfPost.ExistsAsDataset(hydAreaDsetName) = False OrElse hdfPost.ExistsAsDataset(hydDepthDsetName) = False OrElse hdfPost.ExistsAsDataset(hydRadiusDsetName) = False Then
                    meshList.Add(m)
                End If
            Next
        End Using

        Return meshList
    End Function

    ''' <summary>
    ''' For one mesh, writes three time-by-face tables with one row per result profile: hydraulic
    ''' area, hydraulic depth (area / top width) and hydraulic radius (area / wetted perimeter).
    ''' Each comes from the face water surfaces and the face area and perimeter tables.
    ''' </summary>
    Private Sub ComputePostProcessHydraulicFaceProperties(d2f As RASD2FlowArea, meshIdx As Integer, reporter As Utility.Progress.ProgressReporter)
        Dim mFV As MeshFV2D = d2f.Meshes(meshIdx)
        Dim areaName As String = d2f.GetFeatureName(meshIdx)


        Dim hydAreaDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicArea(areaName)
        Dim hydDepthDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicDepth(areaName)
        Dim hydRadiusDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicRadius(areaName)

        Dim nT As Integer = _result.ProfileCount
        ' Rows per HDF chunk, chosen for a 4 MB budget of 4-byte values across FaceCount columns.
        Dim blockSize As Integer = H5Assist.VB.H5Reader.RowChunkSize(nT, mFV.FaceCount, 4 * 1024 * 1024, 4)

        Using hdfPost As New H5Assist.VB.H5Writer(_filename)
            ' Old copies are deleted so the extendible datasets start empty and end with exactly
            ' nT rows.
            If hdfPost.ExistsAsDataset(hydAreaDsetName) Then hdfPost.Delete(hydAreaDsetName)
            If hdfPost.ExistsAsDataset(hydDepthDsetName) Then hdfPost.Delete(hydDepthDsetName)
            If hdfPost.ExistsAsDataset(hydRadiusDsetName) Then hdfPost.Delete(hydRadiusDsetName)

            hdfPost.Create2dExtendibleDataset(hydAreaDsetName, GetType(Single), blockSize, mFV.FaceCount)
            hdfPost.Create2dExtendibleDataset(hydDepthDsetName, GetType(Single), blockSize, mFV.FaceCount)
            hdfPost.Create2dExtendibleDataset(hydRadiusDsetName, GetType(Single), blockSize, mFV.FaceCount)


            Dim afTables As List(Of Point2DCollection) = d2f.ReadFaceAreaTables(areaName)
            Dim pmTables As List(Of Point2DCollection) = d2f.ReadFacePerimeterTables(areaName)
            ' Face lengths are fixed geometry, computed once outside the time loop.
            Dim faceLengths(mFV.FaceCount - 1) As Single
            ' These 1 x FaceCount buffers are reused for every time step; AddRows appends each one
            ' before the next step overwrites it.
            Dim hydAreas(0, mFV.FaceCount - 1) As Single
            Dim hydDepths(0, mFV.FaceCount - 1) As Single
            Dim hydRadii(0, mFV.FaceCount - 1) As Single
            For m As Integer = 0 To mFV.FaceCount - 1
                faceLengths(m) = mFV.PointsOnFace(m).ComputeLength
            Next

            ' Reads water-surface rows from the raw results file, one profile at a time.
            Dim faceWSResultsCache As New H5Assist.Caching.VB.H5RowCache(Of Single)(_resName)
            Dim wsDsetName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(areaName)
            For m As Integer = 0 To nT - 1
                Dim faceWS() As Single = faceWSResultsCache.EnsureGetRow(wsDsetName, m)
                ' Each face index is written by exactly one worker, so the shared buffers are
                ' filled without locking.
                Utility.Parallel.SmartFor(mFV.FaceCount,
                    Sub(start, finish)
                        For f As Integer = start To finish
                            Dim faceWaterSurface As RasMapperLib.Mesh.FaceValues = mFV.ComputeFaceWaterSurfaces(f, faceWS)
                            ' Faces that are not hydraulically connected get zero for all three
                            ' values, so every row stays full width.
                            If faceWaterSurface.IsHydraulicallyConnected = False Then
                                hydAreas(0, f) = 0
                                hydDepths(0, f) = 0
                                hydRadii(0, f) = 0
                            Else
                                ' ValueA supplies the elevation used for the area, top-width and
                                ' perimeter lookups.
                                Dim ws As Single = faceWaterSurface.ValueA
                                Dim afTable As Point2DCollection = afTables(f)
                                Dim pmTable As Point2DCollection = pmTables(f)
                                Dim flowArea As Single
                                Dim topWidth As Single
                                mFV.ComputeFaceAreaAndTopWidth(ws, faceLengths(f), afTable, flowArea, topWidth)
                                Dim perimeter As Single = mFV.ComputeFacePerimeter(ws, pmTable)
                                hydAreas(0, f) = flowArea
                                ' Depth and radius are ratios of the same flow area. For example,
                                ' area 12 with top width 4 and perimeter 6 gives depth 3 and
                                ' radius 2.
                                hydDepths(0, f) = flowArea / topWidth
                                hydRadii(0, f) = flowArea / perimeter
                            End If
                        Next
                    End Sub, 4000)
                hdfPost.AddRows(hydAreaDsetName, hydAreas)
                hdfPost.AddRows(hydDepthDsetName, hydDepths)
                hdfPost.AddRows(hydRadiusDsetName, hydRadii)
                ' Progress is the fraction of profiles written; for example, m = 49 of 200
                ' profiles reports 25.
                reporter.ReportProgress(100 * (m + 1) / nT)
            Next
        End Using

    End Sub

    ''' <summary>
    ''' The base check comes first: a needed rebuild means everything is needed, and
    ''' short-circuiting there keeps the later checks from opening a post file that may not exist.
    ''' </summary>
    Private Function NeedsMaxMinDVorDVSq(isDV As Boolean) As Boolean
        If NeedsBaseFileUpdate() Then Return True
        If NeedsMaxMinDVorDVSq1D(isDV) Then Return True
        If NeedsHydrFaceProperties().Count > 0 Then Return True
        If NeedsMaxMinDVorDVSq2D(isDV).Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The base file is rebuilt first because both the 1D check and the writer open it.
    ''' </summary>
    Private Sub EnsureMaxMinDVorDVSq1D(isDV As Boolean, reporter As Utility.Progress.ProgressReporter)
        If NeedsBaseFileUpdate() Then CreatePostProcessBase(reporter)
        If NeedsMaxMinDVorDVSq1D(isDV) Then ComputePostProcessMaxMinDVorDVSq1D(isDV, reporter)
    End Sub
    ''' <summary>
    ''' True when cross sections exist and either the base needs rebuilding or the max or min
    ''' dataset for the chosen quantity is missing; with no cross sections there is nothing to
    ''' compute.
    ''' </summary>
    Private Function NeedsMaxMinDVorDVSq1D(isDV As Boolean) As Boolean
        Dim xsTable As RASXS = _geometry.XS
        If xsTable Is Nothing Then Return False
        If xsTable.FeatureCount = 0 Then Return False
        If NeedsBaseFileUpdate() Then Return True

        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            Dim minDVDset As String = ""
            Dim maxDVDset As String = ""
            If isDV Then
                maxDVDset = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MaxDV
                minDVDset = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MinDV
            Else
                maxDVDset = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MaxDVSq
                minDVDset = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MinDVSq
            End If
            ' Both datasets must be present; one alone still triggers recomputation of the pair.
            If hdfPost.ExistsAsDataset(maxDVDset) AndAlso hdfPost.ExistsAsDataset(minDVDset) Then Return False
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Scans every profile and computes D·V (or D·V²) per flow-distribution subsection at each
    ''' cross section from that profile's water surface and flow. It keeps running per-subsection
    ''' maxima and minima, then writes both as numXS by max-subsection-count arrays.
    ''' </summary>
    Private Sub ComputePostProcessMaxMinDVorDVSq1D(isDV As Boolean, reporter As Utility.Progress.ProgressReporter)
        Dim sTitle As String
        If isDV Then sTitle = "Max/Min D*V" Else sTitle = "Max/Min D*V^2"
        reporter.ReportMessage("Processing " & sTitle & " for 1D areas")
        Dim xsTable As RASXS = _result.Geometry.XS
        Dim xsiTable As RASXSInterpolationSurface = _result.Geometry.XSInterpolationSurface
        Dim flowName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
        Dim wsName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
        Dim fdata As Render.FlowDistributionData = _result.FlowDistribution

        Dim numXS As Integer = xsTable.FeatureCount
        If numXS = 0 Then Exit Sub
        ' Jagged per cross section, because subsection counts can differ; each row is sized from
        ' the first profile's result.
        Dim profiles(numXS - 1)() As Single
        Dim profilesMin(numXS - 1)() As Single

        Dim wsvCache As New H5Assist.Caching.VB.H5RowCache(Of Single)(_resName)
        ' Uses ProfileNames.Count as the number of time rows read from the results file.
        Dim nT As Integer = _result.ProfileNames.Count
        For t As Integer = 0 To nT - 1
            Dim profileWS() As Single = wsvCache.EnsureGetRow(wsName, t)
            Dim profileFlow() As Single = wsvCache.EnsureGetRow(flowName, t)
            For x As Integer = 0 To numXS - 1
                ' Interpolation data for this water surface is computed first, then reused for the
                ' subsection values.
                Dim di As RasMapperLib.Render.FlowDistributionData.WSInterpData = fdata.ComputeWSInterpData(x, profileWS(x))
                Dim dvs() As Single = Nothing
                If isDV Then dvs = fdata.ComputeDVAlongSubsections(x, di, profileFlow(x)) Else dvs = fdata.ComputeDVSqAlongSubsections(x, di, profileFlow(x))
                ' Max entries start at zero, so a stored maximum is never below zero; min entries
                ' start at Single.MaxValue as a not-yet-seen marker. Each cross section must
                ' return the same subsection count for every profile, since its arrays are sized
                ' only once.
                If profiles(x) Is Nothing Then ReDim profiles(x)(dvs.Count - 1)
                If profilesMin(x) Is Nothing Then
                    ReDim profilesMin(x)(dvs.Count - 1)
                    For s As Integer = 0 To dvs.Count - 1
                        profilesMin(x)(s) = Single.MaxValue
                    Next
                End If
                For s As Integer = 0 To dvs.Count - 1
                    Dim dv As Single = dvs(s)
                    If dv > profiles(x)(s) Then profiles(x)(s) = dv
                    If dv < profilesMin(x)(s) Then profilesMin(x)(s) = dv
                Next
            Next
            reporter.ReportProgress(100 * (t + 1) / nT)
        Next

        Dim maxDVDset As String = ""
        Dim minDVDset As String = ""
        If isDV Then
            maxDVDset = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MaxDV
            minDVDset = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MinDV
        Else
            maxDVDset = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MaxDVSq
            minDVDset = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MinDVSq
        End If

        ' Output width is the largest subsection count, and shorter rows are padded with zeros.
        ' For example, counts {3,5} give a 2 x 5 array whose first row ends in two zeros.
        Dim m As Integer = profiles.Max(Function(arr) arr.Count)
        Dim ProfileArray(numXS - 1, m - 1) As Single
        Dim ProfileArrayMin(numXS - 1, m - 1) As Single
        For x As Integer = 0 To profiles.Count - 1
            Dim p1() As Single = profiles(x)
            Dim p2() As Single = profilesMin(x)
            For xx As Integer = 0 To p1.Count - 1
                ProfileArray(x, xx) = p1(xx)
                ' A minimum still at the marker is left at the array default of 0.
                If p2(xx) <> Single.MaxValue Then ProfileArrayMin(x, xx) = p2(xx)
            Next
        Next


        ' Existing datasets are deleted first so WriteArray creates them at the current shape.
        Using hdfPost As New H5Assist.VB.H5Writer(_filename)
            If hdfPost.ExistsAsDataset(maxDVDset) Then hdfPost.Delete(maxDVDset)
            If hdfPost.ExistsAsDataset(minDVDset) Then hdfPost.Delete(minDVDset)
            hdfPost.WriteArray(maxDVDset, ProfileArray)
            hdfPost.WriteArray(minDVDset, ProfileArrayMin)
        End Using

    End Sub

    ''' <summary>
    ''' Ensures hydraulic face properties, and through them the base file, then computes D·V or D·V²
    ''' only for meshes lacking the max or the min dataset.
    ''' </summary>
    Private Sub EnsureMaxMinDVorDVSq2D(doDV As Boolean, reporter As Utility.Progress.ProgressReporter)
        Dim d2f As RASD2FlowArea = _geometry.D2FlowArea
        If d2f Is Nothing Then Exit Sub
        If d2f.Meshes.Count = 0 Then Exit Sub
        ' Must come before the reader below: it creates or refreshes the post file and writes the
        ' hydraulic-depth datasets that ComputeMaxMinDVorSq requires.
        EnsureHydraulicFaceProperties(reporter)
        Dim meshIdxList As New List(Of Integer)

        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            For m As Integer = 0 To d2f.Meshes.Count - 1
                Dim mFV As MeshFV2D = d2f.Mesh(m)
                Dim name As String = d2f.GetFeatureName(m)
                Dim maxArea As String = ""
                Dim minArea As String = ""
                If doDV Then
                    maxArea = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxDV(name)
                    minArea = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinDV(name)
                Else
                    maxArea = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxDVSq(name)
                    minArea = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinDVSq(name)
                End If

                ' A mesh is recomputed when either of its two datasets is absent.
                If hdfPost.ExistsAsDataset(maxArea) = False OrElse hdfPost.ExistsAsDataset(minArea) = False Then
                    meshIdxList.Add(m)
                End If
            Next
        End Using

        Dim velDV As String = ""
        If doDV Then
            ' Label for the progress message only; the same label covers both the max and the min
            ' output.
            velDV = "Max DV"
        Else
            velDV = "Max DV-Squared"
        End If

        For Each meshI In meshIdxList
            reporter.ReportMessage("Processing " & velDV & " for " & d2f.GetFeatureName(meshI))
            ComputeMaxMinDVorSq(d2f, meshI, doDV, reporter)
        Next
    End Sub

    ''' <summary>
    ''' Returns mesh indices missing the max or min dataset for the chosen quantity. It requires the
    ''' post file to exist; NeedsMaxMinDVorDVSq meets that by checking the base file first.
    ''' </summary>
    Private Function NeedsMaxMinDVorDVSq2D(doDV As Boolean) As List(Of Integer)
        Dim meshList As New List(Of Integer)
        Dim flowAreas As RASD2FlowArea = _geometry.D2FlowArea
        If flowAreas Is Nothing Then Return meshList
        If flowAreas.Meshes.Count = 0 Then Return meshList
        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            For m As Integer = 0 To flowAreas.Meshes.Count - 1
                Dim mFV2D As MeshFV2D = flowAreas.Meshes(m)
                Dim name As String = flowAreas.GetFeatureName(m)
                Dim maxArea As String = ""
                Dim minArea As String = ""
                If doDV Then
                    maxArea = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxDV(name)
                    minArea = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinDV(name)
                Else
                    maxArea = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxDVSq(name)
                    minArea = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinDVSq(name)
                End If

                If hdfPost.ExistsAsDataset(maxArea) = False OrElse hdfPost.ExistsAsDataset(minArea) = False Then
                    meshList.Add(m)
                End If
            Next
        End Using

        Return meshList
    End Function

    ''' <summary>
    ''' For one mesh, tracks per-face max and min of |v|·D (or |v|²·D) over all profiles and writes
    ''' both as 1 x FaceCount arrays. Here v is the average of the two end face-point velocities and
    ''' D is the stored hydraulic depth.
    ''' </summary>
    Private Sub ComputeMaxMinDVorSq(d2f As RASD2FlowArea, meshIdx As Integer, doDV As Boolean, reporter As Utility.Progress.ProgressReporter)
        Dim mFV As MeshFV2D = d2f.Meshes(meshIdx)
        Dim areaName As String = d2f.GetFeatureName(meshIdx)
        ' The velocity reconstruction below needs this mesh state prepared first.
        mFV.EnsureVelocityComputesReady()

        Dim velName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(areaName)
        Dim wsName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(areaName)
        Dim hydDepthName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicDepth(areaName)

        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            ' Hydraulic depth comes from the face-properties pass; without it the method throws
            ' instead of computing.
            If hdfPost.ExistsAsDataset(hydDepthName) = False Then Throw New Exception("Post-process file doesn't have the required datasets: Needs Hydraulic Depth")
        End Using

        Dim maxDV(0, mFV.FaceCount - 1) As Single
        Dim minDV(0, mFV.FaceCount - 1) As Single
        For f As Integer = 0 To mFV.FaceCount - 1
            ' Single.MaxValue marks faces not yet seen; max entries start at zero.
            minDV(0, f) = Single.MaxValue
        Next

        Dim velCache As New H5Assist.Caching.VB.H5RowCache(Of Single)(_resName)
        ' Raw velocity and water surface come from the results file and hydraulic depth from the
        ' post file, all read for the same profile t.
        Dim hydDepthCache As New H5Assist.Caching.VB.H5RowCache(Of Single)(_filename)
        Dim nT As Integer = _result.ProfileCount

        For t As Integer = 0 To nT - 1
            Dim fv() As Single = velCache.EnsureGetRow(velName, t)
            Dim fws() As Single = velCache.EnsureGetRow(wsName, t)
            Dim hydDepths() As Single = hydDepthCache.EnsureGetRow(hydDepthName, t)

            ' Water surfaces for all faces are computed first, because the least-squares
            ' face-point velocities take the whole array.
            Dim faceWSelev(mFV.FaceCount - 1) As RasMapperLib.Mesh.FaceValues
            Utility.Parallel.SmartFor(mFV.FaceCount,
                      Sub(start, finish)
                          For f As Integer = start To finish
                              faceWSelev(f) = mFV.ComputeFaceWaterSurfaces(f, fws)
                          Next
                      End Sub, 100)

            Dim wsS As RasMapperLib.Mesh.FacePointVels() = mFV.ComputeSlopingFacepointVelocities_LeastSquares(
                fv, faceWSelev
            )

            Utility.Parallel.SmartFor(mFV.FaceCount,
                    Sub(start, finish)
                        For f As Integer = start To finish
                            Dim fwsI As RasMapperLib.Mesh.FaceValues = faceWSelev(f)
                            If fwsI.IsHydraulicallyConnected = True Then
                                Dim fi As RasMapperLib.Mesh.Face = mFV.Faces(f)
                                Dim ca As RasMapperLib.Mesh.Cell = mFV.Cell(fi.cellA)
                                Dim fpA As RasMapperLib.Mesh.FacePoint = mFV.FacePoints(fi.fpA)
                                Dim fpB As RasMapperLib.Mesh.FacePoint = mFV.FacePoints(fi.fpB)
                                ' Each face point stores one velocity per adjoining face;
                                ' IndexOf(f) picks the entry for this face at each end, and the
                                ' two are averaged. For example, end velocities (2,0) and (0,2)
                                ' average to (1,1), magnitude about 1.414.
                                Dim cvel1 As RasMapperLib.Mesh.Vector2D = wsS(fi.fpA).Velocity(fpA.Faces.IndexOf(f))
                                Dim cvel2 As RasMapperLib.Mesh.Vector2D = wsS(fi.fpB).Velocity(fpB.Faces.IndexOf(f))
                                Dim avg As New RasMapperLib.Mesh.Vector2D((cvel1.X + cvel2.X) / 2.0F, (cvel1.Y + cvel2.Y) / 2.0F)
                                Dim hydDepth As Single = hydDepths(f)
                                Dim mag As Single = avg.Magnitude
                                Dim Dv As Single
                                If doDV Then
                                    ' For example, magnitude 1.5 and depth 2 give 3 for D·V and
                                    ' 4.5 for D·V².
                                    Dv = mag * hydDepth
                                Else
                                    Dv = (mag * mag) * hydDepth
                                End If
                                ' Only connected faces update, so a face never connected keeps max
                                ' 0.
                                If Dv > maxDV(0, f) Then maxDV(0, f) = Dv
                                If Dv < minDV(0, f) Then minDV(0, f) = Dv
                            End If
                        Next
                    End Sub, 4000)

            reporter.ReportProgress(100 * (t + 1) / nT)
        Next

        For f As Integer = 0 To mFV.FaceCount - 1
            ' Faces never connected still hold the marker, which is replaced by 0 so the output
            ' contains no Single.MaxValue entries.
            If minDV(0, f) = Single.MaxValue Then minDV(0, f) = 0
        Next
        Dim maxDVSqDset As String = ""
        Dim minDVSqDset As String = ""
        If doDV Then
            maxDVSqDset = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxDV(areaName)
            minDVSqDset = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinDV(areaName)
        Else
            maxDVSqDset = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxDVSq(areaName)
            minDVSqDset = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinDVSq(areaName)
        End If

        Using hdfPost As New H5Assist.VB.H5Writer(_filename)
            If hdfPost.ExistsAsDataset(maxDVSqDset) Then hdfPost.Delete(maxDVSqDset)
            If hdfPost.ExistsAsDataset(minDVSqDset) Then hdfPost.Delete(minDVSqDset)
            hdfPost.WriteArray(maxDVSqDset, maxDV)
            hdfPost.WriteArray(minDVSqDset, minDV)
        End Using
    End Sub

    ''' <summary>
    ''' The base check comes first, so the later checks only run against a current file.
    ''' </summary>
    Private Function NeedsMaxMinShear() As Boolean
        If NeedsBaseFileUpdate() Then Return True
        If NeedsMaxShear1D() Then Return True
        If NeedsMaxMinShear2D().Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the base file when needed, then computes 1D shear only if the max or min dataset is
    ''' missing.
    ''' </summary>
    Private Sub EnsureMaxShear1D(reporter As Utility.Progress.ProgressReporter)
        If NeedsBaseFileUpdate() Then CreatePostProcessBase(reporter)
        If NeedsMaxShear1D() Then
            reporter.ReportMessage("Processing Max/Min Shear for 1D areas")
            ComputeMaxMinShear1D(reporter)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as NeedsMaxMinDVorDVSq1D: no cross sections means False, a needed rebuild means
    ''' True, otherwise True unless both shear datasets exist.
    ''' </summary>
    Private Function NeedsMaxShear1D() As Boolean
        Dim xsTable As RASXS = _geometry.XS
        If xsTable Is Nothing Then Return False
        If xsTable.FeatureCount = 0 Then Return False
        If NeedsBaseFileUpdate() Then Return True
        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            If hdfPost.ExistsAsDataset(RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MaxShear) AndAlso
                hdfPost.ExistsAsDataset(RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MinShear) Then Return False
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Same accumulation as the 1D D·V pass, but each value is subsection shear from
    ''' ComputeShearAlongSubsections, which receives the profile's flow squared.
    ''' </summary>
    Private Sub ComputeMaxMinShear1D(reporter As Utility.Progress.ProgressReporter)
        Dim xsTable As RASXS = _result.Geometry.XS
        Dim xsiTable As RASXSInterpolationSurface = _result.Geometry.XSInterpolationSurface
        Dim flowName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
        Dim wsName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
        Dim fdata As Render.FlowDistributionData = _result.FlowDistribution

        Dim numXS As Integer = xsTable.FeatureCount
        If numXS = 0 Then Exit Sub
        Dim profiles(numXS - 1)() As Single
        Dim profilesMin(numXS - 1)() As Single

        ' Here the time count is ProfileCount.
        Dim nT As Integer = _result.ProfileCount
        Dim wsvCache As New H5Assist.Caching.VB.H5RowCache(Of Single)(_resName)

        For t As Integer = 0 To nT - 1
            Dim profileWS() As Single = wsvCache.EnsureGetRow(wsName, t)
            Dim profileFlow() As Single = wsvCache.EnsureGetRow(flowName, t)
            For x As Integer = 0 To numXS - 1
                Dim di As RasMapperLib.Render.FlowDistributionData.WSInterpData = fdata.ComputeWSInterpData(x, profileWS(x))
                Dim shears() As Single = fdata.ComputeShearAlongSubsections(x, di, profileFlow(x) * profileFlow(x))
                ' Max starts at zero and min at Single.MaxValue, and each cross section must keep
                ' a fixed subsection count across profiles.
                If profiles(x) Is Nothing Then ReDim profiles(x)(shears.Count - 1)
                If profilesMin(x) Is Nothing Then
                    ReDim profilesMin(x)(shears.Count - 1)
                    For s As Integer = 0 To shears.Count - 1
                        profilesMin(x)(s) = Single.MaxValue
                    Next
                End If
                For s As Integer = 0 To shears.Count - 1
                    Dim shear As Single = shears(s)
                    If shear > profiles(x)(s) Then profiles(x)(s) = shear
                    If shear < profilesMin(x)(s) Then profilesMin(x)(s) = shear
                Next
            Next
            reporter.ReportProgress(100 * (t + 1) / nT)
        Next

        Dim maxProfileDset As String = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MaxShear
        Dim minProfileDset As String = RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MinShear

        ' Output width is the largest subsection count; shorter rows and unseen minima stay 0.
        Dim m As Integer = profiles.Max(Function(arr) arr.Count)
        Dim ProfileArray(numXS - 1, m - 1) As Single
        Dim ProfileArrayMin(numXS - 1, m - 1) As Single
        For x As Integer = 0 To profiles.Count - 1
            Dim p1() As Single = profiles(x)
            Dim p2() As Single = profilesMin(x)
            For y As Integer = 0 To p1.Count - 1
                ProfileArray(x, y) = p1(y)
                If p2(y) <> Single.MaxValue Then ProfileArrayMin(x, y) = p2(y)
            Next
        Next


        Using hdfPost As New H5Assist.VB.H5Writer(_filename)
            If hdfPost.ExistsAsDataset(maxProfileDset) Then hdfPost.Delete(maxProfileDset)
            If hdfPost.ExistsAsDataset(minProfileDset) Then hdfPost.Delete(minProfileDset)
            hdfPost.WriteArray(maxProfileDset, ProfileArray)
            hdfPost.WriteArray(minProfileDset, ProfileArrayMin)
        End Using

    End Sub

    ''' <summary>
    ''' Face properties come first because shear reads hydraulic radius; then only the meshes listed
    ''' by NeedsMaxMinShear2D are computed.
    ''' </summary>
    Private Sub EnsureMaxMinShear2D(reporter As Utility.Progress.ProgressReporter)
        Dim d2f As RASD2FlowArea = _geometry.D2FlowArea
        If d2f Is Nothing Then Exit Sub
        If d2f.Meshes.Count = 0 Then Exit Sub
        EnsureHydraulicFaceProperties(reporter)
        Dim meshList As List(Of Integer) = NeedsMaxMinShear2D()
        For Each meshI In meshList
            reporter.ReportMessage("Processing Max/Min Shear for " & d2f.GetFeatureName(meshI))
            ComputeMaxMinShear2D(d2f, meshI, reporter)
        Next
    End Sub

    ''' <summary>
    ''' When any mesh lacks face properties, every mesh index is returned, so 3 meshes give {0,1,2}.
    ''' Otherwise only meshes missing the max or the min shear dataset are returned.
    ''' </summary>
    Private Function NeedsMaxMinShear2D() As List(Of Integer)
        Dim meshList As New List(Of Integer)
        Dim d2f As RASD2FlowArea = _geometry.D2FlowArea
        If d2f Is Nothing Then Return meshList
        If d2f.Meshes.Count = 0 Then Return meshList
        If NeedsHydrFaceProperties().Count > 0 Then Return Enumerable.Range(0, d2f.MeshCount).ToList
        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            For m As Integer = 0 To d2f.Meshes.Count - 1
                Dim mFV2D As MeshFV2D = d2f.Meshes(m)
                Dim name As String = d2f.GetFeatureName(m)
                Dim maxDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxShear(name)
                Dim minDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinShear(name)
                If hdfPost.ExistsAsDataset(maxDsetName) = False OrElse hdfPost.ExistsAsDataset(minDsetName) = False Then
                    meshList.Add(m)
                End If
            Next
        End Using

        Return meshList
    End Function

    ''' <summary>
    ''' For one mesh, each profile goes through sloping water-surface face factors, least-squares
    ''' face-point velocities and true face velocities. Face shear then comes from those velocities,
    ''' the face Manning values and the stored hydraulic radius. Per-face magnitudes feed a running
    ''' max and min, written as 1 x FaceCount arrays.
    ''' </summary>
    Private Sub ComputeMaxMinShear2D(d2f As RASD2FlowArea, meshIdx As Integer, reporter As Utility.Progress.ProgressReporter)

        Dim mFV As MeshFV2D = d2f.Mesh(meshIdx)
        Dim areaName As String = d2f.GetFeatureName(meshIdx)
        mFV.EnsureVelocityComputesReady()

        Dim velDsetName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(areaName)
        Dim wsDsetName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(areaName)
        Dim hydRadiusDsetName As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicRadius(areaName)

        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            ' Hydraulic radius must exist from the face-properties pass; otherwise the method
            ' throws.
            If hdfPost.ExistsAsDataset(hydRadiusDsetName) = False Then Throw New Exception("Post-process file doesn't have the required datasets: Needs Hydraulic Radius")
        End Using

        Dim shearMaxs(0, mFV.FaceCount - 1) As Single
        Dim shearMins(0, mFV.FaceCount - 1) As Single
        For f As Integer = 0 To mFV.FaceCount - 1
            ' Min starts at Single.MaxValue and max at zero.
            shearMins(0, f) = Single.MaxValue
        Next

        Dim faceWSResultsCache As New H5Assist.Caching.VB.H5RowCache(Of Single)(_resName)
        ' Velocity and water-surface rows come from the results file and hydraulic-radius rows
        ' from the post file, all for the same profile t.
        Dim faceHrCache As New H5Assist.Caching.VB.H5RowCache(Of Single)(_filename)

        Dim nT As Integer = _result.ProfileCount
        ' Manning values are fixed per face, so they are read once for all profiles.
        Dim tBl() As Single = d2f.ReadFaceMannValues(areaName)
        For t As Integer = 0 To nT - 1
            Dim fv() As Single = faceWSResultsCache.EnsureGetRow(velDsetName, t)
            Dim fWS() As Single = faceWSResultsCache.EnsureGetRow(wsDsetName, t)
            Dim fHr() As Single = faceHrCache.EnsureGetRow(hydRadiusDsetName, t)

            Dim faceSlopingFactors() As RasMapperLib.Mesh.FaceValues = RasMapperLib.Render.SlopingFactors.ComputeSlopingWSFaceFactors(mFV, fWS)
            Dim facePtVels As RasMapperLib.Mesh.FacePointVels() = mFV.ComputeSlopingFacepointVelocities_LeastSquares(fv, faceSlopingFactors)
            Dim faceVels As RasMapperLib.Mesh.Vector2D() = mFV.ComputeFaceTrueVelocities(faceSlopingFactors, facePtVels)
            Dim faceShear As RasMapperLib.Mesh.Vector2D() = mFV.ComputeFaceTrueShear(faceVels, tBl, fHr)
            ' Magnitudes are computed once per profile, so the parallel loop below only compares
            ' and stores.
            Dim faceShearMag() As Single = faceShear.Select(Function(vec) CSng(vec.Magnitude)).ToArray

            Utility.Parallel.SmartFor(mFV.FaceCount,
                      Sub(start, finish)
                          ' Every face is compared on every profile, and each index is touched by
                          ' one worker only.
                          For f As Integer = start To finish
                              Dim shear As Single = faceShearMag(f)
                              If shear > shearMaxs(0, f) Then shearMaxs(0, f) = shear
                              If shear < shearMins(0, f) Then shearMins(0, f) = shear
                          Next
                      End Sub, 4000)

            reporter.ReportProgress(100 * (t + 1) / nT)
        Next

        Dim maxDv2Dset As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxShear(areaName)
        Dim minDv2Dset As String = RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinShear(areaName)

        Using hdfPost As New H5Assist.VB.H5Writer(_filename)
            If hdfPost.ExistsAsDataset(maxDv2Dset) Then hdfPost.Delete(maxDv2Dset)
            If hdfPost.ExistsAsDataset(minDv2Dset) Then hdfPost.Delete(minDv2Dset)
            hdfPost.WriteArray(maxDv2Dset, shearMaxs)
            hdfPost.WriteArray(minDv2Dset, shearMins)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a separate post file for another results file, in a folder named after it. It runs
    ''' the same 1D and 2D transposes as the base pass, but writes no VERSION and no derived
    ''' datasets.
    ''' </summary>
    Public Sub EnsureChildPostProcess(resultsFile As String)
        Dim unsteadyPostPath As String = GetChildPostProcessFilename(resultsFile)
        Dim dir As String = IO.Path.GetDirectoryName(unsteadyPostPath)
        If IO.Directory.Exists(dir) = False Then IO.Directory.CreateDirectory(dir)

        ' An existing child file is reused as it is, with no timestamp or version check.
        If IO.File.Exists(unsteadyPostPath) Then Exit Sub

        Dim sw As New Stopwatch
        sw.Start()
        SharedData.ReportMessage("Creating Post Process file", False, False)

        ' Cross-section presence is taken from this instance's geometry, while the data is read
        ' from resultsFile.
        If _geometry.XSInterpolationSurface.FeatureCount > 0 Then
            SharedData.ReportMessage("Creating Post Process file [writing 1D Data]", True, False)
            PostProcessChildWithVerticalChunking(resultsFile, unsteadyPostPath, "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface", True)
            PostProcessChildWithVerticalChunking(resultsFile, unsteadyPostPath, "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow", False)
        End If

        Dim d2f As RASD2FlowArea = _result.Geometry.D2FlowArea
        For m As Integer = 0 To d2f.FeatureCount - 1
            Dim name As String = d2f.GetFeatureName(m)
            SharedData.ReportMessage("Creating Post Process file [writing 2D Data'" & name & "']", False, False)
            ' 2D water surface keeps extrema tables and face velocity does not, as in the base
            ' pass.
            PostProcessChildWithVerticalChunking(resultsFile, unsteadyPostPath, RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(name), True)
            PostProcessChildWithVerticalChunking(resultsFile, unsteadyPostPath, RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(name), False)
        Next

        sw.Stop()
        SharedData.ReportMessage("Creating Post Process completed [" & Format(sw.ElapsedMilliseconds, "") & " ms]", True, False)
    End Sub

    ''' <summary>
    ''' Uses a folder next to the results file, named after its file name up to the first dot. For
    ''' example, runs\plan.p01.hdf gives runs\plan\PostProcessing.hdf. The last separator is always
    ''' a backslash.
    ''' </summary>
    Public Shared Function GetChildPostProcessFilename(resultsFile As String) As String
        Return IO.Path.GetDirectoryName(resultsFile) & IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(resultsFile).Split("."c)(0) & "\PostProcessing.hdf"
    End Function

    ''' <summary>
    ''' Public entry point: ensures the base file, then transposes one dataset into it; returns
    ''' False if the dataset is missing or processing failed.
    ''' </summary>
    Public Function PostProcessWithVerticalChunking(dataset As String, storeLocalExtrema As Boolean, Optional reporter As Utility.Progress.ProgressReporter = Nothing) As Boolean
        If reporter Is Nothing Then reporter = ProgressReporter.None
        EnsurePostProcess(reporter)
        Return PostProcessWithVerticalChunkingInternal(dataset, storeLocalExtrema, reporter)
    End Function

    ''' <summary>
    ''' Copies a time-by-station results dataset into the post file under the same path, chunked by
    ''' columns so one chunk holds full time series for a block of stations. With storeLocalExtrema
    ''' it also writes a values table and an info table. Values holds the time indices of each
    ''' station's alternating minima and maxima. Info holds one row per station: offset into values,
    ''' count, and type of the first extremum.
    ''' </summary>
    Private Function PostProcessWithVerticalChunkingInternal(dataset As String, storeLocalExtrema As Boolean, Optional reporter As Utility.Progress.ProgressReporter = Nothing) As Boolean
        If reporter Is Nothing Then reporter = ProgressReporter.None
        Try
            ' Any exception inside is reported and turned into a False return.
            Using tcResult As New H5Assist.VB.H5Reader(_resName)

                If tcResult.ExistsAsDataset(dataset) = False Then
                    Return False
                End If

                Dim sw As Stopwatch = Stopwatch.StartNew
                If IO.Directory.Exists(IO.Path.GetDirectoryName(_filename)) = False Then
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(_filename))
                End If
                Using hdfPost As New H5Assist.VB.H5Writer(_filename)

                    ' Dimension 0 is time and dimension 1 is station, matching the data(t, st)
                    ' indexing below.
                    Dim Dims() As Long = tcResult.GetDatasetDimensions(dataset)
                    Dim numT As Integer = Dims(0)
                    Dim numST As Integer = Dims(1)
                    ' Stations per column chunk for a 1 MB budget of 4-byte values; the same block
                    ' is used for the transpose and for the chunk reads, so chunk coordinates line
                    ' up.
                    Dim block As Integer = H5Assist.VB.H5Reader.ColumnChunkSize(numT, numST, 1 * 1024 * 1024, 4)

                    Dim part1Reporter As ProgressReporter
                    Dim part2Reporter As ProgressReporter = Nothing
                    ' With extrema, the transpose reports over 0-70 and the extrema pass over
                    ' 70-100; part2Reporter is only used on this branch.
                    If storeLocalExtrema Then
                        part1Reporter = reporter.WithProgressModifier(0, 0.7)
                        part2Reporter = reporter.WithProgressModifier(70, 0.3)
                    Else
                        part1Reporter = reporter
                    End If
                    tcResult.TransposeToColumnChunkingVB(Of Single)(dataset, hdfPost, dataset, block, part1Reporter)
                    ' Returning inside the Using blocks still disposes both files.
                    If storeLocalExtrema = False Then Return True

                    Dim numColumnChunks As Integer = CInt(Math.Ceiling(numST / block))
                    Dim increasingValueDset As String = IncreasingValuesDataset(dataset)
                    Dim increasingInfoDset As String = IncreasingInfoDataset(dataset)


                    ' Info rows are chunked at up to 50000 stations with three columns. Values are
                    ' chunked at about four entries per station, clamped between 1000 and 50000.
                    hdfPost.Create2dExtendibleDataset(increasingInfoDset, GetType(Integer), Math.Min(50000, numST), 3)
                    hdfPost.Create1dExtendibleDataset(increasingValueDset, GetType(Integer), Math.Max(1000, Math.Min(50000, numST * 4)))
                    ' Running offset into the values dataset across all chunks, so info offsets
                    ' are global rather than per chunk.
                    Dim currAt As Integer = 0
                    ' Buffer for one full column chunk; the last chunk may be narrower, and only
                    ' its first stSize columns are scanned.
                    Dim data(numT - 1, block - 1) As Single
                    Dim DaSet As Integer = 0
                    Dim sToken As New Object


                    Using fp As H5Assist.Identifiers.H5DatasetID = hdfPost.OpenDataset(dataset)
                        Using infoDset As H5Assist.Identifiers.H5DatasetID = hdfPost.OpenDataset(increasingInfoDset)
                            Using valueDset As H5Assist.Identifiers.H5DatasetID = hdfPost.OpenDataset(increasingValueDset)
                                For i As Integer = 0 To numColumnChunks - 1
                                    Dim stStart As Integer = i * block
                                    Dim stSize As Integer = Math.Min(block, numST - stStart)
                                    ' Reads the i-th column chunk directly, which relies on the
                                    ' chunk layout written by the transpose above.
                                    hdfPost.ReadChunkDirectVB(Of Single)(fp, New Integer() {0, i}, data)
                                    Dim numStations As Integer = stSize
                                    Dim numTimes As Integer = numT
                                    Dim newData(numStations - 1) As List(Of RasMapperLib.ArrivalTime.LocalExtrema)
                                    For st As Integer = 0 To numStations - 1
                                        Dim dataLst As New List(Of RasMapperLib.ArrivalTime.LocalExtrema)
                                        Dim initialSlope As RasMapperLib.ArrivalTime.Slope
                                        ' The first step sets the first type. Rising or flat
                                        ' starts with a minimum at 0; falling, or a single time
                                        ' step, starts with a maximum at 0.
                                        If data.GetLength(0) > 1 AndAlso
                                                data(1, st) >= data(0, st) Then
                                            initialSlope = RasMapperLib.ArrivalTime.Slope.Increasing
                                            dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Minima, 0))
                                        Else
                                            initialSlope = RasMapperLib.ArrivalTime.Slope.Decreasing
                                            dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Maxima, 0))
                                        End If
                                        ' An extremum is recorded at t-1 only when the direction
                                        ' changes, and flat steps count as rising. For example,
                                        ' values 1,2,3,2,1,2 give minimum 0, maximum 2, minimum 4.
                                        For t As Integer = 1 To numTimes - 1
                                            Dim curr As Single = data(t, st)
                                            Dim prev As Single = data(t - 1, st)
                                            If curr >= prev Then
                                                If initialSlope <> RasMapperLib.ArrivalTime.Slope.Increasing Then
                                                    dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Minima, t - 1))
                                                    initialSlope = RasMapperLib.ArrivalTime.Slope.Increasing
                                                End If
                                            Else
                                                If initialSlope = RasMapperLib.ArrivalTime.Slope.Increasing Then
                                                    dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Maxima, t - 1))
                                                    initialSlope = RasMapperLib.ArrivalTime.Slope.Decreasing
                                                End If
                                            End If
                                        Next
                                        ' The last time always closes the list with the opposite
                                        ' type, so types strictly alternate; the example above
                                        ' ends with maximum 5, giving times 0,2,4,5. With one time
                                        ' step the list is maximum 0, minimum 0.
                                        If dataLst.Last.Extrema = RasMapperLib.ArrivalTime.ExtremaType.Minima Then
                                            dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Maxima, numTimes - 1))
                                        Else
                                            dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Minima, numTimes - 1))
                                        End If
                                        newData(st) = dataLst
                                    Next
                                    ' Flattens this chunk's lists into one values block and one
                                    ' info row per station. A station with the four times above
                                    ' and currAt 0 yields info (0, 4, Minima as an integer).
                                    Dim allData(newData.Sum(Function(e) e.Count) - 1) As Integer
                                    Dim infoData(numStations - 1, 2) As Integer
                                    Dim pointer As Integer = 0
                                    For s As Integer = 0 To numStations - 1
                                        infoData(s, 0) = currAt
                                        infoData(s, 1) = newData(s).Count
                                        ' Only the first type is stored; the rest is recovered by
                                        ' alternation when read back.
                                        infoData(s, 2) = newData(s)(0).Extrema
                                        For k As Integer = 0 To newData(s).Count - 1
                                            allData(pointer + k) = newData(s)(k).Time
                                        Next
                                        pointer += newData(s).Count
                                        currAt += newData(s).Count
                                    Next
                                    ' Both tables are appended in station order, so info row s
                                    ' matches station column s of the dataset.
                                    hdfPost.AddRows(increasingInfoDset, infoData)
                                    hdfPost.AddElements(increasingValueDset, allData)
                                    DaSet = DaSet + 1
                                    ' Progress is reported every tenth chunk; for example, 25
                                    ' chunks report 40 and 80.
                                    If DaSet Mod 10 = 0 Then part2Reporter.ReportProgress(CInt(100 * DaSet / numColumnChunks))
                                Next
                            End Using
                        End Using
                    End Using
                End Using
                sw.Stop()
            End Using
        Catch ex As Exception
            reporter.ReportError("Error post-processing " & dataset & " in " & _resName)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shared variant for child files: reads column blocks from the results file and appends them
    ''' to a new extendible dataset, optionally with the same extrema tables. Exceptions are not
    ''' caught here and reach the caller.
    ''' </summary>
    Private Shared Function PostProcessChildWithVerticalChunking(resultsFilename As String, postProcessFilename As String, dataset As String, storeLocalExtrema As Boolean) As Boolean
        Using tcResult As New H5Assist.VB.H5Reader(resultsFilename)

            If tcResult.ExistsAsDataset(dataset) = False Then
                Return False
            End If

            Dim sw As Stopwatch = Stopwatch.StartNew
            Using hdfPost As New H5Assist.VB.H5Writer(postProcessFilename)

                Dim Dims() As Long = tcResult.GetDatasetDimensions(dataset)
                Dim numT As Integer = Dims(0)
                Dim numST As Integer = Dims(1)
                ' Reads use a 50 MB block of stations while the output is chunked at a 1 MB column
                ' width, so one read can span several output chunks.
                Dim block As Integer = H5Assist.VB.H5Reader.ColumnChunkSize(numT, numST, 50 * 1024 * 1024, 4)
                Dim chunkBlock As Integer = H5Assist.VB.H5Reader.ColumnChunkSize(numT, numST, 1 * 1024 * 1024, 4)

                Dim data(numT - 1, block - 1) As Single
                Dim numColumnChunks As Integer = CInt(Math.Ceiling(numST / block))
                hdfPost.Create2dExtendibleDataset(dataset, GetType(Single), numT, chunkBlock)
                Dim increasingValueDset As String = dataset & " Increasing Regions Values"
                Dim increasingInfoDset As String = dataset & " Increasing Regions Info"
                ' Extrema tables are created only when requested, and the loop skips writing them
                ' otherwise.
                If storeLocalExtrema Then
                    hdfPost.Create2dExtendibleDataset(increasingInfoDset, GetType(Integer), Math.Min(50000, numST), 3)
                    hdfPost.Create1dExtendibleDataset(increasingValueDset, GetType(Integer), Math.Min(50000, numST * 4))
                End If

                ' Global offset into the values table across all blocks.
                Dim currAt As Integer = 0
                For i As Integer = 0 To numColumnChunks - 1
                    Dim stStart As Integer = i * block
                    Dim stSize As Integer = Math.Min(block, numST - stStart)
                    tcResult.ReadColumns(dataset, stStart, stSize, data)
                    hdfPost.AddColumns(dataset, data)
                    If storeLocalExtrema = False Then Continue For

                    Dim numChunksRead As Integer = data.GetLength(1)
                    Dim tempNumT As Integer = data.GetLength(0)
                    Dim tempNewData(numChunksRead - 1) As List(Of RasMapperLib.ArrivalTime.LocalExtrema)
                    For st As Integer = 0 To numChunksRead - 1
                        Dim dataLst As New List(Of RasMapperLib.ArrivalTime.LocalExtrema)
                        Dim t As Integer
                        Dim initialSlope As RasMapperLib.ArrivalTime.Slope
                        ' Same extrema scan as PostProcessWithVerticalChunkingInternal: start type
                        ' from the first step, a record at t-1 on each direction change, and a
                        ' closing opposite type at the last time.
                        If tempNumT > 1 AndAlso data(1, st) >= data(0, st) Then
                            initialSlope = RasMapperLib.ArrivalTime.Slope.Increasing
                            dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Minima, 0))
                        Else
                            initialSlope = RasMapperLib.ArrivalTime.Slope.Decreasing
                            dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Maxima, 0))
                        End If
                        For t = 1 To tempNumT - 1
                            Dim curr As Single = data(t, st)
                            Dim prev As Single = data(t - 1, st)
                            If curr >= prev Then
                                If initialSlope <> RasMapperLib.ArrivalTime.Slope.Increasing Then
                                    dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Minima, t - 1))
                                    initialSlope = RasMapperLib.ArrivalTime.Slope.Increasing
                                End If
                            Else
                                If initialSlope = RasMapperLib.ArrivalTime.Slope.Increasing Then
                                    dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Maxima, t - 1))
                                    initialSlope = RasMapperLib.ArrivalTime.Slope.Decreasing
                                End If
                            End If
                        Next
                        If dataLst.Last.Extrema = RasMapperLib.ArrivalTime.ExtremaType.Minima Then
                            dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Maxima, tempNumT - 1))
                        Else
                            dataLst.Add(New RasMapperLib.ArrivalTime.LocalExtrema(RasMapperLib.ArrivalTime.ExtremaType.Minima, tempNumT - 1))
                        End If
                        tempNewData(st) = dataLst
                    Next
                    Dim allData(tempNewData.Sum(Function(e) e.Count) - 1) As Integer
                    Dim infoData(numChunksRead - 1, 2) As Integer
                    Dim pointer As Integer = 0
                    For st As Integer = 0 To numChunksRead - 1
                        infoData(st, 0) = currAt
                        infoData(st, 1) = tempNewData(st).Count
                        infoData(st, 2) = tempNewData(st)(0).Extrema
                        For k As Integer = 0 To tempNewData(st).Count - 1
                            allData(pointer + k) = tempNewData(st)(k).Time
                        Next
                        pointer += tempNewData(st).Count
                        currAt += tempNewData(st).Count
                    Next
                    hdfPost.AddRows(increasingInfoDset, infoData)
                    hdfPost.AddElements(increasingValueDset, allData)
                Next
            End Using
            sw.Stop()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Loads the 1D water-surface extrema once; later calls reuse _XSRegions even if the file is
    ''' rebuilt. Without interpolation-surface features nothing loads and _XSRegions stays Nothing.
    ''' </summary>
    Public Sub EnsureXSRegionsLoaded()
        If _XSRegions Is Nothing Then
            If _geometry.XSInterpolationSurface.FeatureCount > 0 Then
                ReadExtrema1D()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ensures the base file, which writes the cross-section water-surface extrema tables, then
    ''' reads both tables and splits them into one list per info row.
    ''' </summary>
    Private Sub ReadExtrema1D()
        EnsurePostProcess()
        Dim valueDset As String = IncreasingValuesDataset("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface")
        Dim infoDset As String = IncreasingInfoDataset("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface")
        Dim info(,) As Integer = Nothing
        Dim values() As Integer = Nothing
        Using hdfPost As New H5Assist.VB.H5Reader(_filename)
            hdfPost.ReadDataset(infoDset, info)
            hdfPost.ReadDataset(valueDset, values)
        End Using
        _XSRegions = ParseLocalExtrema(info, values)
    End Sub

    ''' <summary>
    ''' One list per info row, that is per station, in file order.
    ''' </summary>
    Private Function ParseLocalExtrema(rgnInfo(,) As Integer, rgnValues() As Integer) As List(Of RasMapperLib.ArrivalTime.LocalExtrema)()
        Dim reg(rgnInfo.GetLength(0) - 1) As List(Of RasMapperLib.ArrivalTime.LocalExtrema)
        For r As Integer = 0 To reg.Length - 1
            reg(r) = ParseLocalExtremaRow(rgnInfo, rgnValues, r)
        Next
        Return reg
    End Function

    ''' <summary>
    ''' Rebuilds one station's list: count entries from the given offset, first type from column 2,
    ''' each later entry taking the type SwapType returns for the previous one. For example, row
    ''' (10, 3, Maxima) reads values 10 through 12.
    ''' </summary>
    Private Function ParseLocalExtremaRow(rgnInfo(,) As Integer, rgnValues() As Integer, row As Integer) As List(Of RasMapperLib.ArrivalTime.LocalExtrema)
        Dim region As New List(Of RasMapperLib.ArrivalTime.LocalExtrema)
        Dim nextExtrema As RasMapperLib.ArrivalTime.ExtremaType = CType(rgnInfo(row, 2), RasMapperLib.ArrivalTime.ExtremaType)
        For r As Integer = rgnInfo(row, 0) To rgnInfo(row, 0) + rgnInfo(row, 1) - 1
            region.Add(New RasMapperLib.ArrivalTime.LocalExtrema(nextExtrema, rgnValues(r)))
            nextExtrema = RasMapperLib.ArrivalTime.ArrivalTimeExtensions.SwapType(nextExtrema)
        Next
        Return region
    End Function

    ''' <summary>
    ''' Same as the row overload, but the info row is given as a three-element array of offset,
    ''' count and first type.
    ''' </summary>
    Private Function ParseLocalExtremaRow(rgnInfo() As Integer, rgnValues() As Integer) As List(Of RasMapperLib.ArrivalTime.LocalExtrema)
        Dim region As New List(Of RasMapperLib.ArrivalTime.LocalExtrema)
        Dim nextExtrema As RasMapperLib.ArrivalTime.ExtremaType = CType(rgnInfo(2), RasMapperLib.ArrivalTime.ExtremaType)
        For r As Integer = rgnInfo(0) To rgnInfo(0) + rgnInfo(1) - 1
            region.Add(New RasMapperLib.ArrivalTime.LocalExtrema(nextExtrema, rgnValues(r)))
            nextExtrema = RasMapperLib.ArrivalTime.ArrivalTimeExtensions.SwapType(nextExtrema)
        Next
        Return region
    End Function

    ''' <summary>
    ''' Requires EnsureXSRegionsLoaded first; xs indexes the station order of the cross-section
    ''' water-surface dataset.
    ''' </summary>
    Public Function GetXSExtrema(xs As Integer) As List(Of RasMapperLib.ArrivalTime.LocalExtrema)
        Return _XSRegions(xs)
    End Function

    ''' <summary>
    ''' The info table path is the source path plus a fixed suffix; for example, X/Water Surface
    ''' becomes X/Water Surface Increasing Regions Info.
    ''' </summary>
    Private Function IncreasingInfoDataset(originalDataset As String) As String
        Return originalDataset & " Increasing Regions Info"
    End Function

    ''' <summary>
    ''' The values table path is built the same way with the Increasing Regions Values suffix, so
    ''' both tables sit beside their source dataset.
    ''' </summary>
    Private Function IncreasingValuesDataset(originalDataset As String) As String
        Return originalDataset & " Increasing Regions Values"
    End Function

End Class
