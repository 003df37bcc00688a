' Represents one map layer over a set of hydraulic results, pairing a map type with an output mode
' that decides whether values are computed on the fly per frame, written once to raster or polygon
' files, or sampled at points taken from another feature layer. Dynamic rendering goes through
' ResampleDynamicStateless, which resamples the terrain, maps pixels onto the results geometry and
' asks the results to compute values. StoreMap sends stored modes to in-process polygon
' contouring, to MapProcessingEngine for rasters, or to the point writer. Profile choice,
' arrival-time start settings and output mode all feed the description, which also names the
' stored files, so changing any of them changes which files are looked for. XMLSaveMetadata and
' XMLLoadMetadata persist these settings, and loading needs Results already assigned because the
' profile index is resolved through it.
Imports H5Assist.Caching.VB
Imports RasMapperLib.Terrain
Imports System.Drawing
Imports RasMapperLib.Mapping
Imports Geospatial.GDALAssist
Imports TiffAssist
Imports Geospatial.Rasters
Imports RasMapperLib.Render

Public Class RASResultsMap
    Inherits FeatureLayer
    Implements RasMapperLib.IAnimatingLayer
    Implements RasMapperLib.IVelocityLayer
    'Backing fields -----
    'Each Map needs a RASResults to point to. that never changes (if it changes, you need a different map)
    Public Const sPlotConnectedFaces As String = "Plot 2D Hydraulic Connectivity"
    ''' <summary>
    ''' These constants are keys and fixed texts: the first eight are the option keys
    ''' GetStaticPlotOptions registers, the status strings describe map file state, and sMapValue is
    ''' the attribute column name that point maps write their computed values into, so renaming one
    ''' changes what existing tables and option lookups match.
    ''' </summary>
    Public Const sPlotWaterSurfaceGradient As String = "Plot 2D Water Surface Gradient"
    Public Const sDrawValues As String = "Draw Map Values"
    Public Const sDrawPerpFaceVels As String = "Draw Perpendicular Face Velocities"
    Public Const sDrawTrueFaceVels As String = "Draw True Face Velocities (interpolated)"
    Public Const sFaceCentroid As String = "Face Low-Elevation Centroid"
    Public Const sDisplayArrivalTimeDates As String = "Display Arrival Times as Dates"
    Public Const sDeficiency As String = "Plot Model Boundary Deficiencies"
    Public Const sUpToDate As String = "Map files up to date"
    Public Const sFilesDoNotExist As String = "Map not created yet"
    Public Const sFileOutOfDate As String = "Map files are out of date"
    Public Const sResultsDoNotExist As String = "Results do not exist"
    Public Const sTerrainNotFound As String = "Terrain not found"
    Public Const sMapValue As String = "Map Value"
    Public Const sMaxVelWarning As String = "Max Velocity is built from summary data, and does not necessarily represent true velocities. See documentation for details."

    ''' <summary>
    ''' Read through MapType, which substitutes Depth while this is Nothing, so callers never see a
    ''' null map type.
    ''' </summary>
    Private _mapType As Mapping.MapTypes             'ElevationMap, Velocity, Inundation depth, etc.
    ''' <summary>
    ''' Holds either a real index into the output block's profile list or one of the sentinels
    ''' NullProfileIndex, MaxProfileIndex or MinProfileIndex; normally written through
    ''' CurrentProfileIndex, but XML loading assigns it directly.
    ''' </summary>
    Private _profileIndex As Integer
    Private _currentValues() As Single 'values as last computed (in display units)
    ''' <summary>
    ''' DynamicSurface is both the starting mode and the mode XML loading falls back to when the
    ''' saved description is unknown.
    ''' </summary>
    Private _outputMode As OutputModes = OutputModes.DynamicSurface ' DynamicSurface, Stored Depth Grid, etc

    ''' <summary>
    ''' Name of the terrain to use when the mode is StoredSpecifiedTerrain; saved as the Terrain XML
    ''' attribute and resolved lazily by the Terrain property.
    ''' </summary>
    Private _overwriteTerrainLayerName As String
    Private _raster As New RasterM  'a reference to the raster used to compute the values

    ''' <summary>
    ''' User-set layer name; while empty, LayerName falls back to BaseDescription, and only a
    ''' non-empty value is saved to XML.
    ''' </summary>
    Private _baseLayerName As String
    'values and data
    Private _stats As Utility.Stats

    'Threshold value... ignore anything below this depth (useful for ignoring puddles)
    Const MinDepthThreshold As Single = 0.001
    ''' <summary>
    ''' NaN means no threshold was set: the value is then left out of the description parameters and
    ''' out of the saved XML (ArrivalDepth), and loading restores NaN when that attribute is absent.
    ''' </summary>
    Private _depthThreshold As Single = Single.NaN

    ''' <summary>
    ''' Arrival-time start settings read by ArrivalStartingSimulationTime and
    ''' ArrivalStartDescription; a NaN day, hour or minute component counts as absent, and only
    ''' values that differ from these defaults are written to XML.
    ''' </summary>
    Private _arrivalStartMode As ArrivalStartModes = ArrivalStartModes.AtBeginning
    Private _arrivalSimDays As Single = Single.NaN
    Private _arrivalSimHours As Single = Single.NaN
    Private _arrivalSimMinutes As Single = Single.NaN
    Private _arrivalAbsDateTime As String = ""
    Private _arrivalAsDelta As Boolean = False
    ''' <summary>
    ''' Chooses hours or days in time-type units and descriptions; it is saved only when False,
    ''' because loading defaults the Hours attribute to True.
    ''' </summary>
    Private _useHours As Boolean = True
    ''' <summary>
    ''' Consulted only by LayerNameWithParameters to decide whether the parameter suffix is appended
    ''' to the layer name.
    ''' </summary>
    Private _useParameters As Boolean = True

    ''' <summary>
    ''' When changing, use the BaseTimestepMapsMode set on the extension
    ''' </summary>
    ''' <remarks></remarks>
    Private _computeDeltaFromBaseTimestep As Boolean = False

    'This is currently NOT Serialized to the XML file
    'Instead, There is a string that the XML file keeps track of... the layer which you need to load when you load
    Private _pointLayername As String
    ''' <summary>
    ''' The integer values are what XML stores in the ElevationSource attribute, so renumbering the
    ''' members would change how saved layers load.
    ''' </summary>
    Public Enum ElevationSources As Integer
        Terrain = 0
        Point = 1
        AttributeColumn = 2
    End Enum
    ''' <summary>
    ''' Setting this, the point layer name or the elevation column name clears the feature table, so
    ''' the next point computation rebuilds the points and their elevations.
    ''' </summary>
    Private _elevationSource As ElevationSources = ElevationSources.Terrain
    Private _elevationColumnName As String

    'a feature point layer for each point style map type,
    Private _points As PointMs = Nothing
    ''' <summary>
    ''' One elevation per entry of _points in the same order; these are the terrain values handed to
    ''' ComputeSwitch when point maps are valued.
    ''' </summary>
    Private _pointsZ() As Single
    ''' <summary>
    ''' Mapping of _points onto the results geometry; it stays Nothing until EnsurePointFeatureLayer
    ''' gets through all its checks, and ComputePointMapValues returns early while it is Nothing.
    ''' </summary>
    Private _pointMPS As RASGeometryMapPoints = Nothing

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property
    Private _CanMoveToAnotherLevel As Boolean = False

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property
    Private _CanRename As Boolean = False

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' This is specifically for inundation boundary data in RAS because 
    ''' when 1D/1D2 stream networks connect back into the 2D domain there tend to be
    ''' a lot of small inundated pixels that aren't of any real interest but need to be ignored
    ''' in order to have usable retained data. This mostly seems to effect ineffective flow areas
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsIndundationBoundaryMap() As Boolean
        Get
            ' Both conditions are required: a depth map in another output mode, or the polygon
            ' mode with another map type, is not treated as an inundation boundary.
            Return Me.MapType = MapTypes.Depth AndAlso Me.OutputMode = OutputModes.StoredPolygonSpecifiedDepth
        End Get
    End Property


    ''' <summary>
    ''' Like a table pointer, the map doesn't know what results are in, it's just an entry point into the results.
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Private _Results As RASResults
    ''' <summary>
    ''' Assigned by each of the three constructors; many members dereference it without a null
    ''' check, so it has to be set before they run.
    ''' </summary>
    Public Property Results() As RASResults
        Get
            Return Me._Results
        End Get
        Set(ByVal Value As RASResults)
            Me._Results = Value
        End Set
    End Property

    'For Now, just offer baseoutput and Precip SubSubBlock
    Private _outputBlockName As String

    ''' <summary>
    ''' Name of outputblock associated with layer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OutputBlockName As String
        Get
            Return _outputBlockName
        End Get
        Set(value As String)
            _outputBlockName = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from the base output block and switches to the block named by _outputBlockName only
    ''' when that name exists in the results, so an unknown name falls back silently to the base
    ''' output. When neither is available a new empty TimeProfile is returned, so callers always get
    ''' an object rather than Nothing.
    ''' </summary>
    Public ReadOnly Property OutputBlock() As TimeProfile
        Get
            Dim out As TimeProfile = Results?.OutputBlocks?.BaseOutput

            If String.IsNullOrEmpty(_outputBlockName) = False Then
                Dim blk As TimeProfile = Nothing
                Results?.OutputBlocks.Blocks.TryGetValue(_outputBlockName, blk)
                If blk Is Nothing = False Then
                    out = blk
                End If
            End If

            If out Is Nothing Then
                Return New TimeProfile
            Else
                Return out
            End If
        End Get
    End Property

    ''' <summary>
    ''' A results map created without a type is a depth map.
    ''' </summary>
    Sub New(ByVal res As RASResults)
        Me.New(res, MapTypes.Depth)
    End Sub

    ''' <summary>
    ''' Assigns mapType.DefaultLayerName
    ''' </summary>
    ''' <param name="res"></param>
    ''' <param name="kind"></param>
    ''' <remarks></remarks>
    Sub New(ByVal res As RASResults, ByVal kind As MapTypes)
        ' The base layer name comes from the map type, and setting MapType right after also sets
        ' the display name from the same default name.
        MyBase.New(kind.DefaultLayerName)
        Results = res
        Me.MapType = kind
    End Sub

    ''' <summary>
    ''' Generic map types name the layer after their HDF5 dataset and carry their own output block
    ''' name, so OutputBlock prefers that block whenever the results contain it.
    ''' </summary>
    Sub New(ByVal res As RASResults, ByVal kind As Generic2DMapType)
        MyBase.New(kind.HDF5Dataset)
        Results = res
        Me.MapType = kind
        _outputBlockName = kind.OutputBlock
    End Sub

    ''' <summary>
    ''' Also must know about the static plot options, plus some dynamic ones
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        ' Adds eight results-specific toggles after the base options, each created with False as
        ' its initial state; a key with an empty second argument gets no separate text there.
        Dim lst As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        lst.Add(New PlotOption(sPlotConnectedFaces, "", False))
        lst.Add(New PlotOption(sPlotWaterSurfaceGradient, "Plot 2D Water Surface Gradient (Arrow: WSEL High->Low)", False))
        lst.Add(New PlotOption(sDrawValues, "", False))
        lst.Add(New PlotOption(sDrawPerpFaceVels, sDrawPerpFaceVels, False))
        lst.Add(New PlotOption(sDrawTrueFaceVels, "", False))
        lst.Add(New PlotOption(sFaceCentroid, "", False))
        lst.Add(New PlotOption(sDisplayArrivalTimeDates, "", False))
        lst.Add(New PlotOption(sDeficiency, "", False))
        Return lst
    End Function

    ''' <summary>
    ''' GroupLayer Members
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function LayerHasData(Optional ByVal hr As H5Assist.VB.H5Reader = Nothing) As Boolean
        ' Reports data as present without using the reader; whether the results file exists is
        ' checked separately by EnsureDataExists before storing.
        Return True
    End Function

    Public Overrides Function GetAllSourceFiles() As List(Of String)
        ' The source files are whatever StoredMapFilenames finds on disk, so a mode that is
        ' neither raster nor vector gives an empty list.
        Return Me.StoredMapFilenames
    End Function

    ''' <summary>
    ''' Lists only files that currently exist: for raster modes the sources GDAL reports for the
    ''' VRT, for vector modes the shapefile plus whichever of its dbf, shx and prj siblings are
    ''' present. A missing VRT or SHP yields an empty list rather than an error.
    ''' </summary>
    Public Function StoredMapFilenames() As List(Of String)
        Dim sfn As New List(Of String)
        If _outputMode.IsRaster Then
            If IO.File.Exists(Me.VRTFilename) Then
                sfn.AddRange(GDALRaster.GetVRTSources(Me.VRTFilename))
            End If
        ElseIf _outputMode.IsVector AndAlso IO.File.Exists(Me.SHPFilename) Then
            sfn.Add(Me.SHPFilename)
            Dim dbfFn As String = IO.Path.ChangeExtension(Me.SHPFilename, "dbf")
            If IO.File.Exists(dbfFn) Then sfn.Add(dbfFn)
            Dim shxFN As String = IO.Path.ChangeExtension(Me.SHPFilename, "shx")
            If IO.File.Exists(shxFN) Then sfn.Add(shxFN)
            Dim prjFN As String = IO.Path.ChangeExtension(Me.SHPFilename, "prj")
            If IO.File.Exists(prjFN) Then sfn.Add(prjFN)
        End If
        Return sfn
    End Function

    ''' <summary>
    ''' Compute a raster for this frame and update raster with values... allocates memory for retn unless memory is provided
    ''' </summary>
    ''' <param name="raster"></param>
    ''' <param name="profileIndex"></param>
    ''' <param name="errReporter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ResampleDynamicStateless(ByVal raster As RasterM, ByVal profileIndex As Integer,
                                             ByRef retnValues() As Single,
                                             Optional ByVal errReporter As Utility.Progress.ProgressReporter = Nothing) As Boolean
        ' Swapping a missing reporter for a no-op one lets the rest of the method report errors
        ' without null checks.
        If errReporter Is Nothing Then errReporter = Utility.Progress.ProgressReporter.None()

        ' The cache comes from SharedData, keyed on this map, and is passed into both compute
        ' paths below so result data can be reused between calls.
        Dim cache As CacheCollection = SharedData.GetMapCache(Me)
        'Get Terrain -----
        Dim geom As RASGeometry = Me.Results.Geometry
        Dim activeTerrain As TerrainLayer = Me.Results.Geometry.Terrain
        If activeTerrain Is Nothing Then
            errReporter.ReportError("No terrain association was loaded.")
            Return False
        End If

        'Computes required data (point elevations, mapped pixels)----------
        Dim ptElevations() As Single = Nothing
        ' Fills ptElevations with the terrain value of each pixel of the requested raster; these
        ' per-pixel ground elevations are what the compute step receives.
        activeTerrain.Resample(raster, ptElevations)

        'if the mapping parameters don't change, this guy is already alloc'd
        Dim mps As RASGeometryMapPoints = geom.MapPixels(raster)
        ' An InputCount of -1 is how MapPixels signals that the geometry could not be loaded, and
        ' nothing downstream can be computed in that case.
        If mps.InputCount = -1 Then
            errReporter.ReportError("Unknown geometry load error, is " & IO.Path.GetFileName(Results.SourceFilename) & " valid?")
            Return False
        End If

        'Compute -----
        If MapType = MapTypes.Arbitrary2D Then
            ' Only real profile indices reach the auxiliary renderer: the None, Min and Max
            ' sentinels (-1, Int32.MinValue, Int32.MaxValue) fail this range test, leaving
            ' retnValues as it came in, which then trips the empty check below unless the caller
            ' supplied a buffer.
            If profileIndex >= 0 AndAlso profileIndex < MaxProfileIndex Then
                AuxillaryRenderer.Compute(Me, Me.LayerName, profileIndex, mps, ptElevations, retnValues, Nothing, Nothing, cache)
            End If
        Else
            ' Every other map type goes through the results' ComputeSwitch, which receives the
            ' profile index unchanged, envelope sentinels included.
            Results.ComputeSwitch(Me, mps, profileIndex, ptElevations, cache, retnValues, False)
        End If

        ' Catches both a compute that produced nothing and a skipped Arbitrary2D compute; the
        ' caller learns of either only through the False return and the reporter.
        If Utility.Extensions.IListExtensions.IsNullOrEmpty(retnValues) Then
            errReporter.ReportError("Unknown error resampling values.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the stored form of this map; dynamic modes return False at once because there is
    ''' nothing to store. Success is judged solely by ErrorMessage staying empty, which the branches
    ''' below set when they fail.
    ''' </summary>
    Public Function StoreMap(Optional ByVal reporter As Utility.Progress.ProgressReporter = Nothing,
                       Optional ByVal showFinishedMessage As Boolean = True) As Boolean

        If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None()

        If _outputMode.IsDynamic Then Return False

        If EnsureDataExists() = False Then
            reporter.ReportMessage("Generating stored map failed, do the results exist?")
            Return False
        End If

        ' Stored file names are built under the results' output folder (see
        ' StoredMapBaseFilename), so without that folder there is nowhere to write.
        Dim outDir As String = Results.OutputFolder
        If String.IsNullOrEmpty(outDir) Then
            reporter.ReportMessage("Generating stored map failed, do the results exist?")
            Return False
        End If

        If System.IO.Directory.Exists(outDir) = False Then System.IO.Directory.CreateDirectory(outDir)

        'Load the cache data -----
        Me.ErrorMessage = ""

        Dim geometry As RASGeometry = Results.Geometry
        ' Touching each feature table loads it before work starts, so the compute paths below find
        ' the geometry parts already in memory.
        geometry.D2FlowArea.FeatureTable()
        geometry.XSInterpolationSurface.FeatureTable()
        geometry.StorageArea.FeatureTable()

        reporter.ReportMessage("Generating stored map: '" & Me.Description & "'")

        ' Terrain-based stored modes need a terrain: polygons are contoured in-process, raster
        ' output is handed to MapProcessingEngine with the base file name, and a missing terrain
        ' only sets ErrorMessage so the method still reaches its final report.
        If _outputMode.Equals(OutputModes.StoredDefaultTerrain) OrElse _outputMode.Equals(OutputModes.StoredSpecifiedTerrain) OrElse _outputMode.Equals(OutputModes.StoredPolygonSpecifiedDepth) Then
            Dim activeTerrain As TerrainLayer = Me.Terrain

            If activeTerrain Is Nothing Then
                Me.ErrorMessage = "Associated terrain is undefined or unavailable."
            Else
                If _outputMode.Equals(OutputModes.StoredPolygonSpecifiedDepth) Then
                    StoreMapPolygonsParallel(geometry, activeTerrain, reporter, FORCE_POLYGON_SERIAL)
                    Me.ClearFeatureTable()
                Else
                    '2D Animated map
                    Dim bn As String = Me.StoredMapBaseFilename

                    MapProcessingEngine.StoreMap(Me, activeTerrain, bn, reporter)
                End If
            End If
        ElseIf _outputMode.Equals(OutputModes.StoredPoint) Then
            ' Point maps skip the terrain check here because their elevations come from
            ' EnsurePointFeatureLayer according to ElevationSource.
            StoreMapWritePoints(Me.StoredMapBaseFilename, reporter)
        End If

        ' MessageBox.Show is modal, so callers storing several maps in a row can pass False to
        ' avoid a dialog per map while the reporter still gets the messages.
        If showFinishedMessage Then
            If Me.ErrorMessage = "" Then
                reporter.ReportMessage("Stored map '" & System.IO.Path.GetFileName(Me.StoredMapBaseFilename) & "' created.")
                MessageBox.Show("Stored map '" & System.IO.Path.GetFileName(Me.StoredMapBaseFilename) & "' created.", "Success", MessageBoxButtons.Ok, MessageBoxIcon.Information)
            Else
                reporter.ReportMessage("Error Generating stored map: " & Me.ErrorMessage)
                MessageBox.Show("Error Generating stored map: " & Me.ErrorMessage, "Failure", MessageBoxButtons.Ok, MessageBoxIcon.Error_)
            End If
        End If
        Return Me.ErrorMessage = ""
    End Function

    ''' <summary>
    ''' for debugging... seem to be running out of mem right now.
    ''' </summary>
    ''' <remarks></remarks>
    Private FORCE_POLYGON_SERIAL As Boolean = False

    ''' <summary>
    ''' Holds a directory plus a file name without extension; StoredMapBaseFilename joins it to the
    ''' output folder and callers append .vrt or .shp.
    ''' </summary>
    Private _overwriteOutputFilename As String = ""
    Public Property OverwriteOutputFilename As String
        Get
            Return _overwriteOutputFilename
        End Get
        Set(value As String)
            'Patch this here so we don't whack the extension
            Dim fdir As String = System.IO.Path.GetDirectoryName(value)
            ' Example: setting 'maps\depth.tif' stores 'maps\depth', so the .vrt or .shp added
            ' later does not end up after .tif.
            Dim fprefix As String = System.IO.Path.GetFileNameWithoutExtension(value)
            _overwriteOutputFilename = System.IO.Path.Combine(fdir, fprefix)
        End Set
    End Property

    ''' <summary>
    ''' Builds inundation-boundary polygons by walking every level-0 tile of every terrain raster
    ''' file in parallel: each overlapping tile is mapped onto the geometry, valued by geomVal (or
    ''' by ComputeSwitch under a lock) and contoured into a per-thread ContourBandRaster. The stitch
    ''' TIN, when present, is valued the same way afterwards, and all per-thread rasters are then
    ''' merged and written to the shapefile. Mesh spatial indices, cell areas and face data are
    ''' loaded before the loop so tile workers find them ready.
    ''' </summary>
    Private Sub StoreMapPolygonsParallel(ByVal geometry As RASGeometry, ByVal activeTerrain As TerrainLayer, ByVal reporter As Utility.Progress.ProgressReporter, Optional ByVal forceSerial As Boolean = False)
        reporter.ReportMessage("Pre-loading Data...")
        reporter.ReportProgress(0)

        ' PixelRenderingCutoff is shared static state; the saved value is put back only after both
        ' the tile loops and the stitch TIN step have finished.
        Dim oldPixelCutoff As Integer = MeshFV2D.PixelRenderingCutoff
        MeshFV2D.PixelRenderingCutoff = 0 'Don't return false for pixel calculations if less than 25% of the cell is wet...

        Dim loadedTileCount As Integer = 0
        Dim maxPctInc As Integer = 0
        Dim tileCounts As Integer() = activeTerrain.RasterFilesIndividualTileCount '(raster index:number of tiles)

        ' Share of all terrain tiles held by each raster file, used to weight that file's progress
        ' within the overall bar; e.g. files with 30 and 70 tiles give 0.3 and 0.7.
        Dim reductionPercents(tileCounts.Count - 1) As Single
        For i As Integer = 0 To reductionPercents.Count - 1
            reductionPercents(i) = tileCounts(i) / activeTerrain.RasterFilesTileCount
        Next

        ' tileLock and computeLock together guard SetTile on the per-thread tile data, computeLock
        ' alone also serializes the ComputeSwitch fallback, and bufferLock guards the shared
        ' buffer stack.
        Dim tileLock As New Object
        Dim computeLock As New Object
        Dim bufferLock As New Object

        geometry.D2FlowArea.FeatureTable()
        geometry.XSInterpolationSurface.FeatureTable()
        geometry.StorageArea.FeatureTable()
        For Each m As MeshFV2D In geometry.D2FlowArea.Meshes
            SharedData.GetMeshCellSpatialIndex(m)
            SharedData.GetMeshCellAreas(m)
            m.EnsureFaceInvLengths()
        Next

        ' Reading Value here creates the calling thread's instance at once; any other thread
        ' builds its own on first use.
        Dim mapPointsCache As New Threading.ThreadLocal(Of RASGeometryMapPoints)(Function() New RASGeometryMapPoints(geometry))
        Dim firstMapPoints As RASGeometryMapPoints = mapPointsCache.Value

        ' Every worker thread gets its own contour raster aimed at the same shapefile name and
        ' contour value; they are gathered in contourRasters and merged together once at the end.
        Dim contourCache As New Threading.ThreadLocal(Of ContourBandRaster)(Function() New ContourBandRaster(Me.SHPFilename, Me.ContourPolygonValue, Single.MaxValue))
        Dim contourRasters As New Concurrent.ConcurrentBag(Of ContourBandRaster)
        Dim bufferStack As New Stack(Of Single())()

        ' makeCompBuf and relCompBuf form a small pool of compute buffers handed to the renderer
        ' computers: a request pops a returned buffer if one is waiting, else allocates an array
        ' of 66049 floats (VB upper bound 66048); a release is dropped once more than 256 are
        ' pooled, so at most 257 are held.
        Dim makeCompBuf As New Func(Of Single())(Function()
                                                     SyncLock bufferLock
                                                         If bufferStack.Count > 0 Then
                                                             Return bufferStack.Pop
                                                         Else
                                                             Return New Single(66048) {}
                                                         End If
                                                     End SyncLock
                                                 End Function)
        Dim relCompBuf As New Action(Of Single())(Sub(buf As Single())
                                                      SyncLock bufferLock
                                                          If bufferStack.Count > 256 Then Return
                                                          bufferStack.Push(buf)
                                                      End SyncLock
                                                  End Sub)

        Dim cache As CacheCollection = SharedData.GetMapCache(Me)

        Dim geomVal As Func(Of RASGeometryMapPoints, Single(), Single())
        ' Depth uses its dedicated computer and every other type the simplified one; if the
        ' factory gives Nothing, the tile loop and the TIN step fall back to ComputeSwitch under
        ' computeLock.
        If MapType = MapTypes.Depth Then
            'Works for depth perfectly, but it still takes a lot longer for all the other map types.
            geomVal = DepthRenderer.GetComputer(Me.Results, Me.CurrentProfileIndex, cache, makeCompBuf, relCompBuf, True)
        Else
            geomVal = Render.Renderer.GetSimplifiedComputer(cache, Me.CurrentProfileIndex, MapType, Me.Results, makeCompBuf, relCompBuf)
        End If

        ' Nothing when the terrain has no stitch TIN, in which case both TIN steps below are
        ' skipped.
        Dim stitchTin As Tin = activeTerrain.Level0StitchTIN()

        ' One H5 reader over the terrain file is shared by every per-thread RenderTileData for the
        ' whole run and is closed only after all files are done.
        Using geometryReader As New H5Assist.VB.H5Reader(activeTerrain.SourceFilename)

            For raster As Integer = 0 To activeTerrain.RasterFileCount - 1
                Using reader As New TiffAssist.FloatTiffReader(activeTerrain(raster))
                    Dim rfi As RasterFileInfo = activeTerrain.RasterFileInfo(raster)
                    ' Tile count at level 0, the same level the parallel loop and TileHasAnyData
                    ' index, so it is the denominator for this file's percentage.
                    Dim totalTileEnum As Integer = reader.GetNumTiles(0)
                    Dim tileRaster As RasterM = rfi.TileRasters(0)
                    Dim si As New SpatialIndex(Of Integer)(tileRaster)

                    If stitchTin IsNot Nothing Then
                        For ptIndex As Integer = 0 To stitchTin.PointMCount - 1
                            si.AddInBounds(stitchTin.PointM(ptIndex), ptIndex)
                        Next
                    End If

                    Dim tileCount As Integer = 0
                    Dim lastPctUpdate As Integer = 0
                    Dim progressLock As New Object

                    ' Runs once per tile on any thread; the lock keeps tileCount and maxPctInc
                    ' consistent. Example: after a first file holding 30% of tiles,
                    ' loadedTileCount is 30, so halfway through a second file holding 70% gives 30
                    ' + 50 * 0.7 = 65, and maxPctInc keeps the bar from moving backwards.
                    Dim preCompReporter As Action =
                        Sub()
                            SyncLock progressLock
                                tileCount += 1
                                Dim bufPct As Integer = CInt(tileCount / totalTileEnum * 100)
                                Dim offsPct As Integer = CInt(loadedTileCount + 1.0 * bufPct * reductionPercents(raster))
                                If lastPctUpdate < bufPct Then reporter.ReportMessage("File " & (raster + 1).ToString & " of " & activeTerrain.RasterFileCount.ToString & ": " & bufPct.ToString & "% processed")
                                If maxPctInc < offsPct Then
                                    reporter.ReportProgress(offsPct)
                                    maxPctInc = offsPct
                                End If
                            End SyncLock
                        End Sub

                    reporter.ReportMessage("File " & (raster + 1).ToString & " of " & activeTerrain.RasterFileCount.ToString & ": 0% processed")

                    'Threading.ThreadLocal variables must be disposed of properly, they take up a nontrivial amount of mem.
                    Dim rtdThreadCache As New Threading.ThreadLocal(Of TerrainLayer.RenderTileData)(Function()
                                                                                                        ' Each thread's tile data binds to this file's TIFF
                                                                                                        ' reader and file info, which is why the cache is
                                                                                                        ' rebuilt per file and disposed right after that
                                                                                                        ' file's loop.
                                                                                                        Dim rtd As New TerrainLayer.RenderTileData(geometryReader)
                                                                                                        rtd.SetRaster(reader, rfi)
                                                                                                        Return rtd
                                                                                                    End Function)

                    Dim parallelOpts As New ParallelOptions
                    ' FORCE_POLYGON_SERIAL arrives here; one degree of parallelism runs the same
                    ' loop body for one tile at a time.
                    If forceSerial Then parallelOpts.MaxDegreeOfParallelism = 1

                    Parallel.For(0, reader.GetNumTiles(0), parallelOpts,
                    Sub(t As Integer)
                        preCompReporter()

                        ' Tiles are dropped in three stages from cheapest to costliest: no terrain
                        ' data, no overlap with the geometry, or fully masked once the tile is
                        ' loaded.
                        If rfi.TileHasAnyData(0)(t) Then 'Tile has values so something will need to be resampled on it
                            Dim tileRasterB As New RasterM
                            activeTerrain.RasterFileRenderTile(raster, 0, t, tileRasterB)

                            If geometry.Overlaps(tileRasterB) Then 'If the tile overlaps with something in our geometry then process it.

                                Dim tiledat As TerrainLayer.RenderTileData = rtdThreadCache.Value

                                Dim b As Boolean
                                SyncLock tileLock
                                    SyncLock computeLock
                                        b = tiledat.SetTile(0, t)
                                        ' Return here ends only this tile's iteration, since the
                                        ' lambda is the loop body, and leaving the SyncLock blocks
                                        ' releases both locks.
                                        If tiledat.IsTileCompletelyMasked Then Return
                                    End SyncLock
                                End SyncLock

                                ' A False result from SetTile also skips the tile.
                                If b Then
                                    ' Reading IsValueCreated before Value tells whether this
                                    ' thread just created its raster, so each thread's raster
                                    ' enters the bag exactly once.
                                    Dim hasOutCbr As Boolean = contourCache.IsValueCreated
                                    Dim outCbr As ContourBandRaster = contourCache.Value
                                    If Not hasOutCbr Then
                                        contourRasters.Add(outCbr) 'add contour band values to parallel data store
                                    End If

                                    ' Built per tile for the tile raster including its perimeter,
                                    ' matching the TileWithPerimeterValues elevations handed to
                                    ' the computer with it.
                                    Dim geom As New RASGeometryMapPoints(geometry)
                                    geom.ComputeForRaster(tiledat.TileWithPerimeterRaster)

                                    Dim ptVals() As Single = Nothing
                                    If geomVal Is Nothing Then
                                        SyncLock computeLock
                                            Results.ComputeSwitch(Me, geom, Me.CurrentProfileIndex, tiledat.TileWithPerimeterValues, cache, ptVals, False)
                                        End SyncLock
                                    Else
                                        ptVals = geomVal(geom, tiledat.TileWithPerimeterValues)
                                    End If
                                    ' This tile's values are banded into the thread's own contour
                                    ' raster; nothing reaches disk until the final merge.
                                    outCbr.ContourRaster(tiledat.TileWithPerimeterRaster, ptVals)
                                End If
                            End If
                        End If
                    End Sub)

                    rtdThreadCache.Dispose()

                    ' Advances the progress base by this file's share, e.g. a share of 0.3 adds
                    ' 30.
                    loadedTileCount += CInt(reductionPercents(raster) * 100)
                    reporter.ReportMessage("File " & (raster + 1).ToString & " of " & activeTerrain.RasterFileCount.ToString & ": 100% processed")
                End Using
            Next
        End Using 'close the geometry file

        If stitchTin IsNot Nothing Then
            reporter.ReportMessage("Processing Terrain Stitch TIN")
            reporter.ReportProgress(0)
            ' The TIN's points are mapped onto the geometry and their own Z values take the role
            ' of terrain elevations, so the same computer values them like pixels.
            Dim sTin As RASGeometryMapPoints = geometry.MapPixels(stitchTin)
            Dim tMap() As Single
            ReDim tMap(stitchTin.Count - 1)

            ' Copies each point's Z into a float array, split into parallel ranges with 4000
            ' passed as the size argument.
            Utility.Parallel.SmartFor(stitchTin.Count, Sub(start As Integer, finish As Integer)
                                                           For i As Integer = start To finish
                                                               tMap(i) = CSng(stitchTin.PointM(i).Z)
                                                           Next
                                                       End Sub, 4000)

            Dim tMapV() As Single = Nothing
            If geomVal Is Nothing Then
                SyncLock computeLock
                    Results.ComputeSwitch(Me, sTin, Me.CurrentProfileIndex, tMap, cache, tMapV, False)
                End SyncLock
            Else
                tMapV = geomVal(sTin, tMap)
            End If

            ' The TIN values go into the first contour raster in the bag, so they are merged
            ' together with the tile results.
            contourRasters.First.ContourTINValues(stitchTin, tMapV, reporter)
            reporter.ReportProgress(100)
        End If

        MeshFV2D.PixelRenderingCutoff = oldPixelCutoff
        mapPointsCache.Dispose()
        contourCache.Dispose()
        reporter.ReportProgress(0)
        reporter.ReportMessage("Final Polygon Merge... (Waiting on external process)")

        ' Dropping these references and clearing all shared caches before the merge releases the
        ' loaded result data while the external merge runs.
        cache = Nothing 'avoid subsequent mem cleanup for too long.
        geomVal = Nothing
        SharedData.ClearAllCaches()
        ContourBandRaster.MergeContoursWriteShapefile(contourRasters.ToList())
    End Sub

    ''' <summary>
    ''' Recomputes point values with forceCompute True, scaling that work into the first 80% of
    ''' progress, then saves the feature table against the map's .shp name; a cancel after computing
    ''' returns before anything is saved.
    ''' </summary>
    Private Sub StoreMapWritePoints(ByVal mapBaseFilename As String, ByVal reporter As Utility.Progress.ProgressReporter)

        reporter.ReportProgress(0)

        Me.ComputePointMapValues(reporter.WithProgressModifier(0, 0.8F), True)

        If reporter.CancelRequested Then
            Return
        End If

        reporter.ReportMessage("Saving to disk...")
        SourceFilename = Me.SHPFilename
        SaveFeatureTable()

        reporter.ReportMessage("Done!")
        reporter.ReportProgress(100)

    End Sub

    ''' <summary>
    ''' Create output features for points map
    ''' </summary>
    ''' <param name="reporter"></param>
    ''' <remarks></remarks>
    Private Sub ComputePointMapValues(ByVal reporter As Utility.Progress.ProgressReporter, Optional ByVal forceCompute As Boolean = False)
        ' Relies on _points, _pointsZ and the table rows sharing one order: computed value i is
        ' written to row i.
        reporter.ReportMessage("Querying Geometry...")
        reporter.ReportProgress(0)
        Me.EnsurePointFeatureLayer(reporter.WithProgressModifier(0, 0.7F), forceCompute)

        If _pointMPS Is Nothing OrElse reporter.CancelRequested Then
            Return
        End If

        reporter.ReportMessage("Computing Map Values...")

        Dim cache As New CacheCollection
        ' One slot per point, filled in place by ComputeSwitch.
        Dim pointValues(_points.Count - 1) As Single

        Results.ComputeSwitch(Me, _pointMPS, Me.CurrentProfileIndex, _pointsZ, cache, pointValues, False)

        If reporter.CancelRequested Then
            Return
        End If

        reporter.ReportProgress(95)

        Dim dt As DataTable = Me.FeatureTable()

        Dim colIndex As Integer = dt.Columns.IndexOf(sMapValue)
        For feat As Integer = 0 To dt.Rows.Count - 1
            Dim row As DataRow = Me.FeatureRow(feat)
            ' -9999 is the no-value marker from the compute and is stored as a database null
            ' rather than a number; other values are rounded to the configured vertical decimal
            ' places.
            If pointValues(feat) = -9999.0F Then
                row(colIndex) = DBNull.Value
            Else
                row(colIndex) = Math.Round(pointValues(feat), SharedData.VerticalDecimalPlaces)
            End If
        Next
        reporter.ReportProgress(100)
    End Sub

    ''' <summary>
    ''' Gathers statistics over the geometry's extents by letting the terrain drive a tile walk
    ''' nLevelsFromTop levels down: each tile with mapped pixels is computed for every profile
    ''' (animating types) or for the current profile, -9999 values are excluded, and the per-tile
    ''' stats are combined at the end.
    ''' </summary>
    Public Function ComputeSummaryStats(ByVal nLevelsFromTop As Integer, Optional ByVal reporter As Utility.Progress.ProgressReporter = Nothing) As Utility.Stats
        If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None()

        Dim geometry As RASGeometry = Results.Geometry
        Dim activeTerrain As TerrainLayer = Me.Terrain
        Dim extents As New List(Of Extent)
        If geometry.StorageArea IsNot Nothing AndAlso geometry.StorageArea.Extent IsNot Nothing Then
            extents.Add(geometry.StorageArea.Extent)
        End If
        If geometry.D2FlowArea IsNot Nothing AndAlso geometry.D2FlowArea.Extent IsNot Nothing Then
            extents.Add(geometry.D2FlowArea.Extent)
        End If
        If geometry.XSInterpolationSurface IsNot Nothing AndAlso geometry.XSInterpolationSurface.Extent IsNot Nothing Then
            extents.Add(geometry.XSInterpolationSurface.Extent)
        End If

        Dim profileCount As Integer = 0
        If OutputBlock IsNot Nothing Then
            profileCount = OutputBlock.ProfileCount
        End If
        ' Types that cannot animate are treated as single-frame maps.
        If Not MapType.CanAnimate Then
            profileCount = 1
        End If

        Dim values() As Single = Nothing
        Dim cache As CacheCollection = SharedData.GetMapCache(Me)
        Dim tileStats As New List(Of Utility.Stats)

        ' Arrival time reads from the post-processor file, and its column cache is set to 50 per
        ' dataset for this walk.
        If MapType = MapTypes.ArrivalTime Then
            DirectCast(cache.GetColumnCache(Of Single)(Results.GetPostProcessor().Filename), H5Cache(Of Single, H5Assist.Chunking.VB.Chunk2D(Of Single))).CacheSizePerDataset = 50
        End If

        Dim tempFile As String = IO.Path.GetTempFileName()
        IO.File.Delete(tempFile)
        tempFile = IO.Path.ChangeExtension(tempFile, "hdf")
        Using writer As New H5Assist.VB.H5Writer(tempFile)
            Dim nRows As Integer = 10
            Dim nCols As Integer = 65536
            Dim datasetName As String = "/data"
            writer.Create2dExtendibleDataset(datasetName, GetType(Single), nRows, nCols)
            Dim buffer(nRows - 1, nCols - 1) As Single

            Dim computeTile As New Action(Of RasterM, Single())(
                Sub(tileRasterM As RasterM, terrainData As Single())
                    Dim mapPoints As RASGeometryMapPoints = geometry.MapPixels(tileRasterM)
                    ' Tiles outside every geometry part contribute nothing, not even an empty
                    ' stats entry.
                    If mapPoints.MappedPixelCount = 0 Then Return

                    Dim stats As New List(Of Utility.Stats)
                    If MapType.CanAnimate Then
                        Dim tsValues()() As Single = Nothing
                        Results.ComputeSwitchTimeSeries(Me, mapPoints, terrainData, cache, tsValues, False, False)
                        For Each vals As Single() In tsValues
                            stats.Add(Utility.Stats.Compute(vals, -9999.0F, vals.Length, 1, vals.Length, 1))
                        Next
                    Else
                        Dim singleValues() As Single = Nothing
                        Results.ComputeSwitch(Me, mapPoints, Me.CurrentProfileIndex, terrainData, cache, singleValues, False)
                        If singleValues IsNot Nothing Then stats.Add(Utility.Stats.Compute(singleValues, -9999.0F, singleValues.Length, 1, singleValues.Length, 1))
                    End If
                    tileStats.Add(Utility.Stats.Combine(stats))
                End Sub)

            activeTerrain.ComputeGenericFromTop(nLevelsFromTop, computeTile, extents, reporter)
        End Using
        IO.File.Delete(tempFile)

        Return Utility.Stats.Combine(tileStats)
    End Function

    ''' <summary>
    ''' Elevation always counts as having min/max data, generic types ask the results about their
    ''' own dataset, and all remaining types report False.
    ''' </summary>
    Public Function MinMaxDatasetExists() As Boolean
        If MapType = MapTypes.Elevation Then
            Return True
        ElseIf TypeOf MapType Is Generic2DMapType Then
            Return Results.MinMaxDatasetExists(Me, DirectCast(MapType, Generic2DMapType).HDF5Dataset)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' NaN in either output means no default range: depth, velocity, flow and shear stress leave
    ''' NaN, elevation takes the water-surface range if the results can supply it, and fraction
    ''' inundated is fixed to 0..1.
    ''' </summary>
    Public Sub GetColorStatsOrReasonableDefaults(ByRef min As Double, ByRef max As Double)
        min = Double.NaN
        max = Double.NaN
        If Results IsNot Nothing Then
            Select Case MapType
                Case MapTypes.Elevation
                    Results.TryGetMinMaxWS(min, max)
                Case MapTypes.Depth, MapTypes.Velocity, MapTypes.Flow
                Case MapTypes.FractionInundated
                    min = 0
                    max = 1
                Case MapTypes.ShearStress
                Case Else
                    If TypeOf MapType Is Generic2DMapType Then
                        Results.TryGetMinMax(Me, DirectCast(MapType, Generic2DMapType).HDF5Dataset, min, max)
                    Else
                        min = Double.NaN
                        max = Double.NaN
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Returns one array per profile for the selected pixels, or Nothing when the layer cannot
    ''' animate or the compute reports failure; the last flag tells the compute whether a RasMapper
    ''' instance is present.
    ''' </summary>
    Public Function GetTimeSeriesValues(ByVal selectedPixels As RASGeometryMapPoints, ByVal terrainElevations As Single()) As List(Of Single())
        If Not CanAnimate Then
            Return Nothing
        End If

        Dim res As RASResults = Results
        Dim xsSurface = res.Geometry.XSInterpolationSurface
        Dim values()() As Single = Nothing
        If res.ComputeSwitchTimeSeries(Me, selectedPixels, terrainElevations, SharedData.GetMapCache(Me), values, True, SharedData.RasMapper IsNot Nothing) Then
            Return values.ToList()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Both stored file names derive from StoredMapBaseFilename and so from the description,
    ''' meaning a change of profile or parameters changes which files are looked for.
    ''' </summary>
    Public ReadOnly Property VRTFilename As String
        Get
            Return StoredMapBaseFilename & ".vrt"
        End Get
    End Property

    Public ReadOnly Property SHPFilename As String
        Get
            Return StoredMapBaseFilename & ".shp"
        End Get
    End Property

    ''' <summary>
    ''' Stored terrain modes point at the VRT, every other stored mode at the shapefile, and dynamic
    ''' modes at nothing; the setter discards its value because the name is always derived.
    ''' </summary>
    Public Overrides Property SourceFilename As String
        Get
            If OutputModeIsStoredType Then
                If _outputMode.Equals(OutputModes.StoredDefaultTerrain) OrElse _outputMode.Equals(OutputModes.StoredSpecifiedTerrain) Then
                    Return VRTFilename
                Else
                    Return SHPFilename
                End If
            Else
                Return ""
            End If
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Depth in the polygon mode becomes 'Inundation Boundary'; otherwise this is the map type's
    ''' default name.
    ''' </summary>
    Public ReadOnly Property BaseDescription As String
        Get
            Return GetBaseDescription(MapType, _outputMode)
        End Get
    End Property

    Private ReadOnly Property DescriptionParameters As String
        Get
            Return Me.GetDescriptionParams()
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return BaseDescription & DescriptionParameters
        End Get
    End Property

    ''' <summary>
    ''' Falls back to BaseDescription while no name has been set, so an unnamed layer follows
    ''' changes to its map type or output mode.
    ''' </summary>
    Public Property LayerName As String
        Get
            If String.IsNullOrEmpty(_baseLayerName) Then
                Return BaseDescription
            Else
                Return _baseLayerName
            End If
        End Get
        Set(value As String)
            _baseLayerName = value
        End Set
    End Property

    Public Property UseParameters As Boolean
        Get
            Return _useParameters
        End Get
        Set(value As Boolean)
            _useParameters = value
        End Set
    End Property

    ''' <summary>
    ''' Example: a layer named 'Depth' whose type needs a profile, set to 'Max', reads 'Depth (Max)'
    ''' while parameters are used and plain 'Depth' otherwise.
    ''' </summary>
    Public ReadOnly Property LayerNameWithParameters As String
        Get
            If _useParameters Then
                Return LayerName & DescriptionParameters
            Else
                Return LayerName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Colons become spaces and asterisks underscores, since both are invalid in Windows file
    ''' names; e.g. a description containing '12:30' names its files with '12 30'.
    ''' </summary>
    Private ReadOnly Property StoredMapBaseFilename As String
        Get
            If String.IsNullOrEmpty(_overwriteOutputFilename) Then
                Dim fn As String = Description
                fn = fn.Replace(":", " ")
                fn = fn.Replace("*", "_")
                Return IO.Path.Combine(Results.OutputFolder, fn)
            Else
                Return IO.Path.Combine(Results.OutputFolder, _overwriteOutputFilename)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter accepts any value when results or profile names are missing; otherwise it accepts
    ''' anything below ProfileCount, which includes the negative sentinels None and Min, plus
    ''' MaxProfileIndex. Any other value is ignored silently, e.g. with 10 profiles setting 12
    ''' leaves the index unchanged.
    ''' </summary>
    Public Property CurrentProfileIndex As Integer
        Get
            Return _profileIndex
        End Get
        Set(value As Integer)
            If Results Is Nothing OrElse OutputBlock Is Nothing OrElse OutputBlock.ProfileNames Is Nothing OrElse value < OutputBlock.ProfileCount OrElse value = MaxProfileIndex Then
                _profileIndex = value
            End If
        End Set
    End Property

