' Builds a terrain HDF file, plus its VRT and per-input GeoTIFFs, from a list of elevation
' rasters, and reports progress through an IDisplayProgress console. Initialize must run first
' because it stores the console, and Run and the lambdas all write to it. For each input, Run does
' one of two things: it copies a ready-made RAS GeoTIFF, or it translates or warps the input to
' tiled Float32 GeoTIFF and then rounds, scales, computes statistics and histogram, and adds
' overviews. The surviving TIFFs are then combined into a VRT and a terrain HDF, and a stitch TIN
' may be appended. Complete then adds the resulting terrain to the map.
Imports Geospatial.GDALAssist
Imports Geospatial.Terrain
Imports RasMapperLib.TinHelpers
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports TiffAssist
Imports Geospatial.Rasters
Imports H5Assist.VB
Imports Utility.Extensions
Imports Utility.Progress

<ComVisible(False)>
Public Class TerrainComputable
    Implements Progress.IAmComputable

    ''' <summary>
    ''' How an input raster must be converted before rounding. GetFileTranslationType chooses the
    ''' value, and Run maps it to a gdal_translate or gdalwarp command line.
    ''' </summary>
    Private Enum TranslationTypeNeeded
        TranslateWithSRS
        TranslateWithoutSRS
        Warp
        None
    End Enum

    ''' <summary>
    ''' Metadata handed to FloatTiffWriter.CopyData when each converted TIFF is rewritten in step 2.
    ''' </summary>
    Private _metadata As TiffMetadata(Of Single)
    ''' <summary>
    ''' Target SRS of the project. When it is Nothing or lacking, inputs are translated without an
    ''' SRS and no vertical unit conversion is derived.
    ''' </summary>
    Private _projectProjection As Projection
    ''' <summary>
    ''' Input raster paths. With mergeAllToSingleVRT, Run replaces the contents with the single
    ''' merged VRT path.
    ''' </summary>
    Private _filenames As List(Of String)
    ''' <summary>
    ''' Always ends with a directory separator once the constructor has run, so the paths below are
    ''' built by plain concatenation.
    ''' </summary>
    Private _baseFolder As String
    Private _terrainName As String
    Private _terrainFilename As String
    Private _writeStitchInformation As Boolean
    Private _mergeAllToSingleVRT As Boolean
    ''' <summary>
    ''' NaN, the constructor default, means "derive the Z factor per file from units". Any other
    ''' value is applied to every file and also disables the straight-copy shortcut.
    ''' </summary>
    Private _overrideZScaleFactor As Single
    Private _forceReprocessRASTiffs As Boolean = False
    Private _forceWarp As Boolean = False
    ''' <summary>
    ''' Reads _cw only when invoked, so it works only after Initialize has assigned the console.
    ''' </summary>
    Private _addRedChar As Action(Of Char) = Sub(c) _cw.AddChar(c, Color.Red)
    Private _cw As Progress.IDisplayProgress

    ''' <summary>
    ''' The output HDF path is fixed here as baseFolder + name + ".hdf". For example, "C:\T" and
    ''' "Terr" give "C:\T\Terr.hdf". The default 0.0 / 0 evaluates to NaN, which is the "no
    ''' override" sentinel.
    ''' </summary>
    Public Sub New(md As TiffMetadata(Of Single),
                   writeStitchInformation As Boolean,
                   projectProjection As Projection,
                   filenames As List(Of String),
                   baseFolder As String,
                   name As String,
                   Optional overrideZScaleFactor As Single = 0.0 / 0,
                   Optional mergeAllToSingleVRT As Boolean = False,
                   Optional forceReprocessRASTiffs As Boolean = False,
                   Optional forceWarp As Boolean = False)
        _metadata = md
        _projectProjection = projectProjection
        _filenames = filenames
        _baseFolder = baseFolder
        ' Appends the separator when it is missing, so "C:\T" and "C:\T\" produce the same paths.
        If _baseFolder.Last <> IO.Path.DirectorySeparatorChar Then _baseFolder &= IO.Path.DirectorySeparatorChar
        _terrainName = name
        _terrainFilename = _baseFolder & _terrainName & ".hdf"
        _writeStitchInformation = writeStitchInformation
        _mergeAllToSingleVRT = mergeAllToSingleVRT
        _overrideZScaleFactor = overrideZScaleFactor
        _forceReprocessRASTiffs = forceReprocessRASTiffs
        _forceWarp = forceWarp
    End Sub

    ''' <summary>
    ''' Must precede Run. Every console call in Run, including those inside TimeIt lambdas, goes
    ''' through the field set here.
    ''' </summary>
    Public Sub Initialize(cw As Progress.IDisplayProgress) Implements Progress.IAmComputable.Initialize
        Me._cw = cw
        Me._cw.SetHeaderText("Creating Terrain " & Me._terrainName.InSingleQuotes)
    End Sub

    ''' <summary>
    ''' The processing order per file is: translate or warp, round and scale, stats, histogram,
    ''' overviews. After that come the VRT, the terrain HDF, and the optional stitch TIN. Any error
    ''' or NaN statistics abort the whole run. A cancellation check after each step exits and
    ''' deletes whatever is listed in filesToDelete.
    ''' </summary>
    Public Sub Run(reporter As ProgressReporter) Implements Progress.IAmComputable.Run
        If reporter Is Nothing Then
            reporter = ProgressReporter.None
        End If

        ' HDF logging and safety checks are switched off before any HDF work, and this method
        ' never turns them back on.
        H5Reader.SetLogging(False)
        H5Reader.SetSafetyChecks(False)
        Dim vrtName = IO.Path.ChangeExtension(_terrainFilename, "vrt")
        Dim filesToDelete As New List(Of String)
        ' Returns True after printing cleanup status and deleting the registered files. Callers
        ' then Exit Sub, so a cancel stops the run at the next step boundary.
        Dim cancelClean = Function()
                              If reporter.CancelRequested Then
                                  _cw.CleanFilesPrintStatus(filesToDelete)
                                  Return True
                              End If
                              Return False
                          End Function

        Dim filesProcessed As New List(Of String)
        Dim sw = Stopwatch.StartNew
        Dim out As String = "", er As String = ""
        Dim addRed As Action(Of Char) = Sub(c) _cw.AddChar(c, Color.Red)
        _cw.AddTimeFormattedLine("Computation Task", "hh:mm:ss", Nothing)
        _cw.AddBarrier()

        If Not IO.Directory.Exists(_baseFolder) Then
            IO.Directory.CreateDirectory(_baseFolder)
        End If

        If _mergeAllToSingleVRT Then
            ' Because _baseFolder ends with a separator, GetDirectoryName returns the base folder
            ' itself, so the merged VRT lands inside it.
            Dim inputMerged = IO.Path.Combine(IO.Path.GetDirectoryName(_baseFolder), "MergedInputs.vrt")
            _cw.AddLine("Merging input files to VRT " & inputMerged, Nothing)
            ' gdalbuildvrt reads the input list from a text file next to the VRT. The file is
            ' removed after the call.
            Dim inputSources As String = IO.Path.ChangeExtension(inputMerged, ".txt")
            If IO.File.Exists(inputSources) Then IO.File.Delete(inputSources)
            Dim arIn = _filenames.ToArray
            IO.File.WriteAllLines(inputSources, arIn)
            Executables.GdalBuildVRT(inputSources, inputMerged, out, er, Nothing, Nothing, Nothing)
            IO.File.Delete(inputSources)

            _filenames.Clear()
            ' gdalbuildvrt output is checked only by the presence of the file. If it is missing,
            ' the run stops with no inputs left.
            If Not IO.File.Exists(inputMerged) Then
                _cw.AddLine("Error merging input VRT.", Color.Red)
                Exit Sub
            End If

            _filenames.Clear()
            _filenames.Add(inputMerged)
        End If

        Dim cnt = 0
        ' Smallest pixel size among files that went through full reprocessing. Copied files skip
        ' this update. It later bounds the stitch TIN threshold.
        Dim minCellSize As Double = Double.MaxValue
        Dim filesToRemove As New List(Of String)
        For Each fn In _filenames
            Dim fileSw = Stopwatch.StartNew
            Dim tiffFilename = ""
            ' For .adf inputs, this can also rewrite fn to the grid's folder path, so every GDAL
            ' call below opens the folder rather than the .adf file.
            GenerateFilename(fn, tiffFilename, filesProcessed)
            cnt += 1
            _cw.AddLine("Importing " & cnt.ToString & " of " & _filenames.Count.ToString & ": " & IO.Path.GetFileName(fn) & " -> " & IO.Path.GetFileName(tiffFilename), Nothing)
            Try
                Dim finalFileProjection = GDALRaster.GetProjection(fn)
                ' A lacking SRS is treated as no SRS. That gives a Z factor of 1 and steers
                ' translation away from warping.
                If finalFileProjection.IsValid() = SRSValidation.Lacking Then
                    finalFileProjection = Nothing
                End If
                Dim fileScaleFactor = _overrideZScaleFactor
                If Single.IsNaN(fileScaleFactor) Then
                    fileScaleFactor = GetVerticalScaleFactor(finalFileProjection)
                End If
                Dim roundingUsed As RoundTo
                Dim handled = IsRASTerrainTiff(fn, roundingUsed)
                ' Any TIFF left from an earlier run is removed first, because both IO.File.Copy
                ' and the GDAL tools write to this path.
                IO.File.Delete(tiffFilename)
                If cancelClean() Then Exit Sub
                Dim fileExt As Extent = Nothing
                ' If the extents cannot be read, fileExt stays Nothing, and the projection
                ' comparison then can only succeed on direct SRS equality.
                Try
                    fileExt = Utilities.Converter.Convert(GDALRaster.GetFullNativeExtents(fn))
                Catch ex As Exception
                End Try
                Dim translationNeeded = GetFileTranslationType(finalFileProjection, fileExt)

                ' The copy shortcut needs all four conditions: a file already in RAS layout, no
                ' reprojection, no forced reprocessing, and no Z override. Otherwise any scale or
                ' rounding would be skipped.
                If handled AndAlso translationNeeded <> TranslationTypeNeeded.Warp AndAlso Not _forceReprocessRASTiffs AndAlso Single.IsNaN(_overrideZScaleFactor) Then
                    _cw.TimeIt("Step 1 of 1: File detected as valid RAS GeoTiff. Copying...",
                               Sub()
                                   IO.File.Copy(fn, tiffFilename)
                               End Sub)
                Else
                    If translationNeeded = TranslationTypeNeeded.TranslateWithoutSRS Then
                        _cw.TimeIt("Step 1 of 4: Translating to GeoTiff without SRS...",
                           Sub()
                               Executables.GdalTranslate("-of GTIFF -ot Float32 -co TILED=YES -co COMPRESS=DEFLATE -co ZLEVEL=1 -co BIGTIFF=YES " & fn.InDoubleQuotes() & " " & tiffFilename.InDoubleQuotes(), out, er, AddressOf _cw.GDALProgressReporter, addRed, AddressOf _cw.SetActiveProcess)
                           End Sub)
                        If cancelClean() Then Exit Sub
                    ElseIf translationNeeded = TranslationTypeNeeded.TranslateWithSRS Then
                        _cw.TimeIt("Step 1 of 4: Translating to GeoTiff with SRS...",
                                    Sub()
                                        ' Stamps the project SRS onto the output without
                                        ' resampling. This path is used when the file has no SRS
                                        ' or its SRS compares equal to the project's.
                                        Executables.GdalTranslate("-of GTIFF -ot Float32 -co TILED=YES -co COMPRESS=DEFLATE -co ZLEVEL=1 -co BIGTIFF=YES -a_srs " & SharedData.SRS_GDAL_CMS & " " & fn.InDoubleQuotes() & " " & tiffFilename.InDoubleQuotes(), out, er, AddressOf _cw.GDALProgressReporter, addRed, AddressOf _cw.SetActiveProcess)
                                    End Sub)
                        If cancelClean() Then Exit Sub
                    Else
                        ' The source's first-band NoData is passed as -dstnodata, so cells outside
                        ' the warped footprint use the same NoData value. InvariantCulture keeps
                        ' "." as the decimal separator on the command line.
                        Dim noData = 0.0
                        Using g As New GDALRaster(fn)
                            noData = g.GetNoData()(0)
                        End Using

                        _cw.TimeIt("Step 1 of 4: Translating to GeoTiff and reprojecting...",
                           Sub()
                               ' Bilinear resampling from the file's Proj4 definition into the
                               ' project SRS.
                               Executables.GdalWarp("-of GTIFF -ot Float32 -co TILED=YES -co COMPRESS=DEFLATE -co ZLEVEL=1 -co BIGTIFF=YES  -r bilinear -s_srs " & finalFileProjection.GetProj4.InDoubleQuotes & " -t_srs " & SharedData.SRS_GDAL_CMS & " -dstnodata " & noData.ToString(CultureInfo.InvariantCulture) & " " & fn.InDoubleQuotes() & " " & tiffFilename.InDoubleQuotes(), out, er, AddressOf _cw.GDALProgressReporter, addRed, AddressOf _cw.SetActiveProcess)
                           End Sub)
                        If cancelClean() Then Exit Sub
                    End If

                    ' GDAL geotransform order: loc(0) is the origin X, loc(1) the pixel width, and
                    ' loc(3) the origin Y. These are read before step 2 rewrites the file.
                    Dim loc = GDALRaster.GetLocation(tiffFilename)
                    _cw.TimeIt("Step 2 of 4: Rounding and Generating Statistics...",
                               Sub()
                                   ' The translated file is renamed aside so that CopyData can
                                   ' write the rounded and scaled result under the final name. The
                                   ' intermediate file is then deleted.
                                   Dim unroundedFilename = IO.Path.ChangeExtension(tiffFilename, ".unrounded.tif")
                                   IO.File.Delete(unroundedFilename)
                                   IO.File.Move(tiffFilename, unroundedFilename)
                                   FloatTiffWriter.CopyData(unroundedFilename, tiffFilename, _metadata, fileScaleFactor, reporter, "8")
                                   IO.File.Delete(unroundedFilename)
                               End Sub)
                    If cancelClean() Then Exit Sub
                    Dim min, max, mean, std, nd As Double
                    TiffAssist.TiffReader(Of Single).ReadGDALStats(tiffFilename, 0, min, max, mean, std, nd)
                    ' A file whose statistics report it as entirely NoData is deleted and skipped
                    ' before filesProcessed.Add, so it never reaches the VRT or the terrain.
                    If nd = 1.0 Then
                        _cw.AddLine(IO.Path.GetFileName(tiffFilename) & " was 100% NoData. Removing...", Color.Red)
                        IO.File.Delete(tiffFilename)
                        filesToRemove.Add(tiffFilename)
                        _cw.AddBarrier()
                        Continue For
                    End If
                    ' NaN statistics abort the whole terrain, not just this file.
                    If Double.IsNaN(min) OrElse Double.IsNaN(max) OrElse Double.IsNaN(std) OrElse Double.IsNaN(mean) Then
                        _cw.AddLine("Error in stats generation, values came back NaN. If there are any NaN values in your raster, please fix them (or set them to NoData) and try again.", Color.Red)
                        _cw.CleanFilesPrintStatus(filesToDelete)
                        Exit Sub
                    End If

                    _cw.TimeIt("Step 3 of 4: Generating Histogram...",
                               Sub()
                                   InterpolatedLayer.AddHistogram(tiffFilename, Nothing, reporter)
                               End Sub)
                    If cancelClean() Then Exit Sub
                    Dim x, y As Integer
                    ' Image dimensions for the overview builder, read from the rounded TIFF.
                    Using tr As New FloatTiffReader(tiffFilename)
                        x = tr.GetImageWidth(0)
                        y = tr.GetImageHeight(0)
                    End Using
                    Dim originX As Double = loc(0)
                    Dim originY As Double = loc(3)
                    Dim pixelSize As Double = loc(1)
                    minCellSize = Math.Min(minCellSize, pixelSize)
                    _cw.TimeIt("Step 4 of 4: Adding Overlays...",
                               Sub()
                                   InterpolatedLayer.AddSRSGeorefAddo(tiffFilename, x, y, originX, originY, pixelSize, False, AddressOf _cw.GDALProgressReporter, addRed, AddressOf _cw.SetActiveProcess)
                               End Sub)
                    If cancelClean() Then Exit Sub
                End If

                ' Only reached when the file was copied or fully processed. GenerateFilename
                ' checks this list to keep output names unique.
                filesProcessed.Add(tiffFilename)
                fileSw.Stop()
                _cw.AddTimeFormattedLine(IO.Path.GetFileName(fn) & " Import Complete.", fileSw.PrintPrettyTimeHMS, Color.ForestGreen)
                _cw.AddBarrier()
            Catch ex As Exception
                _cw.AddLine("Error creating Terrain: " & ex.Message, Color.Red)
                _cw.CleanFilesPrintStatus(filesToDelete)
                Exit Sub
            End Try
        Next
        ' Drops any paths recorded as entirely NoData before the VRT and terrain are built.
        filesProcessed.RemoveRange(filesToRemove)

        _cw.AddLine("Final Processing: " & IO.Path.GetFileName(_terrainFilename), Nothing)
        _cw.TimeIt("Step 1 of 3: Creating " & IO.Path.GetFileName(vrtName) & "...",
                   Sub()
                       InterpolatedLayer.CreateVRT(filesProcessed.ToArray, vrtName, reporter)
                   End Sub)
        ' The VRT is registered for deletion only after it exists, so any later cancel or failure
        ' removes it.
        filesToDelete.Add(vrtName)
        If cancelClean() Then Exit Sub
        Try
            _cw.TimeIt("Step 2 of 3: Creating " & IO.Path.GetFileName(_terrainFilename & "..."),
                       Sub()
                           Geospatial.Terrain.Terrain.GenerateTerrain(_terrainFilename, filesProcessed, reporter, _writeStitchInformation)
                       End Sub)
            If reporter.CancelRequested Then
                _cw.CleanFilesPrintStatus(filesToDelete)
                Exit Sub
            End If
            ' The stitch TIN is computed from the stitch cache of the just-written HDF and
            ' appended to the same file.
            If _writeStitchInformation Then
                _cw.TimeIt("Step 3 of 3: Creating Stitch-TIN for merging rasters...",
                           Sub()
                               Dim stitchCache As New Terrain.StitchCache(_terrainFilename, Geospatial.Terrain.Terrain.GetStitchesName)

                               ' Triangulation tolerance is 10% of the finest cell, capped at
                               ' 0.01. A 1.0 cell gives 0.01, and a 0.05 cell gives 0.005. With no
                               ' reprocessed files, minCellSize stays at MaxValue and 0.01 is
                               ' used.
                               Dim threshold = Math.Min(0.01, minCellSize * 0.1)
                               Dim ttf As New DelaunayTINFactory(threshold)
                               Dim tin = ttf.ComputeTIN(Nothing, Nothing, Nothing, stitchCache, True, Double.NaN, reporter, Nothing, Nothing, Double.NaN, False)
                               If Not reporter.CancelRequested Then

                                   'Write the Stitch-TIN to the terrain file
                                   Using terrainWriter As New H5Writer(_terrainFilename)

                                       '---------------------------------------------------------------------------------------------------------------------
                                       'Stitch Points
                                       '---------------------------------------------------------------------------------------------------------------------
                                       Using hdfPointWriter As New HDFBufferedWriter(Of Double)(
                                              terrainWriter,
                                              $"{Geospatial.Terrain.Terrain.GetStitchTinName} Points",
                                              tin.Points.Count,
                                              4,
                                              "Point",
                                              New String() {"X", "Y", "Z", "M"})

                                           ' One row per TIN point with columns X, Y, Z, M. The
                                           ' row count was fixed when the writer was created.
                                           For n As Integer = 0 To tin.Points.Count - 1
                                               Dim pt As PointM = tin.Points(n)
                                               hdfPointWriter.AddRow(pt.X, pt.Y, pt.Z, pt.M)
                                           Next
                                       End Using

                                       '---------------------------------------------------------------------------------------------------------------------
                                       ' Stitch triangles
                                       '---------------------------------------------------------------------------------------------------------------------
                                       Using hdfTriWriter As New HDFBufferedWriter(Of Integer)(
                                              terrainWriter,
                                              $"{Geospatial.Terrain.Terrain.GetStitchTinName} Triangles",
                                              tin.Triangles.Count,
                                              3,
                                              "Triangle",
                                              New String() {"p0", "p1", "p2"})

                                           ' Each triangle row holds three indices into the points
                                           ' table written just above.
                                           For n As Integer = 0 To tin.Triangles.Count - 1
                                               Dim t As DevelopmentTriangle = tin.Triangles(n)
                                               hdfTriWriter.AddRow(t.p0, t.p1, t.p2)
                                           Next
                                       End Using

                                       ' The SRS and file-type attributes are written after the
                                       ' TIN datasets, in the same writer session.
                                       SharedData.HDFWriteSRS(terrainWriter)
                                       SharedData.HDFWriteFileType(terrainWriter, "GARNEMEX Terrain")
                                   End Using
                               End If

                           End Sub)
            Else
                ' The empty action still logs the step, so the three-step numbering stays visible
                ' when stitching is turned off.
                _cw.TimeIt("Step 3 of 3: Creating Stitch-TIN for merging rasters... (USER-SKIPPED)", Sub()
                                                                                                     End Sub)
            End If
            If reporter.CancelRequested Then
                _cw.CleanFilesPrintStatus(filesToDelete)
                Exit Sub
            End If
            reporter.ReportProgress(100)

            sw.Stop()
            _cw.AddBarrier()
            _cw.AddTimeFormattedLine("Terrain Complete", sw.PrintPrettyTimeHMS, Color.ForestGreen)
        Catch ex As Exception
            _cw.AddLine("Error creating Terrain: " & ex.Message, Color.Red)
            _cw.CleanFilesPrintStatus(filesToDelete)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless Run produced the HDF and a RasMapper instance is available. Otherwise it
    ''' ensures a terrain layer exists for the file, makes it visible, and zooms to it.
    ''' </summary>
    Public Sub Complete() Implements Progress.IAmComputable.Complete
        If Not IO.File.Exists(_terrainFilename) Then
            Return
        End If
        Dim mapper = SharedData.RasMapper
        If mapper Is Nothing Then
            Return
        End If
        Dim terrainLayer = mapper.TerrainsGroup.EnsureTerrain(_terrainFilename)
        If Not mapper.TerrainsGroup.IsExpanded Then
            mapper.TerrainsGroup.Expand()
        End If

        terrainLayer.Checked = True
        mapper.TerrainsGroup.Checked = True

        terrainLayer.ZoomToLayer()
    End Sub

    ''' <summary>
    ''' Returns the factor that converts file Z units to project units. A project in meters with a
    ''' file in feet gives 0.3048. A project in feet with a file in meters gives 3.28084. Any other
    ''' combination, or a missing projection, gives 1.
    ''' </summary>
    Private Function GetVerticalScaleFactor(fileProjection As Projection) As Single
        Dim zScaleFactor As Single = 1.0

        If _projectProjection Is Nothing OrElse fileProjection Is Nothing Then Return zScaleFactor

        Dim projectUnitsString = _projectProjection.GetHorizDatumUnits.ToLowerInvariant
        Dim projectIsMeters = CheckForMeters(projectUnitsString)
        Dim projectIsFt = CheckForFeet(projectUnitsString)

        Dim fileProjectUnitsString = fileProjection.GetHorizDatumUnits.ToLowerInvariant
        Dim fileIsMeters = CheckForMeters(fileProjectUnitsString)
        Dim fileIsFt = CheckForFeet(fileProjectUnitsString)

        ' If the file's horizontal datum units are neither meters nor feet, the linear units name
        ' decides instead. For example, "us survey foot" matches "foot".
        Dim fileUnitsString As String
        If Not fileIsMeters AndAlso Not fileIsFt Then
            fileUnitsString = fileProjection.GetLinearUnitsName.ToLowerInvariant
            fileIsMeters = CheckForMeters(fileUnitsString)
            fileIsFt = CheckForFeet(fileUnitsString)
        End If

        If projectIsMeters AndAlso fileIsFt Then
            zScaleFactor = 0.3048
        ElseIf projectIsFt AndAlso fileIsMeters Then
            zScaleFactor = 3.28084
        End If

        Return zScaleFactor
    End Function

    ''' <summary>
    ''' Substring match, so names such as "metre" or "meters" count, while the bare "m" must match
    ''' exactly.
    ''' </summary>
    Private Shared Function CheckForMeters(unitsString As String) As Boolean
        unitsString = unitsString.ToLowerInvariant
        Return (unitsString.Contains("meter") OrElse unitsString.Contains("meters") OrElse unitsString.Contains("metre") OrElse unitsString = "m")
    End Function

    ''' <summary>
    ''' Substring match on "feet", "ft" or "foot", case-insensitive after lowering.
    ''' </summary>
    Private Shared Function CheckForFeet(unitsString As String) As Boolean
        unitsString = unitsString.ToLowerInvariant
        Return (unitsString.Contains("feet") OrElse unitsString.Contains("ft") OrElse unitsString.Contains("foot"))
    End Function

    ''' <summary>
    ''' Output names are baseFolder + terrainName + "." + core + ".tif". With base "C:\T\", terrain
    ''' "Terr" and input "dem.tif", the result is "C:\T\Terr.dem.tif". If that is already taken,
    ''' "_1", "_2" and so on are tried. ByRef inputFilename is rewritten for .adf inputs.
    ''' </summary>
    Private Sub GenerateFilename(ByRef inputFilename As String, ByRef tiffFilename As String, alreadyProcessedFiles As IList(Of String))
        Dim coreFN As String = IO.Path.GetFileNameWithoutExtension(inputFilename)

        Dim genterFN = Function(core As String) As String
                           Dim tryFn As String = _baseFolder & _terrainName & "." & core & ".tif"
                           If Not alreadyProcessedFiles.Contains(tryFn) Then
                               Return tryFn
                           End If
                           Dim cnt As Integer = 1
                           While True
                               tryFn = _baseFolder & _terrainName & "." & core & "_" & cnt.ToString & ".tif"
                               If Not alreadyProcessedFiles.Contains(tryFn) Then
                                   Return tryFn
                               End If
                               cnt += 1
                           End While
                       End Function

        ' For an .adf input such as "...\grid1\hdr.adf", the name comes from the folder. A GUID is
        ' used when no folder name is available.
        If IO.Path.GetExtension(inputFilename).ToLower = ".adf" Then
            'ESRI BILs use their folder name as the file name...
            Dim dirName = Utilities.Path.FolderName(inputFilename)
            If String.IsNullOrWhiteSpace(dirName) Then dirName = Guid.NewGuid.ToString
            tiffFilename = genterFN(dirName)
            'Now set the input file name to the containing folder.
            inputFilename = IO.Path.GetDirectoryName(inputFilename)
        Else
            tiffFilename = genterFN(coreFN)
        End If

    End Sub

    ''' <summary>
    ''' Returns true if the file is a GeoTiff file and contains IEEE FP data on 32-bits in 256x256 tiles.
    ''' Note: This will be superseded by a different meta data check when we move to hier-structured
    ''' terrain layers.
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="roundingUsed"></param>
    ''' <returns></returns>
    Public Shared Function IsRASTerrainTiff(filename As String, ByRef roundingUsed As RoundTo) As Boolean
        Try
            If Not IO.File.Exists(filename) Then Return False
            If (IO.Path.GetExtension(filename) <> ".tif") Then Return False
            If Not TiffBase.IsIEEFPData(filename) Then Return False

            'Here, we will open the image up and verify that it contains the elevations we expect.

            Using ft As New FloatTiffReader(filename)

                ' The file must match the layout this class writes in every respect. That means
                ' 32-bit, 256x256 tiles, NoData -9999, DEFLATE compression, a full overview set,
                ' and a histogram. Any mismatch or exception returns False, which sends the file
                ' through reprocessing.
                If (ft.GetNumBitsPerSample(0) <> 32) Then Return False
                If Not ft.IsTiled(0) Then Return False
                If ft.GetTileHeight(0) <> 256 OrElse ft.GetTileWidth(0) <> 256 Then Return False

                Dim md = ft.GetTiffMetadata(0)
                roundingUsed = md.Rounding
                If (md.NoDataValue <> -9999.0) Then Return False
                ' The number of overview levels expected for the image's larger dimension is the
                ' number of space-separated tokens in the default overlay string. The TIFF must
                ' have exactly one more directory than that, counting the full-resolution image.
                ' For instance, four tokens require five directories.
                Dim numZoomLevels As Integer = InterpolatedLayer.GetDefaultOverlayString(Math.Max(ft.GetImageHeight(0), ft.GetImageWidth(0))).Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries).Length
                If (numZoomLevels <> (ft.GetNumDirectories - 1)) Then Return False
                ' A null compression name yields Nothing and falls to Case Else, so the check
                ' fails.
                Select Case md.CompressionUsed?.ToLower
                    Case "adobe_deflate"
                        'This is all ok...
                    Case Else
                        Return False
                End Select

            End Using

            'As well as access to it's histogam data.
            Dim h = TiffReader(Of Single).GetHistogram(filename)
            ' A missing or empty histogram fails the check.
            If h.IsNullOrEmpty Then Return False
            Return True

        Catch ex As Exception
            'An exception was thrown.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Order matters. forceWarp overrides everything except a file with no usable SRS, which
    ''' cannot be warped, and an invalid project projection means
    ''' translating without assigning an SRS, even when the file has one. A file with no usable SRS
    ''' gets the project SRS assigned rather than being warped.
    ''' </summary>
    Private Function GetFileTranslationType(fileProjection As Projection, Optional fileExt As Extent = Nothing) As TranslationTypeNeeded
        If _forceWarp AndAlso fileProjection IsNot Nothing Then Return TranslationTypeNeeded.Warp
        If _projectProjection Is Nothing OrElse _projectProjection.IsValid = SRSValidation.Lacking Then
            Return TranslationTypeNeeded.TranslateWithoutSRS
        End If

        ' When the file has no SRS, the project SRS is assigned. Otherwise the projections are
        ' compared, using the file extents to test the corners.
        If (fileProjection Is Nothing OrElse WoodysDeepProjectionEqual(_projectProjection, fileProjection, fileExt)) Then
            Return TranslationTypeNeeded.TranslateWithSRS
        End If
        ' The file's SRS differs from the project's, so it is reprojected.
        Return TranslationTypeNeeded.Warp

    End Function
    ''' <summary>
    ''' Compares projection1 and projection2, first directly and then through Proj4, WKT and ESRI
    ''' conversions. Each conversion tests object equality, and then tests whether the four extent
    ''' corners, transformed from projection1 to projection2, stay within 0.001 of where they
    ''' started. Each block returns True or False on its own, so a later format is tried only when
    ''' the earlier block throws.
    ''' </summary>
    Public Function WoodysDeepProjectionEqual(projection1 As Projection, projection2 As Projection, Optional projection1Extents As Extent = Nothing) As Boolean
        If projection1.IsValid = SRSValidation.Lacking Or projection2.IsValid = SRSValidation.Lacking Then Return False
        ' The stored SRS state is cleared before the first comparison and again after each block
        ' that throws.
        Projection.ClearStoredSRS()
        If projection1.IsEqual(projection2) Then Return True
        'We will now loop over all the rasterData and get the projected extents of each file, then compare if they are approximately equal

        If projection1Extents Is Nothing Then Return False
        ' Euclidean distance tolerance of 0.001 coordinate units. For example, (1000, 2000)
        ' against (1000.0005, 2000.0005) gives a distance of about 0.0007, which counts as a
        ' match.
        Dim pointsMatch = Function(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Boolean
                              Dim dist = Math.Sqrt(((x1 - x2) * (x1 - x2)) + ((y1 - y2) * (y1 - y2)))
                              If dist <= 0.001 Then Return True
                              Return False
                          End Function

        ' Index order must match the corner arrays: (MinX, MinY), (MaxX, MinY), (MinX, MaxY),
        ' (MaxX, MaxY).
        Dim checkIfExtsMatch = Function(xCoords As Double(), yCoords As Double()) As Boolean
                                   If Not pointsMatch(projection1Extents.MinX, projection1Extents.MinY, xCoords(0), yCoords(0)) Then Return False
                                   If Not pointsMatch(projection1Extents.MaxX, projection1Extents.MinY, xCoords(1), yCoords(1)) Then Return False
                                   If Not pointsMatch(projection1Extents.MinX, projection1Extents.MaxY, xCoords(2), yCoords(2)) Then Return False
                                   If Not pointsMatch(projection1Extents.MaxX, projection1Extents.MaxY, xCoords(3), yCoords(3)) Then Return False
                                   Return True
                               End Function

        '1.) Check if the projections are equal if converted to Proj4 format
        Try
            Dim proj1 As Proj4Projection
            If projection1.GetType Is GetType(Proj4Projection) Then
                proj1 = projection1
            Else
                proj1 = New Proj4Projection(projection1.GetProj4())
            End If

            Dim proj2 As Proj4Projection
            If projection2.GetType Is GetType(Proj4Projection) Then
                proj2 = projection2
            Else
                proj2 = New Proj4Projection(projection2.GetProj4())
            End If

            If proj1.IsEqual(proj2) Then Return True

            'If the projections are not equal in the Proj4 format, try projecting the points of each raster to their projected coordinates and compare
            Dim proj1X(3) As Double
            Dim proj1Y(3) As Double
            Dim proj1Z(3) As Double
            proj1X(0) = projection1Extents.MinX : proj1Y(0) = projection1Extents.MinY
            proj1X(1) = projection1Extents.MaxX : proj1Y(1) = projection1Extents.MinY
            proj1X(2) = projection1Extents.MinX : proj1Y(2) = projection1Extents.MaxY
            proj1X(3) = projection1Extents.MaxX : proj1Y(3) = projection1Extents.MaxY
            ' After this call the arrays are read as coordinates in proj2. A match means the
            ' transform leaves every corner in place.
            Projector.TransformPoints(proj1, proj2, proj1X, proj1Y, proj1Z)

            If checkIfExtsMatch(proj1X, proj1Y) Then Return True
            Return False
        Catch ex As Exception
            Projection.ClearStoredSRS()
        End Try

        '2.) Check if the projections are equal if converted to WKT format
        Try
            Dim proj1 As WKTProjection
            If projection1.GetType Is GetType(WKTProjection) Then
                proj1 = projection1
            Else
                proj1 = New WKTProjection(projection1.GetWKT())
            End If

            Dim proj2 As WKTProjection
            If projection2.GetType Is GetType(WKTProjection) Then
                proj2 = projection2
            Else
                proj2 = New WKTProjection(projection2.GetWKT)
            End If

            If proj1.IsEqual(proj2) Then Return True

            'If the projections are not equal in the WKT format, try projecting the points of each raster to their projected coordinates and compare
            Dim proj1X(3) As Double
            Dim proj1Y(3) As Double
            Dim proj1Z(3) As Double
            proj1X(0) = projection1Extents.MinX : proj1Y(0) = projection1Extents.MinY
            proj1X(1) = projection1Extents.MaxX : proj1Y(1) = projection1Extents.MinY
            proj1X(2) = projection1Extents.MinX : proj1Y(2) = projection1Extents.MaxY
            proj1X(3) = projection1Extents.MaxX : proj1Y(3) = projection1Extents.MaxY
            Projector.TransformPoints(proj1, proj2, proj1X, proj1Y, proj1Z)

            If checkIfExtsMatch(proj1X, proj1Y) Then Return True
            Return False
        Catch ex As Exception
            Projection.ClearStoredSRS()
        End Try

        '3.) Check if the projections are equal if converted to ESRI format
        Try
            Dim proj1 As ESRIProjection
            If projection1.GetType Is GetType(ESRIProjection) Then
                proj1 = projection1
            Else
                ' A GUID-named .prj file in the temp folder carries the ESRI export. It is read
                ' back into an ESRIProjection and then deleted.
                Dim prjPath As String = IO.Path.GetTempPath() & Guid.NewGuid.ToString & ".prj"
                If IO.File.Exists(prjPath) Then prjPath = IO.Path.GetTempPath() & Guid.NewGuid.ToString & ".prj"
                projection1.ExportEsri(prjPath)
                proj1 = New ESRIProjection(prjPath)
                IO.File.Delete(prjPath)
            End If

            Dim proj2 As ESRIProjection
            If projection2.GetType Is GetType(ESRIProjection) Then
                proj2 = projection2
            Else
                Dim prjPath As String = IO.Path.GetTempPath() & Guid.NewGuid.ToString & ".prj"
                If IO.File.Exists(prjPath) Then prjPath = IO.Path.GetTempPath() & Guid.NewGuid.ToString & ".prj"
                projection2.ExportEsri(prjPath)
                proj2 = New ESRIProjection(prjPath)
                IO.File.Delete(prjPath)
            End If

            If proj1.IsEqual(proj2) Then Return True

            'If the projections are not equal in the ESRI format, try projecting the points of each raster to their projected coordinates and compare
            Dim proj1X(3) As Double
            Dim proj1Y(3) As Double
            Dim proj1Z(3) As Double
            proj1X(0) = projection1Extents.MinX : proj1Y(0) = projection1Extents.MinY
            proj1X(1) = projection1Extents.MaxX : proj1Y(1) = projection1Extents.MinY
            proj1X(2) = projection1Extents.MinX : proj1Y(2) = projection1Extents.MaxY
            proj1X(3) = projection1Extents.MaxX : proj1Y(3) = projection1Extents.MaxY
            Projector.TransformPoints(proj1, proj2, proj1X, proj1Y, proj1Z)

            If checkIfExtsMatch(proj1X, proj1Y) Then Return True
            Return False
        Catch ex As Exception
            Projection.ClearStoredSRS()
        End Try

        ' Reached only when all three conversion blocks threw.
        Return False
    End Function

End Class
