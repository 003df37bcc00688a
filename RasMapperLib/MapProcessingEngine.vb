Imports H5Assist
Imports Utility.Extensions

''' <summary>
''' Writes one map tif per terrain raster file, then a VRT over those with data. On cancel it
''' deletes everything written.
''' </summary>
Public Class MapProcessingEngine

    Public Shared Sub StoreMap(
                                map As RASResultsMap,
                                terrain As TerrainLayer,
                                mapBaseFilename As String,
                                reporter As Utility.Progress.ProgressReporter
                              )

        Dim mp As New MapProcessingEngine(map, terrain, mapBaseFilename, reporter)

        Try
        ' Preprocess
        mp.PreprocessData()

        ' Only these five map types treat CurrentProfileIndex = Integer.MaxValue / MinValue as a
        ' request for a per-pixel max / min over all profiles. Every other type passes the index
        ' unchanged to StoreMap.
        If map.MapType = Mapping.MapTypes.DepthTimesVelocity _
            OrElse map.MapType = Mapping.MapTypes.DepthTimesVelocitySquared _
            OrElse map.MapType = Mapping.MapTypes.EnergyDepth _
            OrElse map.MapType = Mapping.MapTypes.EnergyElevation _
            OrElse map.MapType = Mapping.MapTypes.Froude Then
            If map.CurrentProfileIndex = Integer.MaxValue Then
                mp.StoreMapBruteForceMaxMin(True)
            ElseIf map.CurrentProfileIndex = Integer.MinValue Then
                mp.StoreMapBruteForceMaxMin(False)
            Else
                mp.StoreMap()
            End If
        Else
            mp.StoreMap()
        End If

        ' Dispose must run after storing, because it restores MeshFV2D.PixelRenderingCutoff,
        ' clears the map cache and reports 100%.
        Finally
            mp.Dispose()
        End Try
    End Sub

    Private _map As RASResultsMap
    Private _geometry As RASGeometry
    Private _result As RASResults
    Private _terrain As TerrainLayer
    Private _baseFilename As String
    Private _reporter As Utility.Progress.ProgressReporter
    Private _prevPixelCutoff As Integer

    Private _tlMapPoints As Threading.ThreadLocal(Of RASGeometryMapPoints)
    Private _bufLock As New Object
    Private _h5Lock As New Object
    Private _overlayLock As New Object

    Private _unusedBuffers As Stack(Of Single())
    Private _getReusableBuffer As Func(Of Single())
    Private _returnReusableBuffer As Action(Of Single())
    Private _cache As H5Assist.Caching.VB.CacheCollection
    Private _mapMetadata As TiffAssist.TiffMetadata(Of Single)
    Private _FTRLock As New Object
    Private _tilesPerTerrainFile As Integer()
    Private _fileProgress As Single()

    ''' <summary>
    ''' Only stores references. PreprocessData must run before any Store method.
    ''' </summary>
    Public Sub New(
                        map As RASResultsMap,
                        terrain As TerrainLayer,
                        mapBaseFilename As String,
                        reporter As Utility.Progress.ProgressReporter
                  )

        _map = map
        _result = map.Results
        _geometry = _result.Geometry
        _terrain = terrain
        _baseFilename = mapBaseFilename
        _reporter = reporter
    End Sub

    Private Sub PreprocessData()
        ' These commands ensure that all of the lengths and areas are initialized.
        _geometry.D2FlowArea.FeatureTable()
        _geometry.XSInterpolationSurface.FeatureTable()
        _geometry.StorageArea.FeatureTable()

        ' Set the pixel cutoff for mesh rendering to zero for mapping.
        ' This cutoff is for debugging display purposes only.
        _prevPixelCutoff = MeshFV2D.PixelRenderingCutoff
        ' This is a shared setting, so it affects every mesh in the process. Dispose restores the
        ' value saved just above.
        MeshFV2D.PixelRenderingCutoff = 0

        ' Each thread gets its own map points object, because they are filled per tile.
        _tlMapPoints = New Threading.ThreadLocal(Of RASGeometryMapPoints)(Function() New RASGeometryMapPoints(_geometry))
        Dim mp = _tlMapPoints.Value

        ' Per-mesh spatial indexes, areas and inverse face lengths are built once here, before the
        ' parallel tile loops.
        For Each mesh As MeshFV2D In _geometry.D2FlowArea.Meshes
            SharedData.GetMeshCellSpatialIndex(mesh)
            SharedData.GetMeshCellAreas(mesh)
            mesh.EnsureFaceInvLengths()
        Next

        ' Initialize the TIN    
        _terrain.Level0StitchTIN()

        ' -9999 is the NoData value that every comparison in this class tests against.
        _mapMetadata = New TiffAssist.TiffMetadata(Of Single)(-9999, 4)
        _mapMetadata.Artist = "GARNEMEX-RAS"
        _mapMetadata.DataType = _map.MapType.Description
        _mapMetadata.DataUnits = _map.MapUnits
        _mapMetadata.ImageDescription = _map.Description
        _mapMetadata.Rounding = _map.OutputModeRounding

        Dim totalTiles = _terrain.RasterFilesTileCount
        _tilesPerTerrainFile = _terrain.RasterFilesIndividualTileCount
        ' Each file's share of the whole progress is its tile count over the total. Example: files
        ' of 30 and 70 tiles give 0.3 and 0.7.
        _fileProgress = New Single(_tilesPerTerrainFile.Count - 1) {}
        For x = 0 To _fileProgress.Count - 1
            _fileProgress(x) = CSng(_tilesPerTerrainFile(x) / totalTiles)
        Next

        _unusedBuffers = New Stack(Of Single())
        ' 65,536 floats, one 256 x 256 tile.
        Const defaultBufferSize = 256 * 256
        _getReusableBuffer =
        Function() As Single()
            ' The pool is shared by all parallel tile workers, so every pop and push is locked.
            SyncLock _bufLock
                If _unusedBuffers.Count > 0 Then
                    Return _unusedBuffers.Pop()
                Else
                    ' Make a new buffer to add to the bucket
                    Return New Single(defaultBufferSize - 1) {}
                End If
            End SyncLock
        End Function
        _returnReusableBuffer =
        Sub(buf As Single())
            SyncLock _bufLock
                ' The pool keeps at most 257 buffers. Any further returned buffer is dropped and
                ' left to the garbage collector.
                If _unusedBuffers.Count > 256 Then Return
                _unusedBuffers.Push(buf)
            End SyncLock
        End Sub

        _cache = SharedData.GetMapCache(_map)
    End Sub

    Private Sub Dispose()
        If _tlMapPoints IsNot Nothing Then _tlMapPoints.Dispose()
        _unusedBuffers = Nothing
        _getReusableBuffer = Nothing
        _returnReusableBuffer = Nothing
        If _cache IsNot Nothing Then _cache.Clear()
        _reporter.ReportProgress(100)

        If _tlMapPoints IsNot Nothing Then MeshFV2D.PixelRenderingCutoff = _prevPixelCutoff
    End Sub

    ''' <summary>
    ''' Requires PreprocessData to have run first, since the thread-local map points, buffer pool,
    ''' cache and metadata are created there.
    ''' </summary>
    Public Sub StoreMap()
        Dim sw = Stopwatch.StartNew

        ' Store a list of all successfully computed files
        ' If the user cancels, we will delete all of these
        Dim successfulFiles As New List(Of String)

        ' This can return Nothing, in which case each tile falls back to ComputeSwitch.
        Dim simplifiedComputer = Render.Renderer.GetSimplifiedComputer(_cache, _map.CurrentProfileIndex, _map.MapType, _map.Results, _getReusableBuffer, _returnReusableBuffer)

        Using hfr As New H5Assist.VB.H5Reader(_terrain.SourceFilename)
            ' Process each terrain layer file in turn
            For t = 0 To _terrain.RasterFileCount - 1

                ' If the user has canceled then just get out
                If _reporter.CancelRequested Then GoTo CANCEL

                ' Create the map file for this raster file
                Dim filename = EnsureMapFilename(t)

                ' Update progress before the tiff file is opened
                _reporter.ReportMessage($"Processing Terrain File {(t + 1).ToString} of {_terrain.RasterFileCount.ToString}")

                ' Use the number of tiles to determine progress
                Dim startProgress = GetProgressStartingPoint(t)
                Dim rp = _reporter.WithProgressModifier(startProgress, _fileProgress(t))

                ' Open the Tiff file
                Dim subActivity = "(Map Generation)"
                ' The lambda captures subActivity as a variable, not a value, so the later
                ' assignments to "(Computing Histogram)" and "(Adding Overlays)" change the text
                ' of later progress messages.
                AddHandler rp.ProgressReported, Sub(ob, p) rp.ReportMessage($"File {(t + 1).ToString} of {_terrain.RasterFileCount.ToString}: {p.ToString}% processed {subActivity}")

                Dim hasData = False
                Dim fileWidth As Integer
                Dim fileHeight As Integer
                Dim terrainExtent As Extent
                Using tif As New TiffAssist.FloatTiffReader(_terrain(t))
                    ' Get the width and height of the image
                    fileWidth = tif.GetImageWidth(0)
                    fileHeight = tif.GetImageHeight(0)

                    ' Get the number of tiles in the image
                    '   Number of tiles is TILE TILES, not pixels
                    Dim tileWidth = tif.GetTileWidth(0)
                    Dim tileHeight = tif.GetTileHeight(0)
                    Dim numTiles = tif.GetNumTiles(0)

                    ' Get the extent for the terrain layer
                    terrainExtent = _terrain.RasterFileExtent(t)

                    ' Make a map file to use for writing
                    Using frw As New TiffAssist.FloatTiffWriter(filename, fileWidth, fileHeight, True, _mapMetadata, "8", True)
                        ' File progress is split: tiles 0–60%, histogram 60–80%, overlays 80–100%.
                        Dim engine = New TileProcessingEngine(frw, _returnReusableBuffer, rp.WithProgressModifier(0, 0.6))
                        engine.Start()
                        Threading.Tasks.Parallel.For(
                                0,
                                numTiles,
                                GetDefaultParallelOptions(),
                                Sub(n)
                                    ' If the user cancels, do not queue the tile.
                                    If Not _reporter.CancelRequested Then
                                        engine.WaitUntilBuffersDeplete(50)

                                        Dim currentRaster = _terrain.RasterFilePlainTile(t, 0, n)

                                        ' Tiles without terrain data, or outside the geometry, are
                                        ' written as NoData without reading or computing anything.
                                        If _terrain.TileHasData(t, 0, n) = False OrElse _geometry.Overlaps(currentRaster) = False Then
                                            ' Either there is no data in this tile or no mesh overlaps this tile.
                                            engine.QueueNoDataTile(n)
                                        Else
                                            Dim data As Single() = _getReusableBuffer.Invoke()
                                            ' Process one tile!
                                            Dim t1 As New Task(
                                                Sub()
                                                    ' The tif and hfr readers are shared by all parallel
                                                    ' iterations, so tile reads are serialized here. The
                                                    ' H5 lock is also passed in.
                                                    SyncLock _FTRLock
                                                        _terrain.ReadMaskedTile(t, 0, n, data, hfr, tif, _h5Lock, Nothing)
                                                    End SyncLock
                                                End Sub)

                                            ' Fetched here, on the Parallel.For thread, and
                                            ' captured into t2 and t3. Those tasks may run on
                                            ' other pool threads, where reading _tlMapPoints.Value
                                            ' would give a different instance than the one filled
                                            ' by ComputeForRaster.
                                            Dim thisMapPoints = _tlMapPoints.Value
                                            Dim t2 As New Task(Sub() thisMapPoints.ComputeForRaster(currentRaster))

                                            Dim mappableData As Single() = Nothing
                                            Dim t3 As New Task(
                                                Sub()
                                                    If simplifiedComputer Is Nothing Then
                                                        ' Without a simplified computer, ComputeSwitch reads
                                                        ' results under the same H5 lock used by the terrain
                                                        ' reads.
                                                        SyncLock _h5Lock
                                                            _map.Results.ComputeSwitch(_map, thisMapPoints, _map.CurrentProfileIndex, data, _cache, mappableData, False)
                                                        End SyncLock
                                                    Else
                                                        mappableData = simplifiedComputer(thisMapPoints, data)
                                                    End If
                                                End Sub)

                                            ' t1 (terrain read) and t2 (map point computation) do
                                            ' not depend on each other and run concurrently. t3
                                            ' needs both, so it starts only after both waits.
                                            t1.Start()
                                            t2.Start()
                                            t1.Wait()
                                            t2.Wait()
                                            t3.Start() : t3.Wait()
                                            ' Only the terrain buffer is returned here.
                                            ' mappableData is handed to the engine, which was
                                            ' given the same return action.
                                            _returnReusableBuffer(data)

                                            engine.QueueTileForWriting(n, mappableData)
                                        End If

                                    End If
                                End Sub)
                        engine.WaitForExit()

                        hasData = frw.RasterHasData
                    End Using


                End Using

                ' If the user cancels after being written, then just call it cancelled
                If _reporter.CancelRequested Then
                    successfulFiles.Add(filename)
                    GoTo CANCEL
                End If

                ' If this map has some data, then we will add the file as an overlay
                '   Otherwise, delete the file
                If hasData = True Then

                    ' Add this file to the list of successful files
                    successfulFiles.Add(filename)

                    Dim rpHist = rp.WithProgressModifier(60, 0.2)
                    subActivity = "(Computing Histogram)"
                    InterpolatedLayer.AddHistogram(filename, Nothing, rpHist)

                    ' If the user cancels after being written, then just call it cancelled
                    If _reporter.CancelRequested Then GoTo CANCEL

                    Dim rpOver = rp.WithProgressModifier(80, 0.2)
                    subActivity = "(Adding Overlays)"
                    SyncLock _overlayLock
                        InterpolatedLayer.AddSRSGeorefAddo(filename, fileWidth, fileHeight, terrainExtent.MinX, terrainExtent.MaxY, _terrain.RasterFileCellSize(t), False, Nothing, Nothing, Nothing)
                    End SyncLock
                Else
                    ' Delete the file
                    rp.ReportMessage($"File {filename.InSingleQuotes} has zero data, removing...")
                    ' Files with only NoData are removed and left out of the VRT.
                    IO.File.Delete(filename)
                End If

                ' Report that we are done processing this file.
                rp.ReportProgress(100)

            Next t
        End Using

' This is reached both by GoTo on cancel and by normal loop completion. CancelRequested decides
' whether to clean up or to build the VRT.
CANCEL:
        If _reporter.CancelRequested Then
            _reporter.ReportMessage($"Cancelling...")

            ' Remove partially computed map files If the user cancels
            '   There can cause 100s if not 1000s of map files, so delete them
            '   Give each file a try. If a failure occurs, then just move on to the next
            For Each pth In successfulFiles
                ' Each deletion is tried on its own, and failures are ignored so the rest are
                ' still removed.
                Try
                    ' Delete the file
                    If IO.File.Exists(pth) Then
                        IO.File.Delete(pth)
                    End If
                Catch ex As Exception
                End Try
            Next

            Try
                ' Delete the file
                If IO.File.Exists(_map.VRTFilename) Then
                    IO.File.Delete(_map.VRTFilename)
                End If
            Catch ex As Exception
            End Try
        Else
            ' Now that all the files have been written, let see if we should store the 
            ' VRT file as well.
            If successfulFiles.Count > 0 Then
                ' The VRT mosaics only the files that had data.
                InterpolatedLayer.CreateVRT(successfulFiles.ToArray(), _map.VRTFilename, Nothing)
                successfulFiles.Add(_map.VRTFilename)
            Else
                _map.ErrorMessage = "No files were created (all cells were NoData)"
            End If

            ' Report that the map was successfully created
            _reporter.ReportProgress(100)

            sw.Stop()
        End If

    End Sub

    ''' <summary>
    ''' Computes every profile in batches and combines them per pixel into a temporary tif for each
    ''' batch. It then merges those temporary tifs into the final file with the same max/min rule.
    ''' </summary>
    Public Sub StoreMapBruteForceMaxMin(useMax As Boolean)
        Dim func As Func(Of Single, Single, Single) = Nothing
        If useMax Then
            func = Function(a, b) Math.Max(a, b)
        Else
            func = Function(a, b) Math.Min(a, b)
        End If

        Dim sw = Stopwatch.StartNew

        ' Store a list of all successfully computed files
        ' If the user cancels, we will delete all of these
        Dim successfulFiles As New List(Of String)

        Using hfr As New H5Assist.VB.H5Reader(_terrain.SourceFilename)
            ' Process each terrain layer file in turn
            For t = 0 To _terrain.RasterFileCount - 1

                ' If the user has canceled then just get out
                If _reporter.CancelRequested Then GoTo CANCEL

                ' Create the map file for this raster file
                Dim filename = EnsureMapFilename(t)

                ' Update progress before the tiff file is opened
                _reporter.ReportMessage($"Processing Terrain File {(t + 1).ToString} of {_terrain.RasterFileCount.ToString}")

                ' Use the number of tiles to determine progress
                Dim startProgress = GetProgressStartingPoint(t)
                Dim rp = _reporter.WithProgressModifier(startProgress, _fileProgress(t))

                ' Open the Tiff file
                Dim subActivity = "(Map Generation)"
                AddHandler rp.ProgressReported, Sub(ob, p) rp.ReportMessage($"File {(t + 1).ToString} of {_terrain.RasterFileCount.ToString}: {p.ToString}% processed {subActivity}")

                Dim hasData = False
                Dim fileWidth As Integer
                Dim fileHeight As Integer
                Dim terrainExtent As Extent
                Using tif As New TiffAssist.FloatTiffReader(_terrain(t))
                    ' Get the width and height of the image
                    fileWidth = tif.GetImageWidth(0)
                    fileHeight = tif.GetImageHeight(0)

                    ' Get the number of tiles in the image
                    '   Number of tiles is TILE TILES, not pixels
                    Dim numTiles = tif.GetNumTiles(0)

                    ' Get the extent for the terrain layer
                    terrainExtent = _terrain.RasterFileExtent(t)

                    ' Make a set of temporary tiff files
                    Dim tempFiles As New List(Of String)
                    ' Fewer profile computers are held at once in a 32-bit process, which has a
                    ' smaller address space.
                    Dim ProfilesAtATime = 50
                    If Not Environment.Is64BitProcess Then ProfilesAtATime = 10
                    ' Example: 120 profiles in a 64-bit process gives Ceiling(120 / 50) = 3
                    ' batches, covering profiles 0–49, 50–99 and 100–119. With zero profiles there
                    ' are no batches, every merged tile stays NoData, and the file is deleted.
                    Dim numMaps = CInt(Math.Ceiling(_result.ProfileCount / ProfilesAtATime))

                    Dim rpTemp = rp.WithProgressModifier(0, 0.7)
                    For mid As Integer = 0 To numMaps - 1
                        ' Check to see if the user canceled
                        If _reporter.CancelRequested Then Exit For

                        Dim simplifiedComputer As New List(Of Func(Of RASGeometryMapPoints, Single(), Single()))
                        Dim variableFirstProfile = mid * ProfilesAtATime
                        ' Clamped so the last batch stops at the final profile.
                        Dim variableMaxProfile = Math.Min(variableFirstProfile + ProfilesAtATime - 1, _result.ProfileCount - 1)

                        For ProfileIndex = variableFirstProfile To variableMaxProfile
                            simplifiedComputer.Add(Render.Renderer.GetSimplifiedComputer(_cache, ProfileIndex, _map.MapType, _result, _getReusableBuffer, _returnReusableBuffer))
                        Next
                        ' Cancelling between building the computers and opening the writer skips
                        ' this batch.
                        If _reporter.CancelRequested Then Exit For

                        ' GetTempFileName creates the empty file, so it is listed at once for
                        ' cleanup.
                        Dim tempfilename = IO.Path.GetTempFileName()
                        tempFiles.Add(tempfilename)

                        ' Each batch gets an equal share of the first 70%. Example: batch 1 of 3
                        ' starts at 33 with a width of 1/3.
                        Dim rpCurrentMap = rpTemp.WithProgressModifier(CInt(100 * (CDbl(mid) / CDbl(numMaps))), CSng(1.0 / numMaps))
                        Using frw As New TiffAssist.FloatTiffWriter(tempfilename, fileWidth, fileHeight, True, _mapMetadata, "8", True)
                            Dim engine = New TileProcessingEngine(frw, _returnReusableBuffer, rpCurrentMap)
                            engine.Start()
                            Threading.Tasks.Parallel.For(
                                0,
                                numTiles,
                                GetDefaultParallelOptions(),
                                Sub(n)
                                    ' If the user cancels, do not queue the tile.
                                    If Not _reporter.CancelRequested Then
                                        engine.WaitUntilBuffersDeplete(50)

                                        Dim currentRaster = _terrain.RasterFilePlainTile(t, 0, n)

                                        If _terrain.TileHasData(t, 0, n) = False OrElse _geometry.Overlaps(currentRaster) = False Then
                                            ' Either there is no data in this tile or no mesh overlaps this tile.
                                            engine.QueueNoDataTile(n)
                                        Else
                                            Dim data As Single() = _getReusableBuffer.Invoke()
                                            ' Process one tile!
                                            Dim t1 As New Task(
                                                Sub()
                                                    SyncLock _FTRLock
                                                        _terrain.ReadMaskedTile(t, 0, n, data, hfr, tif, _h5Lock, Nothing)
                                                    End SyncLock
                                                End Sub)

                                            Dim thisMapPoints = _tlMapPoints.Value
                                            Dim t2 As New Task(Sub() thisMapPoints.ComputeForRaster(currentRaster))

                                            Dim mappableData As Single() = Nothing
                                            Dim t3 As New Task(
                                                Sub()
                                                    ' The result starts as all NoData. The first valid
                                                    ' profile value fills a pixel, and later valid
                                                    ' values are combined with func. A NoData value from
                                                    ' a profile never replaces a value.
                                                    mappableData = _getReusableBuffer.Invoke()
                                                    Utility.Buffers.ArraySetAllVB(mappableData, -9999)
                                                    For sc = 0 To simplifiedComputer.Count - 1
                                                        Dim curData = simplifiedComputer(sc).Invoke(thisMapPoints, data)
                                                        Utility.Parallel.SmartFor(mappableData.Length,
                                                            Sub(start, finish)
                                                                For m = start To finish
                                                                    Dim a = curData(m)
                                                                    Dim b = mappableData(m)

                                                                    If a <> -9999 Then
                                                                        If b = -9999 Then
                                                                            mappableData(m) = a
                                                                        Else
                                                                            mappableData(m) = func(a, b)
                                                                        End If
                                                                    End If
                                                                Next
                                                            End Sub, 256)
                                                        ' Each profile's output buffer goes back to the pool
                                                        ' once it has been merged.
                                                        _returnReusableBuffer(curData)
                                                    Next
                                                End Sub)

                                            t1.Start()
                                            t2.Start()
                                            t1.Wait()
                                            t2.Wait()
                                            t3.Start() : t3.Wait()
                                            _returnReusableBuffer(data)

                                            ' hasData is shared by all tile iterations and is only
                                            ' ever set to True. The writer's RasterHasData is not
                                            ' read in this method, so each tile is checked here
                                            ' before it is queued.
                                            If Not hasData Then
                                                Dim mapHasData = DetermineIfMapHasData(mappableData)
                                                If mapHasData Then hasData = mapHasData
                                            End If

                                            engine.QueueTileForWriting(n, mappableData)
                                        End If

                                    End If
                                End Sub)

                            engine.WaitForExit()
                        End Using

                    Next

                    ' If the user canceled, then delete all the temporary files.
                    If _reporter.CancelRequested Then
                        For Each pth In tempFiles
                            Try
                                ' Delete the file
                                If IO.File.Exists(pth) Then
                                    IO.File.Delete(pth)
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                        GoTo CANCEL
                    End If


                    ' Make a map file to use for writing
                    Using frw As New TiffAssist.FloatTiffWriter(filename, fileWidth, fileHeight, True, _mapMetadata, "8", True)
                        ' Open all the map files.
                        Dim tempReaders As New List(Of TiffAssist.FloatTiffReader)
                        For Each tmp In tempFiles
                            tempReaders.Add(New TiffAssist.FloatTiffReader(tmp))
                        Next

                        Dim rpFinal = rp.WithProgressModifier(70, 0.2)
                        Dim engine = New TileProcessingEngine(frw, _returnReusableBuffer, rpFinal)
                        engine.Start()
                        ' The merge runs one tile at a time. Each tile combines the same tile
                        ' index from every temporary file.
                        For n = 0 To numTiles - 1
                            ' If the user cancels, do not queue the tile.
                            If _reporter.CancelRequested Then Exit For

                            Dim currentRaster = _terrain.RasterFilePlainTile(t, 0, n)

                            If _terrain.TileHasData(t, 0, n) = False OrElse _geometry.Overlaps(currentRaster) = False Then
                                ' Either there is no data in this tile or no mesh overlaps this tile.
                                engine.QueueNoDataTile(n)
                            Else
                                ' Create the mappableData
                                Dim mappableData = _getReusableBuffer.Invoke()
                                Utility.Buffers.ArraySetAllVB(mappableData, -9999)
                                For tr = 0 To tempReaders.Count - 1
                                    Dim data As Single() = Nothing
                                    ' Every temporary file was written with the same tile layout
                                    ' as the terrain file, so tile n lines up across all of them.
                                    tempReaders(tr).GetTile(0, n, data)

                                    Utility.Parallel.SmartFor(mappableData.Length,
                                    Sub(start, finish)
                                        For m = start To finish
                                            Dim a = data(m)
                                            Dim b = mappableData(m)

                                            If a <> -9999 Then
                                                If b = -9999 Then
                                                    mappableData(m) = a
                                                Else
                                                    mappableData(m) = func(a, b)
                                                End If
                                            End If
                                        Next
                                    End Sub, 256)
                                Next

                                engine.QueueTileForWriting(n, mappableData)
                            End If
                        Next
                        ' The readers are disposed before their files are deleted, because an open
                        ' file cannot be deleted.
                        For Each tiffReader In tempReaders
                            tiffReader.Dispose()
                        Next
                        For Each pth In tempFiles
                            Try
                                ' Delete the file
                                IO.File.Delete(pth)
                            Catch ex As Exception
                            End Try
                        Next

                        engine.WaitForExit()
                    End Using

                End Using

                ' If the user cancels after being written, then just call it cancelled
                If _reporter.CancelRequested Then
                    ' The file is already on disk, so it is listed to make the cancel cleanup
                    ' delete it.
                    successfulFiles.Add(filename)
                    GoTo CANCEL
                End If

                ' If this map has some data, then we will add the file as an overlay
                '   Otherwise, delete the file
                If hasData = True Then

                    ' Add this file to the list of successful files
                    successfulFiles.Add(filename)

                    ' For this path: batches 0–70%, merge 70–90%, histogram 90–95%, overlays
                    ' 95–100%.
                    Dim rpHist = rp.WithProgressModifier(90, 0.05)
                    subActivity = "(Computing Histogram)"
                    InterpolatedLayer.AddHistogram(filename, Nothing, rpHist)

                    ' If the user cancels after being written, then just call it cancelled
                    If _reporter.CancelRequested Then GoTo CANCEL

                    Dim rpOver = rp.WithProgressModifier(95, 0.05)
                    subActivity = "(Adding Overlays)"
                    SyncLock _overlayLock
                        InterpolatedLayer.AddSRSGeorefAddo(filename, fileWidth, fileHeight, terrainExtent.MinX, terrainExtent.MaxY, _terrain.RasterFileCellSize(t), False, Nothing, Nothing, Nothing)
                    End SyncLock
                Else
                    ' Delete the file
                    IO.File.Delete(filename)
                End If

                ' Report that we are done processing this file.
                rp.ReportProgress(100)

            Next t
        End Using

CANCEL:
        If _reporter.CancelRequested Then
            _reporter.ReportMessage($"Cancelling...")

            ' Remove partially computed map files If the user cancels
            '   There can cause 100s if not 1000s of map files, so delete them
            '   Give each file a try. If a failure occurs, then just move on to the next
            For Each pth In successfulFiles
                Try
                    ' Delete the file
                    If IO.File.Exists(pth) Then
                        IO.File.Delete(pth)
                    End If
                Catch ex As Exception
                End Try
            Next

            Try
                ' Delete the file
                If IO.File.Exists(_map.VRTFilename) Then
                    IO.File.Delete(_map.VRTFilename)
                End If
            Catch ex As Exception
            End Try
        Else
            ' Now that all the files have been written, let see if we should store the 
            ' VRT file as well.
            If successfulFiles.Count > 0 Then
                InterpolatedLayer.CreateVRT(successfulFiles.ToArray(), _map.VRTFilename, Nothing)
                successfulFiles.Add(_map.VRTFilename)
            Else
                _map.ErrorMessage = "No files were created (all cells were NoData)"
            End If

            ' Report that the map was successfully created
            _reporter.ReportProgress(100)

            sw.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Returns True if any value differs from the -9999 NoData value, and False for an empty array.
    ''' The Return inside the lambda ends only the current chunk, so other chunks keep scanning.
    ''' hasData is only ever set to True, so concurrent writes all agree.
    ''' </summary>
    Private Function DetermineIfMapHasData(values As Single()) As Boolean
        Dim hasData = False

        '******************************************************************************
        '* WARNING: This function must be written to exit early once all data has
        '*  been encountered for all the tiles. When we have 100s of tiles per
        '*  terrain layer, this function can take a while.  Be sure that every exit
        '*  Function is called the instant some values are encountered.
        '******************************************************************************
        Utility.Parallel.SmartFor(
            values.Count,
            Sub(start, finish)
                For v = start To finish
                    If values(v) <> -9999 Then
                        hasData = True
                        Return
                    End If
                Next v
            End Sub, 256)

        Return hasData
    End Function

    ''' <summary>
    ''' Checks only the valid width x height corner of a tile whose rows are tileWidth long.
    ''' Example: with tileWidth 256, row 2 starts at offset 512.
    ''' </summary>
    Private Function DetermineIfMapHasData(values As Single(),
                    tileWidth As Integer,
                    tileHeight As Integer,
                    validWidth As Integer,
                    validHeight As Integer) As Boolean

        For y = 0 To validHeight - 1
            Dim yPosn = y * tileWidth
            For x = 0 To validWidth - 1
                If values(yPosn + x) <> -9999 Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function


    ''' <summary>
    ''' Builds "&lt;base&gt;.&lt;raster base name&gt;.tif", creates its folder if needed, and
    ''' deletes any existing file so it is written fresh.
    ''' </summary>
    Private Function EnsureMapFilename(t As Integer) As String
        Dim filename = _baseFilename & "." & _terrain.RasterBaseName(t) & ".tif"

        ' Ensure the path
        Dim folder = IO.Path.GetDirectoryName(filename)
        If IO.Directory.Exists(folder) = False Then IO.Directory.CreateDirectory(folder)

        ' Ensure no file
        If IO.File.Exists(filename) Then
            IO.File.Delete(filename)
        End If

        Return filename
    End Function

    ''' <summary>
    ''' Sums the rounded percentages of the files before t. Example: shares 0.3 and 0.7 make file 1
    ''' start at 30. Rounding each share can leave the total slightly off 100.
    ''' </summary>
    Private Function GetProgressStartingPoint(t As Integer) As Integer
        Dim startProgress = 0
        For x = 0 To t - 1
            startProgress += CInt(_fileProgress(x) * 100.0F)
        Next
        Return startProgress
    End Function

    ''' <summary>
    ''' Caps the tile workers at 32 threads.
    ''' </summary>
    Private Shared Function GetDefaultParallelOptions() As Threading.Tasks.ParallelOptions
        Return New Threading.Tasks.ParallelOptions With {.MaxDegreeOfParallelism = 32}
    End Function

End Class