#Region "Arrival Time layer"

    ''' <summary>
    ''' Depth at which the arrival time should be computed
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DepthThreshold() As Single
        Get
            Return Me._depthThreshold
        End Get
        Set(ByVal Value As Single)
            Me._depthThreshold = Value
        End Set
    End Property

    ''' <summary>
    ''' Result is in days from the simulation start. Example for sim-time mode with 1 day, 6 hours,
    ''' 30 minutes: 1 + 6/24 + 30/1440 = 1.2708. Absolute mode measures from the first profile date
    ''' and gives 0 when the string does not convert (MinValue) or there are no profile dates.
    ''' </summary>
    Public ReadOnly Property ArrivalStartingSimulationTime As Double
        Get
            If _arrivalStartMode = ArrivalStartModes.AtBeginning Then
                Return 0
            ElseIf _arrivalStartMode = ArrivalStartModes.UseSimTime Then
                Dim simTime As Double = 0.0
                If Not Single.IsNaN(_arrivalSimDays) Then simTime += _arrivalSimDays
                If Not Single.IsNaN(_arrivalSimHours) Then simTime += _arrivalSimHours / 24.0
                If Not Single.IsNaN(_arrivalSimMinutes) Then simTime += _arrivalSimMinutes / 24.0 / 60.0
                Return simTime
            ElseIf _arrivalStartMode = ArrivalStartModes.UseAbsDateTime Then
                Dim absDateTime As DateTime = Utilities.DSS.ConvertFromDSSDateTime(_arrivalAbsDateTime)
                If absDateTime <> DateTime.MinValue And Results.ProfileDateTimes.Count > 0 Then
                    Return (absDateTime - Results.ProfileDateTimes(0)).TotalDays
                End If
                Return 0
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Controls where arrival time maps begin: at the beginning of the simulation,
    ''' at the given simulation days, hours and minutes, or at an absolute date and time
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ArrivalStartMode As ArrivalStartModes
        Get
            Return _arrivalStartMode
        End Get
        Set(value As ArrivalStartModes)
            _arrivalStartMode = value
        End Set
    End Property

    ''' <summary>
    ''' See ArrivalStartMode.  This value is used when ArrivalStartMode = UseSimTime
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ArrivalSimDays() As Single
        Get
            Return Me._arrivalSimDays
        End Get
        Set(ByVal Value As Single)
            Me._arrivalSimDays = Value
        End Set
    End Property
    Public Property ArrivalSimHours() As Single
        Get
            Return Me._arrivalSimHours
        End Get
        Set(ByVal Value As Single)
            Me._arrivalSimHours = Value
        End Set
    End Property
    Public Property ArrivalSimMinutes() As Single
        Get
            Return Me._arrivalSimMinutes
        End Get
        Set(ByVal Value As Single)
            Me._arrivalSimMinutes = Value
        End Set
    End Property

    ''' <summary>
    ''' Absolute date and time used as the starting point when ArrivalStartMode = UseAbsDateTime
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ArrivalAbsDateTime As String
        Get
            Return Me._arrivalAbsDateTime
        End Get
        Set(ByVal Value As String)
            Me._arrivalAbsDateTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Report arrival as a delta from the starting time
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ArrivalAsDelta As Boolean
        Get
            Return Me._arrivalAsDelta
        End Get
        Set(ByVal Value As Boolean)
            Me._arrivalAsDelta = Value
        End Set
    End Property

    ''' <summary>
    ''' True to compute arrival time maps based on hours.  
    ''' </summary>
    ''' <remarks></remarks>
    Public Property UseHours() As Boolean
        Get
            Return Me._useHours
        End Get
        Set(ByVal Value As Boolean)
            Me._useHours = Value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Checks run in a fixed order, so a type flagged for more than one unit kind takes the first
    ''' match; time units follow UseHours.
    ''' </summary>
    Public ReadOnly Property Units() As String
        Get

            If MapType.LengthUnits Then
                Return SharedData.LengthUnits
            ElseIf MapType.TimeUnits Then
                If Me.UseHours Then
                    Return "Hours"
                Else
                    Return "Days"
                End If
            ElseIf MapType.SpeedUnits Then
                Return SharedData.VelocityUnits
            ElseIf MapType.PercentUnits Then
                Return "Percent"
            Else
                Return ""
            End If

        End Get
    End Property
#Region "Gridded Points"
    ''' <summary>
    ''' The point layer name.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property PointLayerName As String
        Get
            Return _pointLayername
        End Get
        Set(value As String)
            _pointLayername = value
            ClearFeatureTable()
        End Set
    End Property

    ''' <summary>
    ''' Source of the point elevations (terrain, point layer or attribute column)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ElevationSource As ElevationSources
        Get
            Return _elevationSource
        End Get
        Set(value As ElevationSources)
            _elevationSource = value
            ClearFeatureTable()
        End Set
    End Property

    ''' <summary>
    ''' Specified the name of the column in the point feature layer for which elevations will be retrieved.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ElevationColumnName As String
        Get
            Return _elevationColumnName
        End Get
        Set(value As String)
            _elevationColumnName = value
            ClearFeatureTable()
        End Set
    End Property
#End Region

    Public ReadOnly Property CanProvideVelocity As Boolean Implements IVelocityLayer.CanProvideVelocity
        Get
            Return Me.CanAnimate
        End Get
    End Property

    ''' <summary>
    ''' Comes from OutputBlock, so it reflects the named block when one is set and is empty when
    ''' results are missing.
    ''' </summary>
    Public ReadOnly Property AvailableProfiles As System.Collections.Generic.IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return OutputBlock.ProfileNames
        End Get
    End Property

    ''' <summary>
    ''' Stored modes never offer min/max profiles; dynamic modes defer to whether the map type
    ''' supports them.
    ''' </summary>
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            If _outputMode.IsDynamic Then
                Return Me.MapType.SupportsDynamicMinMaxProfile
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Checks only that the results file is on disk, not that it holds the datasets this map type
    ''' reads.
    ''' </summary>
    Public Function EnsureDataExists() As Boolean
        Return IO.File.Exists(Results.SourceFilename)
    End Function

    ''' <summary>
    ''' Rebuilds the point copy of the source layer: finds the layer, deletes old virtualizing
    ''' files, copies features and attributes, takes each feature's label point, fills elevations
    ''' from terrain or an attribute column, maps the points onto the geometry and adds the map
    ''' value column. Each failure sets ErrorMessage and returns early, leaving _pointMPS as it was.
    ''' </summary>
    Private Sub EnsurePointFeatureLayer(Optional ByVal reporter As Utility.Progress.ProgressReporter = Nothing, Optional ByVal forceCompute As Boolean = False)
        If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None()

        reporter.ReportProgress(0)

        'Update the route - if it doesn't need to be recomputed, don't
        If forceCompute = False AndAlso Me.FeatureTable.Rows.Count > 0 AndAlso _points IsNot Nothing AndAlso _points.Count = Me.FeatureTable.Rows.Count Then
            Return 'assume it exists
        End If

        If _pointLayername = "" Then
            'Can't do anything
            ErrorMessage = "Point layer not specified"
            Return
        End If

        Dim pointFL As FeatureLayer = Nothing
        ' With a running RasMapper the layer is searched among map layers first, then features;
        ' without one it is read from the map document XML.
        If SharedData.RasMapper IsNot Nothing Then
            pointFL = TryCast(SharedData.RasMapper.MapLayersGroup.FindLayer(_pointLayername), FeatureLayer)
            If pointFL Is Nothing Then pointFL = TryCast(SharedData.RasMapper.FeaturesGroup.FindLayer(_pointLayername), FeatureLayer)
        Else
            pointFL = RasMapperCom.GetMapLayerFromXML(SharedData.RasMapDoc, _pointLayername)
        End If

        If pointFL Is Nothing Then
            ErrorMessage = "Unable to locate point layer '" & _pointLayername & "'"
            Return
        End If

        If pointFL.FeatureCount = 0 Then
            ErrorMessage = "Zero points loaded from  layer '" & _pointLayername & "'"
            Return
        End If

        '    Delete the virtualization files if they exist
        ClearFeatureTable()
        ' Old virtualizing files are removed before features are copied in, and if one cannot be
        ' deleted the rebuild stops with an error naming that file.
        Dim virtFns As List(Of String) = GetAllVirtualizingFiles()
        For Each vfn As String In virtFns
            If IO.File.Exists(vfn) Then
                Try
                    IO.File.Delete(vfn)
                Catch ex As Exception
                    ErrorMessage = "Need to delete the file " & vfn & " to update this map, but cannot delete it."
                    Return
                End Try

            End If
        Next

        CopyFeaturesAndAttributes(pointFL)

        If _points Is Nothing Then
            _points = New PointMs()
        Else
            _points.Clear()
        End If
        ' Null features are skipped, so the point count can end up below FeatureCount.
        _points.Capacity = pointFL.FeatureCount
        For Each f As Feature In Me.Features
            If f IsNot Nothing Then
                _points.Add(f.LabelPoint(Me))
            End If
        Next

        If _points.Count > 0 Then
            ' Sized to match the points; ReDim fills zeros, which remain the elevations whenever
            ' neither branch below assigns them.
            ReDim _pointsZ(_points.Count - 1)
        End If

        Dim dt As DataTable = Me.FeatureTable()

        If _elevationSource = ElevationSources.Terrain Or _elevationSource = ElevationSources.AttributeColumn Then
            If _elevationSource = ElevationSources.Terrain Then
                Dim activeTerrain As TerrainLayer = Results.Geometry.Terrain

                If activeTerrain Is Nothing Then
                    ErrorMessage = "'Terrain' is specified as the source for these point's z values, but a terrain is not associated with this geometry"
                    Return
                End If

                ' Terrain elevations are sampled for each point, with the source layer's extent
                ' passed to bound the read.
                activeTerrain.ComputePointElevations(pointFL.Extent, _points, _pointsZ, True)
            ElseIf _elevationSource = ElevationSources.AttributeColumn Then
                Dim idx As Integer = dt.Columns.IndexOf(_elevationColumnName)
                If idx = -1 Then
                    Me.ErrorMessage = "Column named '" & _elevationColumnName & "' for the elevations was not found in the specified point layer"
                    Return
                End If

                ' Rows and points are taken to be in the same order, so row i's column value
                ' becomes the elevation of point i.
                For i As Integer = 0 To dt.Rows.Count - 1
                    Me._pointsZ(i) = CSng(dt.Rows(i)(idx))
                Next
            End If
        End If

        'Whatever elevations are, we need mappedPixels for the points.
        reporter.ReportProgress(10)

        ' Built whatever the elevation source, because valuing points needs their mapping onto the
        ' results geometry.
        _pointMPS = New RASGeometryMapPoints(Results.Geometry)

        _pointMPS.ComputeForPoints(_points, False, reporter.WithProgressModifier(10, 0.9F))

        'Add the column to store values if it doesn't exist
        If dt.Columns.Contains(sMapValue) = False Then dt.Columns.Add(sMapValue, GetType(Single))
        reporter.ReportProgress(100)
    End Sub

    ''' <summary>
    ''' Converts an arrival value in days to a label: simulation start plus the starting offset plus
    ''' the value gives an absolute time, which is matched to the closest profile name. If no
    ''' profile index comes back (negative or Max), the formatted time itself is returned; e.g. an
    ''' offset of 1.25 days and a value of 0.5 target start plus 1.75 days.
    ''' </summary>
    Public Function GetArrivalTimeProfile(ByVal valueInDays As Single) As String
        Dim simTime As Double = Me.ArrivalStartingSimulationTime
        Dim simDate As DateTime = Results.SimulationStart
        Dim absDT As DateTime = simDate.AddDays(simTime + valueInDays)

        Dim idx As Integer = OutputBlock.ClosestProfileIndex(Utilities.DSS.ConvertToDSSDateTime(absDT))

        If idx < 0 OrElse idx = MaxProfileIndex Then
            Return RasMapperLib.SharedData.AppropriateDatetimeString(absDT, False)
        Else
            Return OutputBlock.ProfileNames(idx)
        End If
    End Function

#Region "XML"

    ''' <summary>
    ''' Only non-default settings are written, matching the defaults XMLLoadMetadata falls back to;
    ''' ProfileIndex and ProfileName are always written so loading can choose between them.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(ByVal doc As System.Xml.XmlDocument, ByVal layernode As System.Xml.XmlElement)
        MyBase.XMLSaveMetadata(doc, layernode)

        Dim nodResultsMapLayer As System.Xml.XmlElement = doc.CreateElement("MapParameters")
        layernode.AppendChild(nodResultsMapLayer)

        MapType?.XMLSave(nodResultsMapLayer)

        If String.IsNullOrEmpty(_baseLayerName) = False Then nodResultsMapLayer.SetAttribute("LayerName", Me._baseLayerName)
        If _outputMode.Equals(OutputModes.DynamicSurface) = False Then nodResultsMapLayer.SetAttribute("OutputMode", Me._outputMode.Description)
        ' The stored file path is written relative to the map document so the project folder can
        ' move.
        If Me.OutputModeIsStoredType Then nodResultsMapLayer.SetAttribute("StoredFilename", Utilities.Path.MakeRelative(Me.SourceFilename, SharedData.RasMapFilename))
        If Me._overwriteTerrainLayerName <> "" Then nodResultsMapLayer.SetAttribute("Terrain", Me._overwriteTerrainLayerName)

        If _pointLayername <> "" Then nodResultsMapLayer.SetAttribute("PointLayername", _pointLayername)
        If _elevationSource <> ElevationSources.Terrain And _elevationSource <> MinProfileIndex Then nodResultsMapLayer.SetAttribute("ElevationSource", CInt(_elevationSource).ToString)
        If _elevationColumnName <> "" Then nodResultsMapLayer.SetAttribute("ElevationColumn", _elevationColumnName)

        ' Zero is the load default, so it is left out.
        If ContourPolygonValue <> 0 Then nodResultsMapLayer.SetAttribute("ContourPolygonValue", Me.ContourPolygonValue.ToString)

        nodResultsMapLayer.SetAttribute("ProfileIndex", Me._profileIndex.ToString)
        nodResultsMapLayer.SetAttribute("ProfileName", Me.CurrentProfileName())

        If String.IsNullOrEmpty(_outputBlockName) = False Then nodResultsMapLayer.SetAttribute("OutputBlock", _outputBlockName)

        If Single.IsNaN(Me._depthThreshold) = False Then nodResultsMapLayer.SetAttribute("ArrivalDepth", Me._depthThreshold.ToString)

        If _arrivalStartMode <> ArrivalStartModes.AtBeginning Then nodResultsMapLayer.SetAttribute("ArrivalStartMode", CInt(_arrivalStartMode).ToString)
        If Single.IsNaN(_arrivalSimDays) = False Then nodResultsMapLayer.SetAttribute("ArrivalSimDays", _arrivalSimDays.ToString)
        If Single.IsNaN(_arrivalSimHours) = False Then nodResultsMapLayer.SetAttribute("ArrivalSimHours", _arrivalSimHours.ToString)
        If Single.IsNaN(_arrivalSimMinutes) = False Then nodResultsMapLayer.SetAttribute("ArrivalSimMinutes", _arrivalSimMinutes.ToString)
        If _arrivalAbsDateTime <> "" Then nodResultsMapLayer.SetAttribute("ArrivalAbsDateTime", _arrivalAbsDateTime)
        If _useHours = False Then nodResultsMapLayer.SetAttribute("Hours", _useHours.ToString)

        'should the parameters be saved to the layer file? - yes, so the description can be updated. 
        If _arrivalAsDelta Then nodResultsMapLayer.SetAttribute("ArrivalAsDelta", _arrivalAsDelta.ToString)
    End Sub

    ''' <summary>
    ''' Needs Results assigned first, since the profile index is resolved through
    ''' Results.SelectBestProfileIndex; a layer node without MapParameters keeps all current
    ''' settings.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(ByVal xmllayer As System.Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmllayer)

        Dim nod As System.Xml.XmlNode = xmllayer.SelectSingleNode("MapParameters")
        If nod Is Nothing Then Return
        _mapType = Mapping.MapTypes.LoadFromXML(nod)
        _baseLayerName = Utilities.XML.StringAttribute(nod, "LayerName", "") 'Overrides the base layer name

        _outputMode = OutputModes.LoadFromDescription(Utilities.XML.StringAttribute(nod, "OutputMode", ""))
        ' An unrecognized or missing mode description falls back to the dynamic surface.
        If _outputMode.Equals(OutputModes.Unknown) Then _outputMode = OutputModes.DynamicSurface

        'Stored map is auto-found
        _overwriteTerrainLayerName = Utilities.XML.StringAttribute(nod, "Terrain", "")

        Me._pointLayername = Utilities.XML.StringAttribute(nod, "PointLayername", "")
        Me._elevationSource = CType(Utilities.XML.IntegerAttribute(nod, "ElevationSource", 0), ElevationSources)
        Me._elevationColumnName = Utilities.XML.StringAttribute(nod, "ElevationColumn", "")

        Me.ContourPolygonValue = Utilities.XML.SingleAttribute(nod, "ContourPolygonValue", 0)

        ' A true MaxDepth or MinDepth attribute takes precedence over the saved profile index and
        ' name.
        If Utilities.XML.BooleanAttribute(nod, "MaxDepth", False) Then
            Me.SetToMaxProfile()
        ElseIf Utilities.XML.BooleanAttribute(nod, "MinDepth", False) Then
            Me.SetToMinProfile()
        Else
            Dim prIndexDefault As Integer = Utilities.XML.IntegerAttribute(nod, "ProfileIndex", 0)
            Dim prNameDefault As String = Utilities.XML.StringAttribute(nod, "ProfileName", "")
            Me._profileIndex = Results.SelectBestProfileIndex(prIndexDefault, prNameDefault)
        End If
        Me._outputBlockName = Utilities.XML.StringAttribute(nod, "OutputBlock", "")

        Me._depthThreshold = Utilities.XML.SingleAttribute(nod, "ArrivalDepth", Single.NaN)

        Me._arrivalStartMode = CType(Utilities.XML.IntegerAttribute(nod, "ArrivalStartMode", 0), ArrivalStartModes)
        Me._arrivalSimDays = Utilities.XML.SingleAttribute(nod, "ArrivalSimDays", Single.NaN)
        Me._arrivalSimHours = Utilities.XML.SingleAttribute(nod, "ArrivalSimHours", Single.NaN)
        Me._arrivalSimMinutes = Utilities.XML.SingleAttribute(nod, "ArrivalSimMinutes", Single.NaN)
        Me._arrivalAbsDateTime = Utilities.XML.StringAttribute(nod, "ArrivalAbsDateTime", "")
        Me._arrivalAsDelta = Utilities.XML.BooleanAttribute(nod, "ArrivalAsDelta", False)
        Me._useHours = Utilities.XML.BooleanAttribute(nod, "Hours", True)

    End Sub

#End Region

    ''' <summary>
    ''' Animating types that lack dynamic min/max support have no envelope to show, so they fall to
    ''' None instead of Max.
    ''' </summary>
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        If Me.CanAnimate AndAlso Me.MapType.SupportsDynamicMinMaxProfile = False Then
            Me.CurrentProfileIndex = NullProfileIndex
            Return
        End If

        Me.CurrentProfileIndex = MaxProfileIndex
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        If Me.CanAnimate AndAlso Me.MapType.SupportsDynamicMinMaxProfile = False Then
            Me.CurrentProfileIndex = NullProfileIndex
            Return
        End If

        Me.CurrentProfileIndex = MinProfileIndex
    End Sub

    ''' <summary>
    ''' Resolution order: the closest index if it is the Max or Min sentinel; an exact name match
    ''' ignoring case; then a time match when both names parse as dates; anything else sets None. So
    ''' a name whose closest profile has a different time clears the selection rather than picking
    ''' that neighbour.
    ''' </summary>
    Public Sub TrySetProfile(ByVal profileName As String) Implements IAnimatingLayer.TrySetProfile
        Dim idx As Integer = OutputBlock.ClosestProfileIndex(profileName)
        If idx = MaxProfileIndex OrElse idx = MinProfileIndex Then
            Me.CurrentProfileIndex = idx
            Return
        End If

        Dim foundTime As DateTime, requestedTime As DateTime
        If idx >= 0 AndAlso idx < OutputBlock.ProfileNames.Count Then
            If String.Equals(OutputBlock.ProfileNames(idx), profileName, StringComparison.InvariantCultureIgnoreCase) Then
                Me.CurrentProfileIndex = idx
                Return
            End If

            Dim foundParsed As Boolean = TryParseTime(OutputBlock.ProfileNames(idx), foundTime)
            Dim requestedParsed As Boolean = TryParseTime(profileName, requestedTime)
            If foundParsed Then
                If requestedParsed AndAlso foundTime = requestedTime Then
                    Me.CurrentProfileIndex = idx
                    Return
                End If
            End If
            Me.CurrentProfileIndex = NullProfileIndex
            Return
        End If

        Me.CurrentProfileIndex = NullProfileIndex
    End Sub

    ''' <summary>
    ''' The parsers run in order: general DateTime parsing, GARNEMEX date parsing with its exceptions
    ''' swallowed, then ddMMMyyyy with milliseconds, seconds or minutes. Nothing as the provider
    ''' means the current culture.
    ''' </summary>
    Private Shared Function TryParseTime(ByVal pfName As String, ByRef dt As DateTime) As Boolean
        If DateTime.TryParse(pfName, dt) Then Return True

        Try
            If Garnemex.Dss.Time.TryConvertFromGarnemexDateTime(pfName, dt) Then Return True
        Catch ex As Exception
        End Try

        If DateTime.TryParseExact(pfName, "ddMMMyyyy HH:mm:ss.fff", Nothing, Globalization.DateTimeStyles.None, dt) Then
            Return True
        ElseIf DateTime.TryParseExact(pfName, "ddMMMyyyy HH:mm:ss", Nothing, Globalization.DateTimeStyles.None, dt) Then
            Return True
        ElseIf DateTime.TryParseExact(pfName, "ddMMMyyyy HH:mm", Nothing, Globalization.DateTimeStyles.None, dt) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A Nothing map type is treated as Unknown so the default name can still be read.
    ''' </summary>
    Public Shared Function GetBaseDescription(ByVal map As MapTypes, ByVal mode As OutputModes) As String
        If map Is Nothing Then map = MapTypes.Unknown
        Dim desc As String = map.DefaultLayerName
        If map = MapTypes.Depth AndAlso mode = OutputModes.StoredPolygonSpecifiedDepth Then
            desc = "Inundation Boundary"
        End If
        Return desc
    End Function

    ''' <summary>
    ''' Shared version: unlike the instance method it adds no start time or Delta, has no
    ''' fraction-inundated case, and adds the contour value only for depth maps. It returns an empty
    ''' string when nothing applies, otherwise the parameters space-separated in parentheses, e.g. '
    ''' (Max hrs)'.
    ''' </summary>
    Public Shared Function GetDescriptionParams(ByVal map As MapTypes, ByVal mode As OutputModes, ByVal pfName As String, ByVal depth As Single, ByVal showHours As Boolean, ByVal polyContourBoundaryVal As Single) As String
        Dim params As String = ""
        Dim addParam As New Action(Of String)(Sub(newParam As String)
                                                  If params.Length > 0 Then params &= " "
                                                  params &= newParam
                                              End Sub)
        If map.NeedsProfile Then addParam(pfName)

        Select Case map
            Case MapTypes.Depth
                If mode = OutputModes.StoredPolygonSpecifiedDepth Then addParam("Value_" & polyContourBoundaryVal.ToString)
            Case MapTypes.Elevation, MapTypes.Flow, MapTypes.Velocity, MapTypes.DepthTimesVelocity
            Case MapTypes.ArrivalTime, MapTypes.Duration, MapTypes.Recession
                If Not Single.IsNaN(depth) AndAlso depth <> 0 Then addParam(Format(depth, "") & SharedData.ShortLengthUnits)
                If showHours Then
                    addParam("hrs")
                Else
                    addParam("days")
                End If
        End Select

        If params <> "" Then params = " (" & params & ")"
        Return params
    End Function

    ''' <summary>
    ''' Example for an arrival-time map whose type needs no profile, threshold 0.5, a sim-time start
    ''' of 1 day 6 hours, hours and Delta on: ' (0.5' plus the short length units, then ' 1d6h hrs
    ''' Delta)'. The contour value is added whenever the mode is the polygon mode, for any map type.
    ''' </summary>
    Public Function GetDescriptionParams() As String
        Dim params As String = ""
        Dim addParam As New Action(Of String)(Sub(newParam As String)
                                                  If params.Length > 0 Then params &= " "
                                                  params &= newParam
                                              End Sub)
        If MapType.NeedsProfile Then addParam(CurrentProfileName)

        If _outputMode = OutputModes.StoredPolygonSpecifiedDepth Then addParam("Value_" & ContourPolygonValue.ToString)

        Select Case MapType
            Case MapTypes.Depth, MapTypes.Elevation, MapTypes.Flow, MapTypes.Velocity, MapTypes.DepthTimesVelocity
            Case MapTypes.ArrivalTime, MapTypes.Duration, MapTypes.Recession
                If Not Single.IsNaN(_depthThreshold) AndAlso _depthThreshold <> 0 Then addParam(Format(_depthThreshold, "") & SharedData.ShortLengthUnits)
                Dim startDesc As String = ArrivalStartDescription()
                If Not String.IsNullOrWhiteSpace(startDesc) Then addParam(startDesc)
                If UseHours Then
                    addParam("hrs")
                Else
                    addParam("days")
                End If
                If ArrivalAsDelta Then addParam("Delta")
            Case MapTypes.FractionInundated
                If Not Single.IsNaN(_depthThreshold) AndAlso _depthThreshold <> 0 Then addParam(Format(_depthThreshold, "") & SharedData.ShortLengthUnits)
                Dim fractionStartDesc As String = ArrivalStartDescription()
                If Not String.IsNullOrWhiteSpace(fractionStartDesc) Then addParam(fractionStartDesc)
        End Select

        If params <> "" Then params = " (" & params & ")"
        Return params
    End Function

    ''' <summary>
    ''' Sim-time mode joins whichever components are set, e.g. days 1, hours 6 and minutes NaN give
    ''' '1d6h'; absolute mode returns the raw string only when it converts to a real time; anything
    ''' else gives an empty string.
    ''' </summary>
    Private Function ArrivalStartDescription() As String
        If _arrivalStartMode = ArrivalStartModes.AtBeginning Then Return ""

        If _arrivalStartMode = ArrivalStartModes.UseSimTime Then
            Dim desc As String = ""
            If Not Single.IsNaN(_arrivalSimDays) Then desc = desc & Format(_arrivalSimDays, "") & "d"
            If Not Single.IsNaN(_arrivalSimHours) Then desc = desc & Format(_arrivalSimHours, "") & "h"
            If Not Single.IsNaN(_arrivalSimMinutes) Then desc = desc & Format(_arrivalSimMinutes, "") & "m"
            If desc.Length > 0 Then Return desc
        ElseIf _arrivalStartMode = ArrivalStartModes.UseAbsDateTime And Not String.IsNullOrWhiteSpace(_arrivalAbsDateTime) AndAlso Utilities.DSS.ConvertFromDSSDateTime(_arrivalAbsDateTime) <> DateTime.MinValue Then
            Return _arrivalAbsDateTime
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Sentinels map to their fixed names, and an index past the end of the profile list, or
    ''' missing results, reads as 'None' instead of throwing.
    ''' </summary>
    Public ReadOnly Property CurrentProfileName() As String
        Get
            If Me.IsMinProfile Then
                Return MinProfileName
            ElseIf Me.IsMaxProfile Then
                Return MaxProfileName
            ElseIf Me.IsNullProfile OrElse Results Is Nothing OrElse OutputBlock Is Nothing OrElse OutputBlock.ProfileCount = 0 OrElse OutputBlock.ProfileNames.Count <= _profileIndex Then
                Return NullProfileName
            Else
                Return OutputBlock.ProfileNames(_profileIndex)
            End If
        End Get
    End Property

#Region "Accessors"
    Public ReadOnly Property IsMaxProfile() As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return Me._profileIndex = MaxProfileIndex
        End Get
    End Property

    ''' <summary>
    ''' Indicates if the Min/Envelope layer should be displayed
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsMinProfile() As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return Me._profileIndex = MinProfileIndex
        End Get
    End Property

    ''' <summary>
    ''' True is the map is set to a singular (non-envelope) profile
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsProfile() As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' True only for a real profile index, i.e. none of the Min, Max or None sentinels.
            Return Not (Me.IsMinProfile Or Me.IsMaxProfile Or Me.IsNullProfile)
        End Get
    End Property

    Public ReadOnly Property IsNullProfile() As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Me._profileIndex = NullProfileIndex
        End Get
    End Property

    ''' <summary>
    ''' Sentinels sit outside any valid index 0..count-1 (-1, Int32.MaxValue, Int32.MinValue), so
    ''' compare against these constants rather than range-checking.
    ''' </summary>
    Public Const NullProfileIndex As Integer = -1
    Public Const NullProfileName As String = "None"

    Public Const MaxProfileIndex As Integer = Int32.MaxValue
    Public Const MaxProfileName As String = "Max"

    Public Const MinProfileIndex As Integer = Int32.MinValue
    Public Const MinProfileName As String = "Min"

    ''' <summary>
    ''' Contour level used for StoredPolygonSpecifiedDepth output; it appears in descriptions as
    ''' 'Value_' followed by the number and is passed to each ContourBandRaster.
    ''' </summary>
    Public Property ContourPolygonValue As Single

    ''' <summary>
    ''' Computed lazily as the union of the cross-section surface, storage area and 2D flow area
    ''' extents, then cached in _extent; nothing here resets it, so a later geometry change is not
    ''' reflected.
    ''' </summary>
    Public Overrides ReadOnly Property Extent() As Extent
        Get
            If _extent Is Nothing AndAlso Me.Results IsNot Nothing Then
                'Update to include the stream centerlines
                Dim g As RASGeometry = Me.Results.Geometry
                _extent = Utilities.Vector.MaximumExtent(_extent, g.XSInterpolationSurface.Extent)
                _extent = Utilities.Vector.MaximumExtent(_extent, g.StorageArea.Extent)
                _extent = Utilities.Vector.MaximumExtent(_extent, g.D2FlowArea.Extent)
            End If
            Return _extent
        End Get
    End Property
#End Region

#Region "Terrain"
    Private _overrideTerrain As TerrainLayer
    ''' <summary>
    ''' For StoredSpecifiedTerrain the named terrain is looked up once and cached, and can be
    ''' Nothing when no RasMapper is present or the name is not found; every other mode uses the
    ''' results geometry's terrain.
    ''' </summary>
    Public Property Terrain() As TerrainLayer
        Get

            If _outputMode.Equals(OutputModes.StoredSpecifiedTerrain) Then
                'cache this result
                If _overrideTerrain Is Nothing Then
                    _overrideTerrain = SharedData.RasMapper?.TerrainsGroup.FindTerrainByName(Me._overwriteTerrainLayerName)
                End If
                Return _overrideTerrain
            Else
                Return Results.Geometry.Terrain
            End If

        End Get
        Set(ByVal Value As TerrainLayer)
            ' Keeps the cached terrain and its saved name in step; assigning Nothing clears the
            ' name too.
            _overrideTerrain = Value
            If Value Is Nothing Then
                _overwriteTerrainLayerName = Nothing
            Else
                _overwriteTerrainLayerName = Value.TerrainName
            End If
        End Set
    End Property

    ''' <summary>
    ''' This can be different from the base terrainLayer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OverwriteTerrainLayerName() As String
        Get
            Return Me._overwriteTerrainLayerName
        End Get
        Set(ByVal Value As String)
            ' Clearing the cache forces the next Terrain read to look up the new name.
            Me._overwriteTerrainLayerName = Value
            _overrideTerrain = Nothing
        End Set
    End Property

#End Region

#Region "Output Description Options"

    ''' <summary>
    ''' Only stored vector output can be exported as a shapefile.
    ''' </summary>
    Public Overrides ReadOnly Property CanExportAsShapefile() As Boolean
        Get
            Return Me.OutputModeIsStoredType And Me.OutputModeIsRaster = False
        End Get
    End Property

    Public Overrides ReadOnly Property CanExportAsPoints As Boolean
        Get
            Return _CanExportAsPoints
        End Get
    End Property
    Private _CanExportAsPoints As Boolean = False

    Public Overrides ReadOnly Property CanLabelFeatures() As Boolean
        Get
            Return Me._outputMode.IsPoint
        End Get
    End Property

    ''' <summary>
    ''' The setter also renames the display name to the new type's default, so set the map type
    ''' before any custom display name.
    ''' </summary>
    Public Property MapType() As MapTypes
        Get
            If _mapType Is Nothing Then Return MapTypes.Depth
            Return _mapType
        End Get
        Set(ByVal Value As MapTypes)
            _mapType = Value
            SetDisplayName(_mapType.DefaultLayerName)
        End Set
    End Property

    ''' <summary>
    ''' Types not listed report 'unknown'; time types follow the hours flag.
    ''' </summary>
    Public ReadOnly Property MapUnits() As String
        Get
            Select Case Me.MapType
                Case MapTypes.Depth, MapTypes.Elevation
                    Return SharedData.LengthUnits
                Case MapTypes.Flow
                    Return SharedData.FlowUnits
                Case MapTypes.Velocity
                    Return SharedData.VelocityUnits
                Case MapTypes.DepthTimesVelocity
                    Return SharedData.LengthUnits & " " & SharedData.VelocityUnits
                Case MapTypes.ArrivalTime, MapTypes.Duration, MapTypes.Recession
                    If Me._useHours Then Return "hours" Else Return "days"
                Case Else
                    Return "unknown"
            End Select
        End Get
    End Property


    Public Property OutputMode() As OutputModes
        Get
            Return Me._outputMode
        End Get
        Set(ByVal Value As OutputModes)
            Me._outputMode = Value
        End Set
    End Property

    Public ReadOnly Property OutputModeIsStoredType() As Boolean
        Get
            Return Me._outputMode.IsStored
        End Get
    End Property

    ''' <summary>
    ''' Dynamic maps of non-time types round with RoundTo value 8; time types and every non-dynamic
    ''' mode use 0.
    ''' </summary>
    Public ReadOnly Property OutputModeRounding() As Geospatial.Rasters.RoundTo
        Get
            If Me._outputMode.IsDynamic Then
                If Me.MapType = MapTypes.ArrivalTime OrElse Me.MapType = MapTypes.Duration OrElse Me.MapType = MapTypes.Recession Then Return CType(0, Geospatial.Rasters.RoundTo)
                Dim currentUnits As String = SharedData.Units
                Return CType(8, Geospatial.Rasters.RoundTo)
            Else
                Return CType(0, Geospatial.Rasters.RoundTo)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Time types get four decimals and the Laplacian types seven; all others follow the shared
    ''' output decimal setting.
    ''' </summary>
    Public ReadOnly Property OutputModeFormat() As String
        Get
            If Me.MapType = MapTypes.ArrivalTime OrElse Me.MapType = MapTypes.Duration OrElse Me.MapType = MapTypes.Recession Then Return "0.0000"
            If Me.MapType = MapTypes.LaplacianU OrElse Me.MapType = MapTypes.LaplacianV Then Return "0.0000000"
            Return SharedData.GetOutputDecimalPlacesStringFormat
        End Get

    End Property


    ''' <summary>
    ''' Indicates is the map supports animation.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property CanAnimate() As Boolean
        Get
            ' Stored and point outputs hold a single frame, so only dynamic modes can animate, and
            ' then only if the map type allows it.
            If _outputMode.IsDynamic Then
                Return Me.MapType.CanAnimate
            Else
                'Other outputs are not time varying
                Return False
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Indicates if terrain is needed by the output mode
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property OutputModeNeedsTerrain As Boolean
        Get
            ' Point modes take elevations from ElevationSource instead of requiring a terrain.
            If _outputMode.IsPoint Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indicates if the output is stored in a GDAL raster format
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OutputModeIsRaster() As Boolean
        Get
            If _outputMode.IsRaster Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private _allowNegativeDepths As Boolean = False
End Class
