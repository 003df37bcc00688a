' Manages a terrain made of an HDF5 index file, whose Terrain groups each describe one tiled float
' GeoTIFF, and samples elevations from it for display rasters, point lists, profile lines and
' elevation-volume tables. ReadRasterFilesInfo loads the per-file RasterFileInfo records lazily on
' first use, orders them by priority, and builds the VRT and histogram; almost every member
' reaches those records through RasterFilesInfo. Resampling walks the files in that order and
' reads tile values through TIFF readers, and mask and perimeter rows through HDF5 row caches kept
' in fields. It interpolates with RenderBlock so each file only fills cells still NoData, then
' triangulates the collected stitch segments over the seams and finally applies the
' ElevationModificationGroup. Point and profile queries work on level 0 tiles instead and fill
' remaining gaps from the level-0 stitch TIN, which Level0StitchTIN reads once and which
' ReadMaskedTile requires to have been read first.
Imports System.Collections.Concurrent
Imports System.Xml
Imports RasMapperLib.Terrain
Imports Utility.Extensions.IEnumerableExtensions
Imports Utility.Extensions.IListExtensions
Imports Utility.Extensions.StringExtensions
Imports Utility.Files
Imports Utility.Progress
Imports Utility.Strings
Imports Utility.Buffers

''' <summary>
''' Layer node whose child node is its ElevationModificationGroup; the constructors and XML loading
''' add or remove that child so it stays in the tree only while there are modifications to show.
''' </summary>
Public Class TerrainLayer
    Inherits InterpolatedLayer

    ''' <summary>
    ''' Labels of the extra plot options; GetStaticPlotOptions adds all eight, each switched off by
    ''' default.
    ''' </summary>
    Public Const sPlotRasterFileOutlines As String = "Plot raster file outlines"
    Public Const sPlotRasterFilenames As String = "Plot raster file names"
    Public Const sPlotTileOutlines As String = "Plot tile outlines"
    Public Const sPlotCellOutlines As String = "Plot cell outlines (when zoomed in)"
    Public Const sPlotCellValues As String = "Plot cell values (when zoomed in)"
    Public Const sPlotStitchTIN As String = "Plot stitch TIN edges"
    Public Const sPlotLevel0StitchTIN As String = "Plot Level0 stitch TIN edges"
    Public Const sPlotRemoveStitches As String = "Remove Stitch Rendering"

    ''' <summary>
    ''' File dialog filter that selects HDF terrain files.
    ''' </summary>
    Public Const shdfFilter As String = "Terrain (*.hdf)|*.hdf"
    ''' <summary>
    ''' Upper bound on the concurrent tile cache; when a resample pass finds more entries than this,
    ''' it evicts the five tiles with the oldest stamps.
    ''' </summary>
    Private Const MaxTileCount As Integer = 50

    ''' <summary>
    ''' Name of the HDF5 group whose child groups each describe one raster file of the terrain; it
    ''' is also the path tested for external links when dependencies are collected.
    ''' </summary>
    Public Const sTerrainFolder As String = "Terrain"

    ''' <summary>
    ''' Filled by ReadRasterFilesInfo from the VRT, or set to NullHistogram when no VRT exists or
    ''' could be made.
    ''' </summary>
    Private _histogram As Histogram
    ''' <summary>
    ''' Stamp counter for the tile caches; each newly added tile takes the next value as
    ''' TimeLastUsed, so the smallest stamps mark the tiles to evict first.
    ''' </summary>
    Private _tileCount As Long = 0
    ''' <summary>
    ''' Non-concurrent tile cache; ClearLRUTiles and ClearTileCache trim only this dictionary.
    ''' </summary>
    Private _tileCache As Dictionary(Of TileDescriptor, TileData)
    ''' <summary>
    ''' Tile cache shared by the parallel resample tasks, keyed by file, level and tile index,
    ''' holding tile values with their perimeter and mask rows; ClearLRUTilesConcurrent trims it.
    ''' </summary>
    Private _tileCacheConcurrent As ConcurrentDictionary(Of TileDescriptor, TileData)

    ''' <summary>
    ''' Source of the row caches below; each row cache is obtained from it for a given HDF5 file
    ''' name.
    ''' </summary>
    Private _hdf5Cache As H5Assist.Caching.VB.CacheCollection

    ''' <summary>
    ''' Row caches for the per-tile Perimeter, Mask and Min-Max datasets. Each is created on first
    ''' need from the file name then at hand, and later calls reuse the existing cache.
    ''' </summary>
    Private _hdf5PerimeterRowCache As H5Assist.Caching.VB.H5RowCache(Of Single)
    Private _hdf5MaskRowCache As H5Assist.Caching.VB.H5RowCache(Of Byte)
    Private _hdf5MinMaxNoDataRowCache As H5Assist.Caching.VB.H5RowCache(Of Single)

    ''' <summary>
    ''' Stitch TIN read by Level0StitchTIN, with its triangles indexed in _stitchTINSpatialIndex;
    ''' _triedStitchReading makes that read happen at most once, even when it fails or finds no TIN.
    ''' </summary>
    Private _level0StitchTIN As Tin = Nothing
    Private _level0Stitches As List(Of SegmentM) = Nothing
    Private _triedStitchReading As Boolean = False
    Private _stitchTINSpatialIndex As DistinctSpatialIndex
    ''' <summary>
    ''' Stitch segments and TIN from the latest Resample call that used the layer's own stitch
    ''' fields; ResampleInternal replaces both through its ByRef parameters.
    ''' </summary>
    Private _stitches As List(Of SegmentM) = Nothing
    Private _stitchTIN As Tin = Nothing

    ''' <summary>
    ''' Per-file records, sorted by ascending Priority when every file has one; this array order is
    ''' the order in which resampling lets files claim cells.
    ''' </summary>
    Private _rasterFilesInfo As RasterFileInfo() = Nothing
    Private _useParameters As Boolean = True

    Private _modificationGroup As ElevationModificationGroup
    Private _lastModificationTick As Long
    Private _currentDrawModificationCount As Integer

    Public ReadOnly Property Modifications As ElevationModificationGroup
        Get
            Return _modificationGroup
        End Get
    End Property

    Public Overrides ReadOnly Property CanRename As Boolean = True

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False

    Public Overrides ReadOnly Property BaseGroupType As Type = GetType(TerrainsGroup)

    ''' <summary>
    ''' Data type written into TIFF metadata on export.
    ''' </summary>
    Public ReadOnly Property DataType As String = "Elevation"

    ''' <summary>
    ''' Indices of raster files that DebugFilteredRasterFilesInfo leaves out; when the list is empty
    ''' that property returns the full array unchanged.
    ''' </summary>
    Private _debugFilterDisable As New List(Of Integer)

    ''' <summary>
    ''' Number format for the balloon value, driven by SharedData.VerticalDecimalPlaces: values 0 to
    ''' 5 give that many decimals, so 2 gives "0.00", and any other value keeps the three-decimal
    ''' default.
    ''' </summary>
    Public Overrides ReadOnly Property BalloonHighlightStringFormat As String
        Get
            Dim s As String = "0.000"
            Select Case SharedData.VerticalDecimalPlaces
                Case 0
                    s = "0"
                Case 1
                    s = "0.0"
                Case 2
                    s = "0.00"
                Case 3
                    s = "0.000"
                Case 4
                    s = "0.0000"
                Case 5
                    s = "0.00000"
            End Select
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Units of the elevation values, taken from the shared length units; new profiles also use
    ''' them for both axes.
    ''' </summary>
    Public Overloads ReadOnly Property DataUnits As String
        Get
            Return SharedData.LengthUnits
        End Get
    End Property

    ''' <summary>
    ''' Reads the raster file records on first access, then returns the union of the raster files'
    ''' extent and the modifications' extent. The union is recomputed on every call, so a
    ''' modification added later widens it; for example, raster files reaching x = 100 and a
    ''' modification reaching x = 120 give an extent ending at 120.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            If Not _hasLoadedRasterFiles Then
                ReadRasterFilesInfo()
            End If
            _extent = Extent.Union(_modificationGroup.Extent, _rasterFilesExtent)
            Return _extent
        End Get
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
    ''' File name of the terrain HDF without folder or extension, or an empty string when no source
    ''' file is set.
    ''' </summary>
    Public ReadOnly Property TerrainName As String
        Get
            If String.IsNullOrEmpty(SourceFilename) Then Return ""
            Return IO.Path.GetFileNameWithoutExtension(SourceFilename)
        End Get
    End Property


    Public Sub New()
        Me.New("Terrain")
    End Sub

    ''' <summary>
    ''' A layer with no source file has no modifications to load, so the modification group that
    ''' InitializeInternal just added is taken back out of the node tree.
    ''' </summary>
    Public Sub New(name As String)
        MyBase.New(name)
        InitializeInternal()
        Me.Nodes.Remove(_modificationGroup)
    End Sub

    Public Sub New(name As String, terrainFilename As String)
        MyBase.New(name, terrainFilename)
        InitializeInternal()
        ' The perimeter and mask row caches are bound to the terrain file here; the Min-Max cache
        ' is still created on first use.
        _hdf5PerimeterRowCache = _hdf5Cache.GetRowCache(Of Single)(terrainFilename)
        _hdf5MaskRowCache = _hdf5Cache.GetRowCache(Of Byte)(terrainFilename)

        ' Modifications stored in the HDF5 file are loaded at once, and the group node stays in
        ' the tree only if at least one was found.
        Me._modificationGroup.LoadModificationsFromHDF5()


        If Me._modificationGroup.AllModifiers.Count = 0 Then
            Me.Nodes.Remove(_modificationGroup)
        End If
    End Sub

    ''' <summary>
    ''' Shared setup for every constructor: fresh tile caches, a modification group owned by this
    ''' layer, and the HDF5 cache collection. The group is always added as a child node here, and
    ''' callers remove it when it has nothing to show.
    ''' </summary>
    Private Sub InitializeInternal()
        _tileCache = New Dictionary(Of TileDescriptor, TileData)
        _tileCacheConcurrent = New ConcurrentDictionary(Of TileDescriptor, TileData)

        _modificationGroup = New ElevationModificationGroup(Me)

        _hdf5Cache = New H5Assist.Caching.VB.CacheCollection
        Nodes.Add(_modificationGroup)
    End Sub

    ''' <summary>
    ''' Absolute HDF5 path of the terrain group, used by the shared optimiser that works on a file
    ''' without a layer instance.
    ''' </summary>
    Public Const RootTerrainGroup As String = "/Terrain"

    ''' <summary>
    ''' Extends the base plot options with the eight terrain options.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim mypo As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        mypo.Add(New PlotOption(sPlotRasterFileOutlines, "", False))
        mypo.Add(New PlotOption(sPlotRasterFilenames, "", False))
        mypo.Add(New PlotOption(sPlotTileOutlines, "", False))
        mypo.Add(New PlotOption(sPlotCellOutlines, "", False))
        mypo.Add(New PlotOption(sPlotCellValues, "", False))
        mypo.Add(New PlotOption(sPlotStitchTIN, "", False))
        mypo.Add(New PlotOption(sPlotLevel0StitchTIN, "", False))
        mypo.Add(New PlotOption(sPlotRemoveStitches, "", False))
        Return mypo
    End Function

    ''' <summary>
    ''' After the base metadata is read, the modification node is kept only when one of the XML
    ''' sub-layers has "Modifications" as its first attribute value, and it is removed when there
    ''' are no sub-layers at all. The Contains check stops the group from being added twice.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim subLayers As XmlNodeList = GetSubLayerList(xmlLayer)

        If subLayers.Count > 0 Then
            Dim hasModificationNode = False
            For Each xmlChild As XmlElement In subLayers
                Dim s2 As String = xmlChild.Attributes.Item(0).Value
                If s2 = "Modifications" Then
                    hasModificationNode = True
                End If

            Next

            If Not hasModificationNode Then
                Nodes.Remove(_modificationGroup)
            Else
                If Not Nodes.Contains(_modificationGroup) Then
                    Nodes.Add(_modificationGroup)
                End If
            End If
        Else
            Nodes.Remove(_modificationGroup)
        End If


    End Sub

    ''' <summary>
    ''' Only a child element of the elevation modification group type is loaded, into the existing
    ''' group, and the node is dropped again when that yields no modifiers; every child, recognised
    ''' or not, is reported as handled by returning True.
    ''' </summary>
    Protected Overrides Function XMLLoadChild(xmlEl As XmlElement) As Boolean

        Dim xmlLayerType As String = GetTypeNameFromXML(xmlEl).Trim()
        If xmlLayerType.RoughlyEquals("ElevationModificationGroup") OrElse xmlLayerType.RoughlyEquals("ElevationModificationGroup") Then
            _modificationGroup.XMLLoad(xmlEl)

            If Me._modificationGroup.AllModifiers.Count = 0 Then
                Me.Nodes.Remove(_modificationGroup)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Public access to one record; the index is into the priority-sorted array, so it may differ
    ''' from the HDF5 group order.
    ''' </summary>
    Public Function RasterFileInfo(rastIndex As Integer) As RasterFileInfo
        Return RasterFilesInfo(rastIndex)
    End Function

    ''' <summary>
    ''' Lazy accessor that calls ReadRasterFilesInfo until a read has opened the HDF5 file. When the
    ''' source is unnamed or missing, the empty array is returned and the read is tried again on the
    ''' next access.
    ''' </summary>
    Private ReadOnly Property RasterFilesInfo As RasterFileInfo()
        Get
            If Not _hasLoadedRasterFiles Then
                ReadRasterFilesInfo()
            End If

            Return _rasterFilesInfo
        End Get
    End Property

    ''' <summary>
    ''' Builds a new array without the disabled indices; for example, disabled index {1} with three
    ''' files returns files 0 and 2.
    ''' </summary>
    Private ReadOnly Property DebugFilteredRasterFilesInfo As RasterFileInfo()
        Get
            If _debugFilterDisable.Count = 0 Then
                Return RasterFilesInfo
            End If
            Dim rList As New List(Of RasterFileInfo)
            For i = 0 To RasterFilesInfo.Count - 1
                If Not _debugFilterDisable.Contains(i) Then
                    rList.Add(RasterFilesInfo(i))
                End If
            Next
            Return rList.ToArray
        End Get
    End Property

    ''' <summary>
    ''' Union of all raster file extents, set by ReadRasterFilesInfo and Nothing until the files are
    ''' read.
    ''' </summary>
    Private _rasterFilesExtent As Extent

    Public ReadOnly Property RasterFilesExtent As Extent
        Get
            Return _rasterFilesExtent
        End Get
    End Property

    ''' <summary>
    ''' Set as soon as the HDF5 file is opened, even if reading then fails, so a broken file is not
    ''' reread on every access.
    ''' </summary>
    Private _hasLoadedRasterFiles As Boolean = False
    Private Sub ReadRasterFilesInfo()

        ' An unnamed source yields an empty file list without an error, while a named but missing
        ' file also sets ErrorMessage; in both cases the loaded flag stays False.
        If String.IsNullOrEmpty(SourceFilename) Then
            _rasterFilesInfo = New RasterFileInfo() {}
            Return
        ElseIf Not IO.File.Exists(SourceFilename) Then
            ErrorMessage = $"Terrain file: '{SourceFilename}' not found."
            _rasterFilesInfo = New RasterFileInfo() {}
            Return
        End If

        Using hr As New H5Assist.VB.H5Reader(SourceFilename)
            Try
                _hasLoadedRasterFiles = True
                ' Extent.Union starts from Nothing here, so the first file's extent becomes the
                ' running union.
                _rasterFilesExtent = Nothing

                Dim hdfFileDirectory = IO.Path.GetDirectoryName(SourceFilename)

                ' Each child group under the Terrain group describes one raster file; its
                ' RasterFileInfo is built from the reader, the HDF folder, the layer name and the
                ' group name, and supplies priority, extent, tile grids and levels.
                Dim gNames As List(Of String) = hr.GetGroupNames(sTerrainFolder)
                ReDim _rasterFilesInfo(gNames.Count - 1)
                Dim layerName = IO.Path.GetFileNameWithoutExtension(SourceFilename)

                ' Files are sorted only when every one has a Priority; a single file with Priority
                ' -1 leaves the HDF5 group order. OrderBy is stable, so equal priorities keep
                ' group order; for example, priorities 2, 0, 1 become 0, 1, 2.
                Dim prioritiesGiven As Boolean = True
                For i = 0 To gNames.Count - 1
                    _rasterFilesInfo(i) = New RasterFileInfo(hr, hdfFileDirectory, layerName, gNames(i))
                    If _rasterFilesInfo(i).Priority = -1 Then
                        prioritiesGiven = False
                    End If
                    _rasterFilesExtent = Extent.Union(_rasterFilesExtent, _rasterFilesInfo(i).Extent)
                Next
                If prioritiesGiven Then
                    _rasterFilesInfo = _rasterFilesInfo.OrderBy(Function(rfi) rfi.Priority).ToArray
                End If

                ' A VRT named after the HDF and listing every raster file is built only when none
                ' exists yet; it feeds the histogram here and GetStatistics.
                If Not IO.File.Exists(VRTFilename) Then
                    If gNames.Count > 0 Then
                        Dim files(gNames.Count - 1) As String
                        For i = 0 To gNames.Count - 1
                            files(i) = _rasterFilesInfo(i).Filename
                        Next
                        CreateVRT(files, VRTFilename, Nothing)

                    End If
                End If

                If IO.File.Exists(VRTFilename) Then
                    _histogram = GetVRTHistogram(VRTFilename, Nothing)
                Else
                    _histogram = Histogram.NullHistogram
                End If

            Catch ex As Exception
                ' Any failure leaves an empty file list and an error message, with the exception
                ' text and stack trace added only in debug mode; the loaded flag is already True,
                ' so the read is not retried.
                _rasterFilesInfo = New RasterFileInfo() {}
                Dim msg = $"Error reading terrain file: '{SourceFilename}'"
                If SharedData.DebugMode Then msg &= vbCr & ex.Message & vbCr & ex.StackTrace
                ErrorMessage = msg
                Return
            End Try
        End Using

    End Sub

    Public ReadOnly Property RasterFileCount As Integer
        Get
            Return RasterFilesInfo.Count
        End Get
    End Property

    ''' <summary>
    ''' Sum of the level 0 render-block grid sizes of all files, counting every tile slot whether or
    ''' not it holds data; for example, grids of 4 × 3 and 2 × 2 give 16.
    ''' </summary>
    Public ReadOnly Property RasterFilesTileCount As Integer
        Get
            Dim c As Integer = 0
            For i = 0 To RasterFilesInfo.Count - 1
                c += RasterFilesInfo(i).RenderBlockTiles(0).CellCount
            Next
            Return c
        End Get
    End Property

    ''' <summary>
    ''' The same level 0 tile slot counts, one per file, in priority order.
    ''' </summary>
    Public ReadOnly Property RasterFilesIndividualTileCount As Integer()
        Get
            Dim v(RasterFilesInfo.Count - 1) As Integer
            For i = 0 To v.Count - 1
                v(i) = RasterFilesInfo(i).RenderBlockTiles(0).CellCount
            Next
            Return v
        End Get
    End Property

    ''' <summary>
    ''' Default property, so layer(i) gives the path of raster file i; ComputeGeneric opens TIFF
    ''' readers this way.
    ''' </summary>
    Default Public ReadOnly Property RasterFilename(index As Integer) As String
        Get
            Return RasterFilesInfo(index).Filename
        End Get
    End Property

    Public ReadOnly Property RasterBaseName(index As Integer) As String
        Get
            Return RasterFilesInfo(index).BaseName
        End Get
    End Property

    Public ReadOnly Property RasterFileExtent(index As Integer) As Extent
        Get
            Return RasterFilesInfo(index).Extent
        End Get
    End Property

    ''' <summary>
    ''' NaN when the record is Nothing or has no cell sizes; otherwise the cell size of level 0.
    ''' </summary>
    Public ReadOnly Property RasterFileCellSize(index As Integer) As Double
        Get
            Dim rfi As RasterFileInfo = RasterFilesInfo(index)
            If rfi Is Nothing Then Return Double.NaN
            If rfi.CellSize.IsNullOrEmpty Then Return Double.NaN

            Return rfi.CellSize(0)
        End Get
    End Property

    ''' <summary>
    ''' Tile edge length, in cells, at the given pyramid level of one file.
    ''' </summary>
    Public ReadOnly Property RasterFileTileSize(index As Integer, level As Integer) As Integer
        Get
            Return RasterFilesInfo(index).TileSize(level)
        End Get
    End Property

    Public ReadOnly Property RasterFileRounding(index As Integer) As String
        Get
            Return RasterFilesInfo(index).Rounding
        End Get
    End Property

    ''' <summary>
    ''' Positions the caller's RasterM on a tile of the file's plain tile grid at the given level;
    ''' the overload below does the same into a new RasterM, and RasterFileRenderTile uses the
    ''' render-block grid instead.
    ''' </summary>
    Public Sub RasterFilePlainTile(fileIndex As Integer, level As Integer, tileIndex As Integer, tileRaster As RasterM)
        Dim rfi As RasterFileInfo = RasterFilesInfo(fileIndex)

        rfi.TileRasters(level).SetCellTileRasterM(tileIndex, rfi.TileSize(level), tileRaster)
    End Sub

    Public Function RasterFilePlainTile(fileIndex As Integer, level As Integer, tileIndex As Integer) As RasterM
        Dim rfi As RasterFileInfo = RasterFilesInfo(fileIndex)
        Dim tileRaster As New RasterM
        rfi.TileRasters(level).SetCellTileRasterM(tileIndex, rfi.TileSize(level), tileRaster)
        Return tileRaster
    End Function

    Public Sub RasterFileRenderTile(fileIndex As Integer, level As Integer, tileIndex As Integer, tileRaster As RasterM)
        Dim rfi As RasterFileInfo = RasterFilesInfo(fileIndex)
        rfi.RenderBlockTiles(level).SetCellTileRasterM(tileIndex, rfi.TileSize(level), tileRaster)
    End Sub

    ''' <summary>
    ''' Statistics come from the VRT through GDAL; with no VRT on disk all four outputs are NaN.
    ''' </summary>
    Public Overloads Sub GetStatistics(ByRef min As Double, ByRef max As Double, ByRef mean As Double, ByRef stdDev As Double)
        Dim vrtFN = VRTFilename
        If Not IO.File.Exists(vrtFN) Then
            min = Double.NaN
            max = Double.NaN
            mean = Double.NaN
            stdDev = Double.NaN
            Return
        End If
        Geospatial.GDALAssist.GDALRaster.GetStats(vrtFN, min, max, mean, stdDev, False)
    End Sub

    ''' <summary>
    ''' Picks, for each file, a level counted from the top of its pyramid: Levels - targetDirFromTop
    ''' - 1, never below 0. For example, a 5-level file with targetDirFromTop 1 uses level 3, and
    ''' with 7 it uses level 0.
    ''' </summary>
    Public Sub ComputeGenericFromTop(targetDirFromTop As Integer, perTileAction As Action(Of RasterM, Single()), Optional mustOverlapWith As List(Of Extent) = Nothing, Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = ProgressReporter.None

        Dim fileCount As Integer = RasterFilesInfo.Count
        Dim targetDirectoryLevels(fileCount - 1) As Integer
        For i = 0 To fileCount - 1
            targetDirectoryLevels(i) = Math.Max(RasterFilesInfo(i).Levels - targetDirFromTop - 1, 0)
        Next
        ComputeGeneric(perTileAction, mustOverlapWith, targetDirectoryLevels, reporter)
    End Sub

    ''' <summary>
    ''' Picks, for each file, a level counted from the bottom and capped at the file's top level;
    ''' for example, targetDirFromBottom 2 gives level 2 on a 5-level file and level 1 on a 2-level
    ''' file.
    ''' </summary>
    Public Sub ComputeGenericFromBottom(targetDirFromBottom As Integer, perTileAction As Action(Of RasterM, Single()), Optional mustOverlapWith As List(Of Extent) = Nothing, Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = ProgressReporter.None

        Dim fileCount As Integer = RasterFilesInfo.Count
        Dim targetDirectoryLevels(fileCount - 1) As Integer
        For i = 0 To fileCount - 1
            targetDirectoryLevels(i) = Math.Min(targetDirFromBottom, RasterFilesInfo(i).Levels - 1)
        Next
        ComputeGeneric(perTileAction, mustOverlapWith, targetDirectoryLevels, reporter)
    End Sub

    ''' <summary>
    ''' Calls perTileAction for every render-block tile of each file at the chosen level, passing
    ''' the tile's RasterM and its values, and skips files and tiles that overlap none of
    ''' mustOverlapWith. Progress is spread over files by their share of tiles. The same tileRaster
    ''' instance is passed for every tile, so the action must copy anything it keeps.
    ''' </summary>
    Public Sub ComputeGeneric(perTileAction As Action(Of RasterM, Single()), Optional mustOverlapWith As List(Of Extent) = Nothing, Optional targetDirectoryLevels() As Integer = Nothing, Optional reporter As ProgressReporter = Nothing)

        Dim sw As Stopwatch = Stopwatch.StartNew

        Dim fileCount As Integer = RasterFilesInfo.Count

        Dim tileRaster As New RasterM
        Dim values As Single() = Nothing

        Dim levels(fileCount - 1) As Integer
        Dim tileCounts(fileCount - 1) As Integer
        For i = 0 To fileCount - 1
            ' Without a per-file level array of matching length, level 0 is used; a given level is
            ' clamped to the file's top level.
            If targetDirectoryLevels Is Nothing OrElse targetDirectoryLevels.Count <> fileCount Then
                levels(i) = Math.Min(0, RasterFilesInfo(i).Levels - 1)
            Else
                levels(i) = Math.Min(targetDirectoryLevels(i), RasterFilesInfo(i).Levels - 1)
            End If
            tileCounts(i) = RasterFilesInfo(i).RenderBlockTiles(levels(i)).CellCount
        Next
        Dim totalTiles As Integer = tileCounts.Sum
        Dim percentageComplete As Single = 0
        Dim weights(fileCount - 1) As Single
        For i = 0 To fileCount - 1
            ' Each file's share of progress is its tile count over the total; for example, 300 and
            ' 100 tiles give weights 0.75 and 0.25.
            weights(i) = tileCounts(i) / totalTiles
        Next

        For rasterIdx = 0 To RasterFileCount - 1
            Dim renderBlockCols As New List(Of Integer)
            Dim extRaster As Extent = RasterFileExtent(rasterIdx)

            ' A file with no overlap is skipped whole, but its share is still added so progress
            ' still reaches 100.
            If mustOverlapWith IsNot Nothing AndAlso Not mustOverlapWith.Any(Function(ext) extRaster.Overlaps(ext)) Then
                percentageComplete += 100 * weights(rasterIdx)
                reporter.ReportProgress(CInt(percentageComplete))
                Continue For
            End If

            Using tr As New TiffAssist.FloatTiffReader(Me(rasterIdx))
                Dim tileIndex As Integer = 0
                Dim tileComputeCount As Integer = tileCounts(rasterIdx)
                Dim level = levels(rasterIdx)
                For rbIdx = 0 To tileComputeCount - 1
                    ' The tile's RasterM is positioned before the overlap test because that test
                    ' uses its extent.
                    RasterFileRenderTile(rasterIdx, level, rbIdx, tileRaster)
                    If mustOverlapWith Is Nothing OrElse mustOverlapWith.Any(Function(ext) tileRaster.Overlaps(ext)) Then
                        ' Values are read only for tiles that pass the overlap test.
                        tr.GetTile(level, rbIdx, values)
                        perTileAction(tileRaster, values)
                    End If

                    tileIndex += 1
                    ' Progress inside a file is reported every 20 tiles; for example, tile 40 of
                    ' 300 in the first file with weight 0.75 reports 0 + 100 × 40/300 × 0.75 = 10.
                    If tileIndex Mod 20 = 0 Then
                        Dim tilePercentage As Single = (tileIndex / tileCounts(rasterIdx))
                        reporter.ReportProgress(CInt(percentageComplete + 100 * tilePercentage * weights(rasterIdx)))
                    End If
                Next
                percentageComplete += 100 * weights(rasterIdx)
                reporter.ReportProgress(CInt(percentageComplete))
            End Using
        Next

        sw.Stop()

    End Sub


    Private Sub ForceLoadObstructions()
        _modificationGroup.ForceLoad()
    End Sub

    ''' <summary>
    ''' Applies modifications to finished profiles; each profile belongs to the polyline at the same
    ''' index.
    ''' </summary>
    Private Sub ObstructProfiles(plines As List(Of Polyline), profiles() As Profile, filterTol As Single)
        _modificationGroup.ObstructProfiles(plines, profiles)
    End Sub

    Private Sub ObstructTile(tileRaster As RasterM, values() As Single, perim As Single(,))
        ObstructRaster(tileRaster, values)
        ObstructPerimeter(tileRaster, perim)
    End Sub

    Private Sub ObstructProfile(hr As H5Assist.VB.H5Reader, cellsize As Double, polylines As List(Of Polyline), profiles As Profile(), filterTol As Single)

        For i = 0 To polylines.Count - 1
            Dim pl As Polyline = polylines(i)
            Dim prof As Profile = profiles(i)
            pl.ComputeExtent()
            If prof Is Nothing Then
                prof = New Profile(DataUnits, DataUnits)
                profiles(i) = prof
            End If
        Next


        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Applies every elevation modification to a raster's values in place; the resample paths call
    ''' it last, after stitches, so modifications override both tile and stitch values.
    ''' </summary>
    Private Sub ObstructRaster(raster As RasterM, values() As Single)
        _modificationGroup.ObstructRaster(raster, values)
    End Sub
    ''' <summary>
    ''' perim holds a column of Rows values followed by a row of Cols + 1 values, which for a
    ''' 256-cell tile is the 513-value perimeter row (256 + 257).
    ''' </summary>
    Private Sub ObstructPerimeter(tileRaster As RasterM, perim As Single(,))
        'This splits up the perimeter from the raster values and converts the points along the perimeter
        'to a raster "mask", where each point ends up being a cell.  This is sort of intended to allow
        'the isoline algorithm to work on them too, and to allow us to use the same algorithms for
        'resampling rasters with elevation profile data as for those without.

        'Simply copy over the data to a 1D array
        Dim rowValues(tileRaster.Rows - 1) As Single
        Dim colValues(tileRaster.Cols) As Single
        ' BlockCopy counts bytes, so each Single takes 4; the first Rows values go to rowValues
        ' and the rest to colValues.
        Buffer.BlockCopy(perim, 0, rowValues, 0, rowValues.Count * 4)
        Buffer.BlockCopy(perim, rowValues.Count * 4, colValues, 0, colValues.Count * 4)

        ' One-cell-wide column just east of the tile's MaxX, running from MaxY down to MinY, so
        ' each of the first values sits on its own cell for ObstructRaster.
        Dim rowRaster As New RasterM(tileRaster.Rows, 1, tileRaster.MaxX + tileRaster.CellSize, tileRaster.MaxX, tileRaster.MaxY, tileRaster.MinY)
        ' One-cell-high row just south of the tile's MinY, spanning Cols + 1 cells so it includes
        ' the corner beyond MaxX.
        Dim colRaster As New RasterM(1, tileRaster.Cols + 1, tileRaster.MinX, tileRaster.MaxX + tileRaster.CellSize, tileRaster.MinY, tileRaster.MinY - tileRaster.CellSize)

        _modificationGroup.ObstructRaster(rowRaster, rowValues)
        _modificationGroup.ObstructRaster(colRaster, colValues)

        'Simply copy back the data
        Buffer.BlockCopy(rowValues, 0, perim, 0, rowValues.Count * 4)
        Buffer.BlockCopy(colValues, 0, perim, rowValues.Count * 4, colValues.Count * 4)

    End Sub

    ''' <summary>
    ''' Main resample entry: starts from the first file in priority order, uses stitches, picks
    ''' levels from the raster's cell size, and stores the resulting stitches and stitch TIN in the
    ''' layer's fields.
    ''' </summary>
    Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
        Return ResampleInternal(raster, values, _stitches, _stitchTIN, 0, True, Nothing, -1)
    End Function
    ''' <summary>
    ''' Same as the main entry, but every file is read at overrideLevel instead of a level chosen
    ''' from the cell size.
    ''' </summary>
    Public Overloads Function Resample(raster As RasterM, ByRef values() As Single, overrideLevel As Integer) As Boolean
        Return ResampleInternal(raster, values, _stitches, _stitchTIN, 0, True, Nothing, overrideLevel)
    End Function

    ''' <summary>
    ''' Lets the caller leave the layer's stitch fields untouched (passing False sends Nothing) and
    ''' supply already opened TIFF files keyed by file name; files missing from that dictionary are
    ''' skipped.
    ''' </summary>
    Public Overloads Sub Resample(raster As RasterM, ByRef values() As Single, useTerrainLayerStitches As Boolean, Optional tiffFiles As Dictionary(Of String, TiffBinaryReader.TiffFile) = Nothing, Optional overrideLevel As Integer = -1)
        If useTerrainLayerStitches Then
            ResampleInternal(raster, values, _stitches, _stitchTIN, 0, True, tiffFiles, overrideLevel)
        Else
            ResampleInternal(raster, values, Nothing, Nothing, 0, True, tiffFiles, overrideLevel)
        End If

    End Sub

    ''' <summary>
    ''' Resamples with readers supplied by the caller and returns the collected stitches in the
    ''' ByRef list, reusing the list when one is passed. readers must hold every file overlapping
    ''' the raster, because the dictionary indexer throws for a missing key and the explicit check
    ''' only catches a key mapped to Nothing.
    ''' </summary>
    Public Overloads Sub Resample(raster As RasterM, ByRef values() As Single, ByRef stitches As List(Of SegmentM), hdf5FileName As String, readers As Dictionary(Of String, TiffBinaryReader.TiffFile))

        ' Every cell starts as NoData, since the per-file pass writes only cells that are still
        ' NoData.
        ArraySetAllVB(values, NoData, raster.Cols * raster.Rows)

        If stitches Is Nothing Then
            stitches = New List(Of SegmentM)
        Else
            stitches.Clear()
        End If

        For Each rfi As RasterFileInfo In RasterFilesInfo
            If raster.Overlaps(rfi.Extent) Then
                Dim pTerrainReader As TiffBinaryReader.TiffFile = readers(rfi.Filename)
                If pTerrainReader Is Nothing Then
                    Throw New ArgumentException($"TerrainLayer.Resample: Reader {rfi.Filename} does not exist.")
                Else
                    ' hdf5FileName is used only when the row caches do not exist yet.
                    ResampleInternal(raster, values, stitches, rfi, pTerrainReader, hdf5FileName, -1)

                End If
            End If
        Next

        ' Triangulates only when there are at least two stitch segments, using a fixed 0.01
        ' tolerance, no extent limit and the TIN straight from the factory.
        If stitches.Count > 1 Then
            Dim stitchTIN As DevelopmentTin = Nothing

            Dim dtf As New DelaunayTinFactory(0.01)
            stitchTIN = dtf.ComputeTIN(Nothing, Nothing, Nothing, New StitchCache(stitches), True, Double.NaN, Nothing, Nothing, Nothing, Double.NaN, False)

            If stitchTIN IsNot Nothing Then
                stitchTIN.Rasterize(raster, values)
            End If
        End If

        ' Modifications go last so they override both tile and stitch values.
        ObstructRaster(raster, values)

    End Sub

    ''' <summary>
    ''' Fills values for the raster from every file from startRasterPriority on, in array order, so
    ''' each file only fills cells that earlier files left NoData. Returns False without touching
    ''' values when the terrain HDF is missing, otherwise True.
    ''' </summary>
    Private Function ResampleInternal(raster As RasterM, ByRef values() As Single, Optional ByRef stitches As List(Of SegmentM) = Nothing, Optional ByRef stitchTIN As Tin = Nothing, Optional startRasterPriority As Integer = 0, Optional resampleWithStitches As Boolean = True, Optional tiffFiles As Dictionary(Of String, TiffBinaryReader.TiffFile) = Nothing, Optional overrideLevel As Integer = -1) As Boolean

        If Not IO.File.Exists(SourceFilename) Then
            Return False
        Else

            ' Resetting every cell to NoData is what lets earlier files claim cells first.
            ArraySetAllVB(values, NoData, raster.Cols * raster.Rows)

            ' A passed list is cleared rather than replaced, so the caller's reference stays
            ' valid.
            If stitches Is Nothing Then
                stitches = New List(Of SegmentM)
            Else
                stitches.Clear()
            End If

            For rasterIndex = startRasterPriority To RasterFilesInfo.Count - 1
                Dim rfi As RasterFileInfo = RasterFilesInfo(rasterIndex)
                ' A missing raster file only records an error and is skipped; the other files
                ' still fill the raster.
                If Not IO.File.Exists(rfi.Filename) Then
                    ErrorMessage = $"Error resampling terrain. File '{rfi.Filename}' does not exist."
                ElseIf raster.Overlaps(rfi.Extent) Then
                    ' Without a reader dictionary each file is opened and closed here; with one,
                    ' files absent from it are skipped.
                    If tiffFiles Is Nothing Then
                        Using pTerrainReader As TiffBinaryReader.TiffFile = New TiffBinaryReader.TiffFile(rfi.Filename, Nothing)
                            ResampleInternal(raster, values, stitches, rfi, pTerrainReader, SourceFilename, overrideLevel)
                        End Using
                    ElseIf tiffFiles.ContainsKey(rfi.Filename) Then
                        ResampleInternal(raster, values, stitches, rfi, tiffFiles(rfi.Filename), SourceFilename, overrideLevel)

                    End If
                End If
            Next

            If stitches.Count > 0 AndAlso resampleWithStitches Then
                ' The M value of each stitch's first point is a length scale, and the
                ' triangulation tolerance is the smaller of 0.01 and a tenth of the smallest M;
                ' for example, a smallest M of 0.05 gives a tolerance of 0.005.
                Dim minLength As Double = Double.MaxValue
                For Each stitch As SegmentM In stitches
                    minLength = Math.Min(minLength, stitch.A.M)
                Next


                Dim tol As Double = 0.01
                tol = Math.Min(tol, minLength * 0.1)

                ' The triangulation is limited to the stitches' extent enlarged 1.5 times about
                ' its centre.
                Dim ext As New Extent(stitches.Cast(Of IExtent).ToArray)
                ext = ext.RatioAboutCenter(1.5)

                Dim repInside As Boolean = False 'ReplaceInsideCellEdge
                Dim dtf As New DelaunayTinFactory(tol)
                Dim stitchTINPre As DevelopmentTin = dtf.ComputeTIN(Nothing, Nothing, Nothing, New StitchCache(stitches), repInside, Double.NaN, Nothing, Nothing, ext, Double.NaN, False)

                If stitchTINPre Is Nothing Then
                    stitchTIN = Nothing
                Else
                    ' The development TIN is converted with MakeCleanTin, and rasterizing it
                    ' writes stitch elevations into values over the seams.
                    stitchTIN = stitchTINPre.MakeCleanTin()
                    If stitchTIN IsNot Nothing Then
                        stitchTIN.Rasterize(raster, values)
                    End If
                End If
            Else
                ' With no stitches, or stitches turned off, the stored stitch TIN is cleared so no
                ' TIN from an earlier call is kept.
                stitchTIN = Nothing
            End If

            ObstructRaster(raster, values)

            Return True
        End If

    End Function

    ''' <summary>
    ''' Reads the per-tile data flag of a file at a level; the tile index is into that level's
    ''' render-block grid.
    ''' </summary>
    Public Function TileHasData(rasteridx As Integer, pLevel As Integer, tileIdx As Integer) As Boolean
        Return RasterFilesInfo(rasteridx).TileHasAnyData(pLevel)(tileIdx)
    End Function

    ''' <summary>
    ''' Reads one level 0 tile masked to its data cells, keeping stitch-covered cells and applying
    ''' modifications. Returns False and leaves values untouched when the tile has no data, and
    ''' otherwise resizes values to the tile area when needed; for example, a tile size of 256 gives
    ''' 65,536 values. The locks are used only when given, for callers sharing readers across
    ''' threads.
    ''' </summary>
    Public Function ReadMaskedTile(rasterIdx As Integer, pyramidLevel As Integer, tileIdx As Integer, ByRef values() As Single, hr As H5Assist.VB.H5Reader, tr As TiffAssist.FloatTiffReader, Optional H5Lock As Object = Nothing, Optional FTRLock As Object = Nothing) As Boolean

        If pyramidLevel <> 0 Then
            Throw New NotImplementedException() 'At least a ratio has to be computed to deal with the smaller tile counts.
        End If

        Dim rfi As RasterFileInfo = RasterFilesInfo(rasterIdx)
        Dim sz As Integer = rfi.TileSize(pyramidLevel) * rfi.TileSize(pyramidLevel)
        If Not rfi.TileHasAnyData(pyramidLevel)(tileIdx) Then
            Return False
        End If

        If values Is Nothing OrElse values.Length <> sz Then
            ReDim values(sz - 1)
        End If

        ReadMaskedTileInternal(rfi, pyramidLevel, tileIdx, values, hr, tr, H5Lock, FTRLock)

        Return True
    End Function

    Public Function ReadMaskedTileLocked(rasterIdx As Integer, pyramidLevel As Integer, tileIdx As Integer, ByRef values() As Single, hr As H5Assist.VB.H5Reader, tr As TiffAssist.FloatTiffReader, H5Lock As Object, FTRLock As Object) As Boolean

        If pyramidLevel <> 0 Then
            Throw New NotImplementedException() 'At least a ratio has to be computed to deal with the smaller tile counts.
        End If

        Dim rfi As RasterFileInfo = RasterFilesInfo(rasterIdx)
        Dim sz As Integer = rfi.TileSize(pyramidLevel) * rfi.TileSize(pyramidLevel)
        If Not rfi.TileHasAnyData(pyramidLevel)(tileIdx) Then
            Return False
        End If

        If values Is Nothing OrElse values.Length <> sz Then
            ReDim values(sz - 1)
        End If

        ReadMaskedTileInternalLocked(rfi, pyramidLevel, tileIdx, values, hr, tr, H5Lock, FTRLock)

        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Resamples one raster file into values. Each output column and row is mapped to a tile, a
    ''' render block inside that tile and a fraction within the block, and grouped in TileColumn and
    ''' TileRow lists; each needed tile is then read once, and only output cells still NoData are
    ''' interpolated. Stitch segments found by the render blocks are appended to stitches.
    ''' </summary>
    Private Sub ResampleInternal(raster As RasterM, ByRef values() As Single, ByRef stitches As List(Of SegmentM), rfi As RasterFileInfo, tr As TiffBinaryReader.TiffFile, hdf5FileName As String, Optional overrideLevel As Integer = -1)

        Dim tileColumns As New List(Of TileColumn)
        Dim tileRaster As New RasterM

        Dim level As Integer
        If overrideLevel = -1 Then
            ' The pyramid level is chosen from the output cell size unless overrideLevel is given.
            level = rfi.ComputeLevel(raster.CellSize)
        Else
            level = overrideLevel
        End If
        Dim rbTiles = rfi.RenderBlockTiles(level)
        ' Only output cells covering the file's extent are visited.
        Dim rc As RowColRangeM = raster.RowColRange(rfi.Extent, True)

        Dim currentTileColumn As TileColumn = Nothing
        Dim currentRenderBlockColumn As RenderBlockColumn = Nothing
        tileColumns = New List(Of TileColumn)

        Dim currentTileRow As TileRow = Nothing
        Dim currentRenderBlockRow As RenderBlockRow = Nothing
        Dim tileRows As New List(Of TileRow)

        ' Columns are walked left to right, so cells of the same tile and render block come one
        ' after another, and a new group starts whenever the index changes.
        For col = rc.MinCol To rc.MaxCol
            Dim xx As Double = raster.CellCenterX(col)
            Dim tileCol As Integer = rbTiles.Col(xx)
            ' Cell centres that fall outside the file's tile grid are ignored.
            If tileCol < 0 OrElse tileCol >= rbTiles.Cols Then Continue For
            If currentTileColumn Is Nothing OrElse currentTileColumn.Index <> tileCol Then
                currentTileColumn = New TileColumn(tileCol)
                tileColumns.Add(currentTileColumn)
                ' Positions tileRaster on the tile at row 0 of this tile column; only its x
                ' geometry is needed to turn x into a render-block column and fraction.
                rbTiles.SetCellTileRasterM(0, tileCol, rfi.TileSize(level), tileRaster)
                currentRenderBlockColumn = Nothing
            End If
            Dim rbColumnIndex As Integer
            Dim xFraction As Single
            ' rbColumnIndex is the block column within the tile and xFraction the position inside
            ' that block.
            tileRaster.ColAndFraction(xx, rbColumnIndex, xFraction)

            If currentRenderBlockColumn Is Nothing OrElse
                    currentRenderBlockColumn.index <> rbColumnIndex Then
                currentRenderBlockColumn = New RenderBlockColumn(rbColumnIndex)
                currentTileColumn.RenderBlockColumns.Add(currentRenderBlockColumn)
            End If

            ' Each output column is recorded under its render block together with its fraction.
            currentRenderBlockColumn.RasterColumns.Add(New RasterColumn(col, xFraction))
        Next

        ' Rows use the same scheme, with the tile at column 0 giving the y geometry.
        For row = rc.MinRow To rc.MaxRow
            Dim yy As Double = raster.CellCenterY(row)
            Dim tileRowIdx As Integer = rbTiles.Row(yy)
            If tileRowIdx < 0 OrElse tileRowIdx >= rbTiles.Rows Then Continue For
            If currentTileRow Is Nothing OrElse currentTileRow.Index <> tileRowIdx Then
                currentTileRow = New TileRow(tileRowIdx)
                tileRows.Add(currentTileRow)
                rbTiles.SetCellTileRasterM(tileRowIdx, 0, rfi.TileSize(level), tileRaster)
                currentRenderBlockRow = Nothing
            End If
            Dim rbRowIndex As Integer
            Dim yFraction As Single
            tileRaster.RowAndFraction(yy, rbRowIndex, yFraction)

            If currentRenderBlockRow Is Nothing OrElse
                    currentRenderBlockRow.index <> rbRowIndex Then
                currentRenderBlockRow = New RenderBlockRow(rbRowIndex)
                currentTileRow.RenderBlockRows.Add(currentRenderBlockRow)
            End If

            currentRenderBlockRow.RasterRows.Add(New RasterRow(row, yFraction))
        Next

        ' Nothing is read when no output cell hits the file's grid.
        If tileRows.Count = 0 OrElse tileColumns.Count = 0 Then
            Return
        End If

        ' Adds up to two render-block columns and rows on each side of the visited area, crossing
        ' into neighbouring tiles when needed. Those blocks carry no raster cells, so they write
        ' no values, but their render blocks are still visited.
        BufferRenderBlockData(rbTiles, tileColumns, tileRows, rfi.TileSize(level), 2)

        Dim rasterLock As New Object()
        ' State shared by the parallel tasks, captured as one anonymous object; hdf5Lock
        ' serializes row-cache reads and lock guards the merged stitch list.
        Dim draw = New With {.rbColumns = tileColumns, .rbTiles = rbTiles, .rfi = rfi, .level = level, .pTerrainReader = tr, .hdf5Lock = New Object(), .r = raster, .values = values, .lock = New Object(), .stitches = New List(Of SegmentM)}

        ' Row caches are created on first use from the file name passed in, and later calls keep
        ' using them.
        If _hdf5PerimeterRowCache Is Nothing Then
            _hdf5PerimeterRowCache = _hdf5Cache.GetRowCache(Of Single)(hdf5FileName)
        End If

        If _hdf5MaskRowCache Is Nothing Then
            _hdf5MaskRowCache = _hdf5Cache.GetRowCache(Of Byte)(hdf5FileName)
        End If

        ' One parallel task per tile row. Each output cell belongs to exactly one raster row,
        ' which belongs to exactly one tile row and render-block row, so no two tasks write the
        ' same values index.
        Parallel.ForEach(tileRows, Sub(tRow)

                                       'Create a local copy of the raster that we can modify safely
                                       Dim tileSegs As New List(Of SegmentM)
                                       ' Each task positions its own RasterM, since the tasks run
                                       ' at the same time.
                                       Dim localTileRaster As New RasterM()

                                       Dim tileRowIndex As Integer = tRow.Index

                                       'Read each tile in a row at a time, instead of using the Cell Caching
                                       For Each tCol In draw.rbColumns
                                           Dim tileColumnIndex As Integer = tCol.Index
                                           ' htRowIndex is the tile's index in the render-block
                                           ' grid; it also selects that tile's row in the HDF5
                                           ' Perimeter and Mask datasets.
                                           Dim htRowIndex As Integer = draw.rbTiles.CellIndex(tileRowIndex, tileColumnIndex)
                                           ' Tiles flagged as having no data are neither read nor
                                           ' interpolated, so their cells stay NoData for later
                                           ' files or stitches.
                                           If draw.rfi.TileHasAnyData(draw.level)(htRowIndex) Then
                                               draw.rbTiles.SetCellTileRasterM(htRowIndex, draw.rfi.TileSize(draw.level), localTileRaster)

                                               Dim td As TileData

                                               Dim thisTerrainTileDescriptor As New TileDescriptor(draw.rfi.Filename, draw.level, htRowIndex)
                                               ' On a cache miss the values come from the TIFF, and
                                               ' the perimeter and mask rows from HDF5 under the
                                               ' shared lock.
                                               If Not _tileCacheConcurrent.TryGetValue(thisTerrainTileDescriptor, td) Then
                                                   td = New TileData
                                                   td.tileValues = draw.pTerrainReader.Directories(draw.level).GetTileVB(Of Single)(htRowIndex)
                                                   SyncLock draw.hdf5Lock
                                                       td.perimeterValues = _hdf5PerimeterRowCache.EnsureGetRow($"{draw.rfi.Groupname}/{draw.level}/Perimeter", htRowIndex)
                                                       td.mask = _hdf5MaskRowCache.EnsureGetRow($"{draw.rfi.Groupname}/{draw.level}/Mask", htRowIndex)
                                                   End SyncLock
                                               End If
                                               ' Only the task that adds the descriptor takes a
                                               ' fresh stamp from the counter; a cache hit
                                               ' refreshes the stamp to the counter's current
                                               ' value, so recently used tiles survive eviction.
                                               If _tileCacheConcurrent.TryAdd(thisTerrainTileDescriptor, td) Then
                                                   td.TimeLastUsed = Threading.Interlocked.Increment(_tileCount) - 1
                                               Else
                                                   td.TimeLastUsed = _tileCount
                                               End If

                                               Dim memCount As Integer = _tileCacheConcurrent.Count
                                               ' When the cache holds more than MaxTileCount tiles,
                                               ' the five oldest are removed; for example, 51
                                               ' entries drop to 46.
                                               If memCount > MaxTileCount Then
                                                   ClearLRUTilesConcurrent(5, memCount)
                                               End If

                                               ' Each thread of the inner loop gets its own
                                               ' RenderBlock on this tile with its own stitch list;
                                               ' tracking all values lets every one of them be
                                               ' gathered afterwards.
                                               Dim renderBlocks As New Threading.ThreadLocal(Of RenderBlock)(Function()
                                                                                                                 Dim rb As New RenderBlock
                                                                                                                 rb.SetTile(localTileRaster, td.tileValues, td.perimeterValues, td.mask, New List(Of SegmentM))
                                                                                                                 Return rb
                                                                                                             End Function, True)

                                               ' The render-block rows of this tile row are
                                               ' processed in parallel, and each block is set for
                                               ' its row and column before its cells are
                                               ' interpolated.
                                               Parallel.For(0, tRow.RenderBlockRows.Count,
                                                            Sub(rbrIdx As Integer)
                                                                Dim rbr As RenderBlockRow = tRow.RenderBlockRows(rbrIdx)

                                                                Dim rb As RenderBlock = renderBlocks.Value
                                                                For Each rbc In tCol.RenderBlockColumns

                                                                    ' SetRowCol returns False for blocks without data,
                                                                    ' and their cells are left as they are.
                                                                    If Not rb.SetRowCol(rbr.index, rbc.index) Then
                                                                        Continue For
                                                                    End If

                                                                    For Each rRow In rbr.RasterRows
                                                                        For Each rasterCol In rbc.RasterColumns
                                                                            ' The output index is row × column count + column of
                                                                            ' the target raster; only NoData cells are written,
                                                                            ' so files earlier in the priority order keep their
                                                                            ' values.
                                                                            Dim vIdx As Integer = rasterCol.Index + rRow.Index * draw.r.Cols
                                                                            If draw.values(vIdx) = NoData Then
                                                                                draw.values(vIdx) = rb.Interpolate(rasterCol.Fraction, rRow.Fraction)
                                                                            End If
                                                                        Next
                                                                    Next
                                                                Next
                                                            End Sub)

                                               ' Stitches from every thread's render block are
                                               ' merged before the ThreadLocal is disposed.
                                               For Each rb In renderBlocks.Values
                                                   tileSegs.AddRange(rb.Stitches)
                                               Next
                                               renderBlocks.Dispose()

                                           End If
                                       Next

                                       ' The row's stitches join the shared list under the lock.
                                       SyncLock draw.lock
                                           draw.stitches.AddRange(tileSegs)
                                       End SyncLock
                                   End Sub)

        ' The merged list is ordered by segment hash code, not by the order in which tasks
        ' finished, before it is appended to the caller's list.
        stitches.AddRange(draw.stitches.OrderBy(Function(seg) seg.GetHashCode))

    End Sub

    ''' <summary>
    ''' Extends the visited tile columns and rows by bufferRadius render blocks on each side;
    ''' tileRaster is the tile grid, so its Cols and Rows count tiles. When the outermost block is
    ''' already at a tile edge, a neighbouring tile column or row is added holding the block at its
    ''' far edge, and growth stops at the grid boundary or on an empty group. For example, a first
    ''' tile column 3 starting at block 1 with radius 2 first gains block 0, then a tile column 2
    ''' holding block tileSize - 1.
    ''' </summary>
    Private Sub BufferRenderBlockData(tileRaster As RasterM, tileColumns As List(Of TileColumn), tileRows As List(Of TileRow), tileSize As Integer, bufferRadius As Integer)
        'At the moment, this is only built to deal with one tile buffer.  The RasterM class would need to implement a buffer radius setting (like rbTiles.tileRaster.SetCellTileRasterMWithBuffer())
        'In that case we'd probably want to call this function with tileRows/Columns having been read in with a buffer already.  Perhaps the delete of extra columns/rows wouldn't even be necessary then.
        'Hmm.  At that point we may not necessarily have the extra tileRows/cols in place as we might want them for adjacent ones.  But it's a dictionary so hopefully it wouldn't be too much extra data to store.
        'Or we could still be processing things in tiles, it would just be weirded out at the edges.

        Dim firstColumn As TileColumn = tileColumns.First
        For i = 0 To bufferRadius - 1
            If firstColumn.RenderBlockColumns.Count = 0 Then
                Exit For
            End If
            Dim firstRenderBlockColumn As RenderBlockColumn = firstColumn.RenderBlockColumns.First
            If firstRenderBlockColumn.index = 0 Then
                Dim newColumnIndex As Integer = firstColumn.Index - 1
                If newColumnIndex < 0 Then
                    Exit For
                End If
                Dim newColumn As New TileColumn(newColumnIndex)
                newColumn.RenderBlockColumns.Add(New RenderBlockColumn(tileSize - 1))
                tileColumns.Insert(0, newColumn)
                firstColumn = newColumn
            Else
                firstColumn.RenderBlockColumns.Insert(0, New RenderBlockColumn(firstRenderBlockColumn.index - 1))
            End If
        Next

        ' The right side mirrors the left: growth past block tileSize - 1 moves into the next tile
        ' column at block 0, unless that column lies past the grid.
        Dim lastColumn As TileColumn = tileColumns.Last
        For i = 0 To bufferRadius - 1
            If lastColumn.RenderBlockColumns.Count = 0 Then
                Exit For
            End If
            Dim lastRenderBlockColumn As RenderBlockColumn = lastColumn.RenderBlockColumns.Last
            If lastRenderBlockColumn.index = tileSize - 1 Then
                Dim newColumnIndex As Integer = lastColumn.Index + 1
                If newColumnIndex >= tileRaster.Cols Then
                    Exit For
                End If
                Dim newColumn As New TileColumn(newColumnIndex)
                newColumn.RenderBlockColumns.Add(New RenderBlockColumn(0))
                tileColumns.Add(newColumn)
                lastColumn = newColumn
            Else
                lastColumn.RenderBlockColumns.Add(New RenderBlockColumn(lastRenderBlockColumn.index + 1))
            End If
        Next

        ' Rows are buffered the same way at the top and bottom.
        Dim firstRow As TileRow = tileRows.First
        For i = 0 To bufferRadius - 1
            If firstRow.RenderBlockRows.Count = 0 Then
                Exit For
            End If
            Dim firstRenderBlockRow As RenderBlockRow = firstRow.RenderBlockRows.First
            If firstRenderBlockRow.index = 0 Then
                Dim newRowIndex As Integer = firstRow.Index - 1
                If newRowIndex < 0 Then
                    Exit For
                End If
                Dim newRow As New TileRow(newRowIndex)
                newRow.RenderBlockRows.Add(New RenderBlockRow(tileSize - 1))
                tileRows.Insert(0, newRow)
                firstRow = newRow
            Else
                firstRow.RenderBlockRows.Insert(0, New RenderBlockRow(firstRenderBlockRow.index - 1))
            End If
        Next

        Dim lastRow As TileRow = tileRows.Last
        For i = 0 To bufferRadius - 1
            If lastRow.RenderBlockRows.Count = 0 Then
                Exit For
            End If
            Dim lastRenderBlockRow As RenderBlockRow = lastRow.RenderBlockRows.Last
            If lastRenderBlockRow.index = tileSize - 1 Then
                Dim newRowIndex As Integer = lastRow.Index + 1
                If newRowIndex >= tileRaster.Rows Then
                    Exit For
                End If
                Dim newRow As New TileRow(newRowIndex)
                newRow.RenderBlockRows.Add(New RenderBlockRow(0))
                tileRows.Add(newRow)
                lastRow = newRow
            Else
                lastRow.RenderBlockRows.Add(New RenderBlockRow(lastRenderBlockRow.index + 1))
            End If
        Next

    End Sub

    Private Sub ReadMaskedTileInternalLocked(rfi As RasterFileInfo, pyramidLevel As Integer, tileIdx As Integer, ByRef values() As Single, hr As H5Assist.VB.H5Reader, ftr As TiffAssist.FloatTiffReader, H5Lock As Object, FTRLock As Object)

        If Not _triedStitchReading Then
            Throw New Exception("Must call Level0StitchTIN before this function")
        End If

        Dim tileBytes As Byte()
        SyncLock FTRLock
            tileBytes = ftr.GetTileRaw(pyramidLevel, tileIdx)
        End SyncLock
        Dim memStream As New IO.MemoryStream(tileBytes)
        Dim sz As Integer = rfi.TileSize(pyramidLevel)
        Dim areaSize As Integer = sz * sz

        If values Is Nothing OrElse values.Length <> areaSize Then
            ReDim values(areaSize - 1)
        End If

        Dim maskBytes(,) As Byte = Nothing
        SyncLock H5Lock
            hr.ReadRows(rfi.Groupname & "/" & Format(pyramidLevel) & "/Mask", tileIdx, 1, maskBytes)
        End SyncLock

        Dim aryMask(maskBytes.GetLength(1) - 1) As Byte
        Utility.Parallel.SmartFor(aryMask.Length, Sub(start, finish)
                                                      Dim isFirstRow As Boolean = (Math.Floor(start / 256) = 255)
                                                      For i = start To finish - 1 'Note that two of each bits will be set with this
                                                          If (maskBytes(0, i) And TileMaskDataBits.HasData) = TileMaskDataBits.HasData Then
                                                              aryMask(i) = TileMaskObstuctionBits.Data
                                                              aryMask(i + 1) = TileMaskObstuctionBits.Data
                                                              If Not isFirstRow Then
                                                                  aryMask(i + 256) = TileMaskObstuctionBits.Data
                                                                  aryMask(i + 257) = TileMaskObstuctionBits.Data
                                                              End If
                                                          End If
                                                      Next
                                                      If (maskBytes(0, finish) And TileMaskDataBits.HasData) = TileMaskDataBits.HasData Then
                                                          aryMask(finish) = TileMaskObstuctionBits.Data
                                                          If Not isFirstRow Then
                                                              aryMask(finish + 256) = TileMaskObstuctionBits.Data
                                                          End If
                                                      End If

                                                  End Sub, 256)

        Dim stitchTin0 As Tin = Level0StitchTIN()

        If stitchTin0 IsNot Nothing Then
            Dim level0Raster = rfi.TileRasters(0)
            Dim tile0Raster As New RasterM
            level0Raster.SetCellTileRasterM(tileIdx, rfi.TileSize(0), tile0Raster)
            Dim triIndexes = _stitchTINSpatialIndex.GetDistinctElements(tile0Raster.ComputeExtent)
            For Each triIndex In triIndexes
                Dim triExt As Extent = stitchTin0.TriangleExtent(triIndex)
                Dim rowColRange As RowColRangeM = tile0Raster.RowColRange(triExt, True)
                For rowIdx = rowColRange.MinRow To rowColRange.MaxRow
                    For colIdx = rowColRange.MinCol To rowColRange.MaxCol
                        Dim arrayIndexInt As Integer = rowIdx * tile0Raster.Cols + colIdx
                        aryMask(arrayIndexInt) = TileMaskObstuctionBits.Stitch
                    Next
                Next
            Next
        End If

        Dim tileArray As Single() = values
        Utility.Parallel.SmartFor(tileArray.Count, Sub(start, finish)
                                                       For i As Integer = start To finish
                                                           If aryMask(i) = 0 Then
                                                               tileArray(i) = NoData
                                                           End If
                                                       Next
                                                   End Sub, 1024)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Reads the tile values, builds a byte mask from the HDF5 Mask row, marks cells under stitch
    ''' triangles, applies modifications to the tile, and sets every cell whose mask stays zero to
    ''' NoData. It throws unless Level0StitchTIN has already run, since the stitch spatial index
    ''' comes from that call.
    ''' </summary>
    Private Sub ReadMaskedTileInternal(rfi As RasterFileInfo, pyramidLevel As Integer, tileIdx As Integer, ByRef values() As Single, hr As H5Assist.VB.H5Reader, ftr As TiffAssist.FloatTiffReader, Optional H5Lock As Object = Nothing, Optional FTRLock As Object = Nothing)

        If Not _triedStitchReading Then
            Throw New Exception("Must call Level0StitchTIN before this function")
        End If

        ' With a lock given, the TIFF read is serialized so several threads can share one reader.
        If FTRLock Is Nothing Then
            ftr.GetTile(pyramidLevel, tileIdx, values)
        Else
            SyncLock FTRLock
                ftr.GetTile(pyramidLevel, tileIdx, values)
            End SyncLock
        End If

        ' The Mask dataset has one row per tile, so reading a single row gives this tile's flags
        ' as a 1 × n array.
        Dim maskBytes(,) As Byte = Nothing
        If H5Lock Is Nothing Then
            hr.ReadRows(rfi.Groupname & "/" & Format(pyramidLevel) & "/Mask", tileIdx, 1, maskBytes)
        Else
            SyncLock H5Lock
                hr.ReadRows(rfi.Groupname & "/" & Format(pyramidLevel) & "/Mask", tileIdx, 1, maskBytes)
            End SyncLock
        End If

        ' aryMask starts all zero; only cells set in the passes below avoid being written as
        ' NoData at the end.
        Dim aryMask(maskBytes.GetLength(1) - 1) As Byte
        Utility.Parallel.SmartFor(aryMask.Length, Sub(start, finish)
                                                      Dim isFirstRow As Boolean = (Math.Floor(start / 256) = 255)
                                                      For i = start To finish - 1 'Note that two of each bits will be set with this
                                                          If (maskBytes(0, i) And TileMaskDataBits.HasData) = TileMaskDataBits.HasData Then
                                                              aryMask(i) = TileMaskObstuctionBits.Data
                                                              aryMask(i + 1) = TileMaskObstuctionBits.Data
                                                              If Not isFirstRow Then
                                                                  aryMask(i + 256) = TileMaskObstuctionBits.Data
                                                                  aryMask(i + 257) = TileMaskObstuctionBits.Data
                                                              End If
                                                          End If
                                                      Next
                                                      If (maskBytes(0, finish) And TileMaskDataBits.HasData) = TileMaskDataBits.HasData Then
                                                          aryMask(finish) = TileMaskObstuctionBits.Data
                                                          If Not isFirstRow Then
                                                              aryMask(finish + 256) = TileMaskObstuctionBits.Data
                                                          End If
                                                      End If

                                                  End Sub, 256)

        Dim stitchTin0 As Tin = Level0StitchTIN()
        ' The tile's RasterM comes from the level 0 tile grid, which matches the tile being read
        ' because ReadMaskedTile accepts only level 0.
        Dim level0Raster = rfi.TileRasters(0)
        Dim tile0Raster As New RasterM
        level0Raster.SetCellTileRasterM(tileIdx, rfi.TileSize(0), tile0Raster)

        If stitchTin0 IsNot Nothing Then
            ' The spatial index returns triangles whose extents touch the tile, and every cell
            ' within each triangle's bounding box is marked Stitch, so the marking covers at least
            ' the whole triangle.
            Dim triIndexes = _stitchTINSpatialIndex.GetDistinctElements(tile0Raster.ComputeExtent)
            For Each triIndex In triIndexes
                Dim triExt As Extent = stitchTin0.TriangleExtent(triIndex)
                Dim rowColRange As RowColRangeM = tile0Raster.RowColRange(triExt, True)
                For rowIdx = rowColRange.MinRow To rowColRange.MaxRow
                    For colIdx = rowColRange.MinCol To rowColRange.MaxCol
                        Dim arrayIndexInt As Integer = rowIdx * tile0Raster.Cols + colIdx
                        aryMask(arrayIndexInt) = TileMaskObstuctionBits.Stitch
                    Next
                Next
            Next
        End If

        ' Modifications are applied to the tile values before masking.
        ObstructRaster(tile0Raster, values)

        Dim tileArray As Single() = values
        Utility.Parallel.SmartFor(tileArray.Count, Sub(start, finish)
                                                       For i As Integer = start To finish
                                                           If aryMask(i) = 0 Then
                                                               tileArray(i) = NoData
                                                           End If
                                                       Next
                                                   End Sub, 1024)
    End Sub

    ''' <summary>
    ''' Returns the minimum, the maximum and the average third Min-Max value over all data tiles the
    ''' raster touches, at the level each file would use for the raster's cell size. With no such
    ''' tile it returns Single.MaxValue, Single.MinValue and 1. For example, two tiles with mins 5
    ''' and 3, maxes 9 and 12 and third values 0.2 and 0.6 give 3, 12 and 0.4.
    ''' </summary>
    Public Function GetMinZMaxZNoDataUsingRaster(raster As RasterM) As Single()
        Dim result(2) As Single
        result(0) = Single.MaxValue
        result(1) = Single.MinValue
        result(2) = 1 'Tally it as 1 so that average works out.

        Dim aMins As New List(Of Single)
        Dim aMaxs As New List(Of Single)
        Dim aNoDatas As New List(Of Single)
        ' Files that do not overlap the raster are skipped.
        For Each rfi As RasterFileInfo In RasterFilesInfo
            If Not raster.Overlaps(rfi.Extent) Then
                Continue For
            End If
            Dim thisRaster As New RasterM
            Dim level = rfi.ComputeLevel(raster.CellSize)
            Dim rbTiles = rfi.RenderBlockTiles(level)
            Dim rc As RowColRangeM = raster.RowColRange(rfi.Extent, True)

            Dim currentTileColumn As TileColumn = Nothing
            Dim currentRenderBlockColumn As RenderBlockColumn = Nothing
            Dim tileColumns As New List(Of TileColumn)

            Dim currentTileRow As TileRow = Nothing
            Dim currentRenderBlockRow As RenderBlockRow = Nothing
            Dim tileRows As New List(Of TileRow)

            'Parse the RasterM cells into a data structure to quickly work through the tiles and rows in order
            For col = rc.MinCol To rc.MaxCol
                ' Same grouping of output columns and rows as in ResampleInternal; only the
                ' TileColumn and TileRow indices feed the statistics below.
                Dim xx As Double = raster.CellCenterX(col)
                Dim tileCol As Integer = rbTiles.Col(xx)
                If tileCol < 0 OrElse tileCol >= rbTiles.Cols Then Continue For
                If currentTileColumn Is Nothing OrElse currentTileColumn.Index <> tileCol Then
                    currentTileColumn = New TileColumn(tileCol)
                    tileColumns.Add(currentTileColumn)
                    rbTiles.SetCellTileRasterM(0, tileCol, rfi.TileSize(level), thisRaster)
                    currentRenderBlockColumn = Nothing
                End If
                Dim rbColumnIndex As Integer
                Dim xFraction As Single
                thisRaster.ColAndFraction(xx, rbColumnIndex, xFraction)

                If currentRenderBlockColumn Is Nothing OrElse
                    currentRenderBlockColumn.index <> rbColumnIndex Then
                    currentRenderBlockColumn = New RenderBlockColumn(rbColumnIndex)
                    currentTileColumn.RenderBlockColumns.Add(currentRenderBlockColumn)
                End If

                currentRenderBlockColumn.RasterColumns.Add(New RasterColumn(col, xFraction))
            Next

            For row = rc.MinRow To rc.MaxRow
                Dim yy As Double = raster.CellCenterY(row)
                Dim tileRowIdx As Integer = rbTiles.Row(yy)
                If tileRowIdx < 0 OrElse tileRowIdx >= rbTiles.Rows Then Continue For
                If currentTileRow Is Nothing OrElse currentTileRow.Index <> tileRowIdx Then
                    currentTileRow = New TileRow(tileRowIdx)
                    tileRows.Add(currentTileRow)
                    rbTiles.SetCellTileRasterM(tileRowIdx, 0, rfi.TileSize(level), thisRaster)
                    currentRenderBlockRow = Nothing
                End If
                Dim rbRowIndex As Integer
                Dim yFraction As Single
                thisRaster.RowAndFraction(yy, rbRowIndex, yFraction)

                If currentRenderBlockRow Is Nothing OrElse
                    currentRenderBlockRow.index <> rbRowIndex Then
                    currentRenderBlockRow = New RenderBlockRow(rbRowIndex)
                    currentTileRow.RenderBlockRows.Add(currentRenderBlockRow)
                End If

                currentRenderBlockRow.RasterRows.Add(New RasterRow(row, yFraction))
            Next

            If _hdf5MinMaxNoDataRowCache Is Nothing Then
                _hdf5MinMaxNoDataRowCache = _hdf5Cache.GetRowCache(Of Single)(SourceFilename)
            End If

            ' Every pair of a visited tile row and a visited tile column is checked, so the result
            ' covers the rectangular block of tiles under the raster.
            For Each rowIdx In tileRows.Select(Function(x) x.Index)
                For Each colIdx In tileColumns.Select(Function(x) x.Index)
                    Dim tileCol As Integer = colIdx
                    Dim tileRowIdx As Integer = rowIdx
                    Dim cellIndex As Integer = rbTiles.CellIndex(tileRowIdx, tileCol)
                    If rfi.TileHasAnyData(level)(cellIndex) Then
                        Dim minMaxNoData As Single() = Nothing
                        ' The Min-Max dataset has one row per tile, and values 0, 1 and 2 of that
                        ' row are collected.
                        minMaxNoData = _hdf5MinMaxNoDataRowCache.EnsureGetRow($"{rfi.Groupname}/{level}/Min-Max", cellIndex)
                        aMins.Add(minMaxNoData(0))
                        aMaxs.Add(minMaxNoData(1))
                        aNoDatas.Add(minMaxNoData(2))
                    End If
                Next
            Next
        Next
        Dim minZ As Single = Single.MaxValue
        Dim maxZ As Single = Single.MinValue
        Dim nDsum As Single = 0
        For i As Integer = 0 To aMins.Count - 1
            If aMins(i) < minZ Then minZ = aMins(i)
            If aMaxs(i) > maxZ Then maxZ = aMaxs(i)
            nDsum += aNoDatas(i)
        Next
        If aMins.Count > 0 Then
            result(0) = minZ
            result(1) = maxZ
            ' A plain average over tiles, not weighted by how much of each tile the raster covers.
            result(2) = nDsum / aNoDatas.Count
        End If

        Return result
    End Function


    ''' <summary>
    ''' Empties the non-concurrent tile cache; Integer.MaxValue is clamped to the cache size.
    ''' </summary>
    Public Sub ClearTileCache()
        ClearLRUTiles(Integer.MaxValue)
    End Sub

    ''' <summary>
    ''' Removes the count entries with the smallest TimeLastUsed.
    ''' </summary>
    Private Sub ClearLRUTiles(count As Integer)
        If count > _tileCache.Count Then
            count = _tileCache.Count
        End If
        For Each kvp In (From kvp1 In _tileCache Order By kvp1.Value.TimeLastUsed Take count).ToList
            _tileCache.Remove(kvp.Key)
        Next
    End Sub
    ''' <summary>
    ''' Same eviction for the concurrent cache. It works on a snapshot array so other threads can
    ''' keep adding meanwhile, and TryRemove skips entries another thread has already removed.
    ''' </summary>
    Private Sub ClearLRUTilesConcurrent(count As Integer, tileCacheCount As Integer)
        If count > tileCacheCount Then
            count = tileCacheCount
        End If
        Dim target As KeyValuePair(Of TileDescriptor, TileData)() = _tileCacheConcurrent.ToArray
        For Each kvp In (From kvp1 In target Order By kvp1.Value.TimeLastUsed Take count).ToList

            Dim lastTileData As TileData = Nothing
            _tileCacheConcurrent.TryRemove(kvp.Key, lastTileData)
        Next
    End Sub


    Private Function ReadRasterMinMaxNoData(hr As H5Assist.VB.H5Reader, rfi As RasterFileInfo, level As Integer) As Single(,)
        Try
            Dim result(0, 0) As Single 'Needs to be a single for H5Assist to write it out correctly.
            hr.ReadDataset(Geospatial.Terrain.Terrain.GetMinMaxName(rfi.Filename, level), result)
            Return result
        Catch ex As Exception
            ErrorMessage = "Error reading terrain information. Try remaking the terrain file."
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new array of elevations with NoData where none is found; an empty input gives an
    ''' empty array without opening any file.
    ''' </summary>
    Public Function ComputePointElevations(points() As PointM, Optional useObstructions As Boolean = True) As Single()
        If points.Length = 0 Then Return New Single() {}
        Dim ps As New PointMs(points)

        Return ComputePointElevations(ps.ComputeExtent, ps, useObstructions)

    End Function

    Public Function ComputePointElevations(points As IPoints, Optional useObstructions As Boolean = True) As Single()
        If points.PointMCount = 0 Then Return New Single() {}

        Return ComputePointElevations(points.ComputeExtent, points, useObstructions)
    End Function

    ''' <summary>
    ''' ext decides, through the overlap tests, which files and tiles are searched.
    ''' </summary>
    Public Function ComputePointElevations(ext As Extent, points As IPoints, Optional useObstructions As Boolean = True) As Single()
        Dim results(points.PointMCount - 1) As Single
        ' Starting from NoData lets the stitch TIN fill points that no tile covered.
        ArraySetAllVB(results, NoData)

        ComputePointElevations(ext, points, results, useObstructions)
        Return results
    End Function

    ''' <summary>
    ''' Writes into zPerPoint only where a value is found, so existing values stay for points
    ''' without data. Points go into a spatial index over ext; each level 0 data tile overlapping
    ''' ext is read only when a point lies inside it, and that point is interpolated there. Stitch
    ''' TIN values then fill points still NoData, and modifications come last when useObstructions
    ''' is set.
    ''' </summary>
    Public Sub ComputePointElevations(ext As Extent, points As IPoints, zPerPoint() As Single, Optional useObstructions As Boolean = True)
        ' Nothing is written when ext misses the terrain's extent.
        If ext.Overlaps(Extent) Then
            Dim spIdx As New SpatialIndex(Of Integer)(ext, 4096)
            For i = 0 To points.PointMCount - 1
                spIdx.Add(points.PointM(i), i)
            Next

            Dim raster As New RasterM()
            Dim tileBlock As New RenderBlock()
            Dim tileValues() As Single = Nothing
            Dim perim() As Single = Nothing
            Dim mask() As Byte = Nothing
            Dim tileSegs As New List(Of SegmentM)


            If _hdf5PerimeterRowCache Is Nothing Then _hdf5PerimeterRowCache = _hdf5Cache.GetRowCache(Of Single)(SourceFilename)
            If _hdf5MaskRowCache Is Nothing Then _hdf5MaskRowCache = _hdf5Cache.GetRowCache(Of Byte)(SourceFilename)


            For Each rfi In RasterFilesInfo
                If Not ext.Overlaps(rfi.Extent) Then Continue For
                ' Level 0 render-block grid, in which each cell is one tile.
                Dim largestRaster = rfi.RenderBlockTiles(0)
                Dim rowColRange As RowColRangeM = largestRaster.RowColRange(ext, True)
                Using fTreader As New TiffBinaryReader.TiffFile(rfi.Filename, Nothing)
                    For row = rowColRange.MinRow To rowColRange.MaxRow
                        For col = rowColRange.MinCol To rowColRange.MaxCol
                            Dim fIndex As Integer = largestRaster.CellIndex(row, col)
                            If rfi.TileHasAnyData(0)(fIndex) Then
                                largestRaster.SetCellTileRasterM(fIndex, rfi.TileSize(0), raster)
                                ' Finds the spatial-index cells covered by this tile, so only
                                ' nearby points are tested.
                                Dim pts As RowColRangeM = spIdx.Raster.RowColRange(raster, True)

                                Dim loaded As Boolean = False
                                For r2 = pts.MinRow To pts.MaxRow
                                    For c2 = pts.MinCol To pts.MaxCol
                                        Dim els As List(Of Integer) = spIdx(r2, c2)
                                        For Each idx In els
                                            Dim pt = points.PointM(idx)
                                            If raster.Contains(pt) Then
                                                ' The tile's values, perimeter and mask are read
                                                ' once, on the first point inside it, and a tile
                                                ' with no point inside is never read.
                                                If Not loaded Then
                                                    tileValues = fTreader.Directories(0).GetTileVB(Of Single)(fIndex)
                                                    perim = _hdf5PerimeterRowCache.EnsureGetRow($"{rfi.Groupname}/{0}/Perimeter", fIndex)
                                                    mask = _hdf5MaskRowCache.EnsureGetRow($"{rfi.Groupname}/{0}/Mask", fIndex)
                                                    tileBlock.SetTile(raster, tileValues, perim, mask, tileSegs)
                                                    loaded = True
                                                End If

                                                ' A point covered by several files ends up with the
                                                ' value of the last file in the array that has data
                                                ' there.
                                                Dim z As Single = ComputePointElevationOnTile(raster, tileBlock, pt)
                                                If z <> NoData Then
                                                    zPerPoint(idx) = z
                                                End If

                                            End If

                                        Next
                                    Next
                                Next
                            End If
                        Next
                    Next
                End Using
            Next

            ' Points still NoData get a value from the stitch TIN.
            Dim l0stiches As Tin = Level0StitchTIN()
            If l0stiches IsNot Nothing Then
                l0stiches.ComputePointElevationsIfNoData(points, zPerPoint)
            End If

            If useObstructions Then
                _modificationGroup.ObstructPoints(points, zPerPoint, spIdx)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Finds the render block and fractions for the point and interpolates; NoData when the block
    ''' has no data.
    ''' </summary>
    Private Function ComputePointElevationOnTile(tile As RasterM, tileBlock As RenderBlock, point As PointM) As Single
        Dim col, row As Integer
        Dim xFraction, yFraction As Single
        tile.ColAndFraction(point.X, col, xFraction)
        tile.RowAndFraction(point.Y, row, yFraction)
        If tileBlock.SetRowCol(row, col) Then
            Return tileBlock.Interpolate(xFraction, yFraction)
        Else
            Return NoData
        End If
    End Function

    ''' <summary>
    ''' Wraps a single segment as a two-point polyline.
    ''' </summary>
    Public Function ComputeProfile(seg As SegmentM, Optional filterTol As Single = Single.NaN, Optional doObstructions As Boolean = True) As Profile
        Dim pms As New PointMs()
        pms.Add(seg)
        Return ComputeProfile(pms, filterTol, doObstructions)
    End Function

    Public Function ComputeProfile(polylinePoints As PointMs, Optional filterTol As Single = Single.NaN, Optional doObstructions As Boolean = True) As Profile
        Return ComputeProfile(New Polyline(polylinePoints), filterTol, doObstructions)
    End Function

    ''' <summary>
    ''' Runs the list version with one polyline and no progress reporting.
    ''' </summary>
    Public Function ComputeProfile(polyline As Polyline, Optional filterTol As Single = Single.NaN, Optional doObstructions As Boolean = True) As Profile
        Return ComputeProfiles(New List(Of Polyline) From {polyline}, filterTol, Nothing, doObstructions)(0)
    End Function

    Public Function CutMeshProfiles(mesh As MeshFV2D) As List(Of Point2D)()

        Dim spIdx = mesh.ComputeFaceSpatialIndex
        Dim meshExt = spIdx.Raster

        Dim results(mesh.FaceCount - 1) As List(Of Point2D)

        Using hr As New H5Assist.VB.H5Reader(SourceFilename)

            For Each rfi In RasterFilesInfo
                Dim largestRaster = rfi.RenderBlockTiles(0)
                If largestRaster.Overlaps(meshExt) Then
                    Dim comp As New RasterizeSegment(largestRaster)
                    Dim rowColRange As RowColRangeM = largestRaster.RowColRange(meshExt, True)
                    Using fTreader As New TiffAssist.FloatTiffReader(rfi.Filename)
                        For row = rowColRange.MinRow To rowColRange.MaxRow
                            For col = rowColRange.MinCol To rowColRange.MaxCol
                                Dim fIndex As Integer = largestRaster.CellIndex(row, col)
                                If rfi.TileHasAnyData(0)(fIndex) Then
                                    Dim r As RasterM = largestRaster.GetCellRasterM(fIndex, rfi.TileSize(0))
                                    Dim meshFaces = spIdx.GetElements(r, True)
                                    For Each mFace In meshFaces
                                        Dim nSegs As Integer = 0
                                        For Each seg In mesh.FaceSegments(mFace)
                                            If seg.MBROverlaps(r) Then
                                                nSegs += 1
                                            End If
                                        Next

                                    Next
                                End If
                            Next
                        Next


                    End Using

                End If
            Next


        End Using
        Throw New NotImplementedException()

    End Function

    ''' <summary>
    ''' Builds one profile per polyline. For each raster file in order it intersects the polylines
    ''' with level 0 data tiles and adds interpolated station and elevation pairs; then the stitch
    ''' TIN adds its pairs, profiles are sorted by station, modifications are applied, and a
    ''' positive filterTol thins each profile. When any source file is missing, every profile comes
    ''' back empty.
    ''' </summary>
    Public Function ComputeProfiles(polylines As List(Of Polyline), Optional filterTol As Single = Single.NaN, Optional reporter As ProgressReporter = Nothing, Optional doObstructions As Boolean = True) As Profile()
        If reporter Is Nothing Then reporter = ProgressReporter.None

        ' The raster stage reports through a modifier with offset 0 and factor 0.6, the first part
        ' of the caller's progress.
        Dim reportProgress As ProgressReporter = reporter.WithProgressModifier(0, 0.6F)

        Dim profiles(polylines.Count - 1) As Profile

        For i = 0 To polylines.Count - 1
            profiles(i) = New Profile(DataUnits, DataUnits)
        Next

        If Not AllSourceFilesExist() Then
            Return profiles
        End If

        Using hr As New H5Assist.VB.H5Reader(SourceFilename)
            Dim totalRasterCount As Integer = RasterFileCount
            Dim rastersComplete As Integer = 1

            If RasterFilesInfo.Count > 0 Then
                For Each rfi In RasterFilesInfo
                    ' Each file gets an equal slice of that stage; for example, with 4 files the
                    ' third starts at 50 with factor 0.25.
                    Dim interReporter = reportProgress.WithProgressModifier(CInt(100 * (rastersComplete - 1) / totalRasterCount), 1 / totalRasterCount)
                    ComputeProfilesOnRaster(hr, rfi, polylines, profiles, filterTol, interReporter)

                    rastersComplete += 1
                Next
            End If
        End Using

        ' The stitch stage reports through a modifier with offset 60 and factor 0.2.
        reportProgress = reporter.WithProgressModifier(60, 0.2F)
        reportProgress.ReportProgress(0)

        Dim stitchTin0 As Tin = Level0StitchTIN()
        If stitchTin0 IsNot Nothing Then
            stitchTin0.ComputeProfiles(polylines, profiles, 0)
        End If

        reportProgress.ReportProgress(100)

        ' Profiles are sorted by station both before and after modifications are applied.
        For i = 0 To profiles.Count - 1
            profiles(i).SortByStation()
        Next

        If doObstructions Then
            ObstructProfiles(polylines, profiles, filterTol)
        End If

        Utilities.Math.ProgressMod(profiles.Count)

        For i = 0 To profiles.Count - 1
            profiles(i).SortByStation()
        Next

        ' Filtering is skipped for a NaN or non-positive tolerance.
        If Not Single.IsNaN(filterTol) AndAlso filterTol > 0 Then
            Dim filterIndexList As New List(Of Integer)
            For i = 0 To profiles.Count - 1
                profiles(i) = profiles(i).Filter(filterTol, filterIndexList)
            Next
        End If
        reporter.ReportProgress(100)

        Return profiles
    End Function

    ''' <summary>
    ''' For every terrain group, writes a "Mask Summary" dataset with one byte per level 0 tile: 0
    ''' when its mask row is all zero, 1 when every byte is 1, and &amp;HFF when mixed. It then
    ''' rechunks the Mask and Perimeter datasets to rowChunk rows; an existing summary is replaced.
    ''' </summary>
    Public Shared Sub OptimizeTerrainForPropertyTables(terrFn As String, Optional rowChunk As Integer = 1000, Optional prog As ProgressReporter = Nothing)
        If Not IO.File.Exists(terrFn) Then Throw New ArgumentException()
        If prog Is Nothing Then prog = ProgressReporter.None
        Using rw As New H5Assist.VB.H5Writer(terrFn)

            'Terrain
            Dim terrGrpName As String = RootTerrainGroup

            For Each terrainKey In rw.GetGroupNames(terrGrpName)
                Dim baseKey = $"{terrGrpName}/{terrainKey}/0"

                Dim maskPath As String = $"{baseKey}/Mask"
                Dim perimPath As String = $"{baseKey}/Perimeter"
                Dim summaryPath As String = maskPath & " Summary"
                ' The Mask dataset has one row per tile, so its row count is the tile count.
                Dim rowCount As Integer = rw.GetDatasetDimensions(maskPath)(0)
                ' 65,536 bytes, one per cell of a 256 × 256 tile.
                Dim buf(65535) As Byte
                Dim summaryBuffer(rowCount - 1) As Byte

                prog.ReportMessage("Creating Summary Dataset...")
                For i = 0 To rowCount - 1
                    rw.ReadRowVB(maskPath, i, buf)
                    Dim isNone As Boolean = True
                    Dim isAll As Boolean = True
                    For rci = 0 To buf.Count - 1
                        Dim bv As Byte = buf(rci)
                        ' Trace: 0, 0, 0 keeps isNone and clears isAll, giving 0; 1, 1, 1 clears
                        ' isNone and keeps isAll, giving 1; 0 then 1, or 1 then 0, ends as mixed
                        ' and stops the scan early.
                        If bv = 0 AndAlso isNone Then
                            ' NoData
                            isAll = False
                        Else
                            ' Any Combination of bits 1 (Perimeter) and 2 (Obstruction)
                            ' If different, then any file with that setting will require reading the Perimeter raster and the Mask raster
                            isNone = False
                            If bv = 1 AndAlso isAll Then
                                'Stay in possibilityAll
                            Else
                                isAll = False
                                Exit For
                            End If
                        End If
                    Next

                    If isNone Then
                        summaryBuffer(i) = 0 'NoneSet
                    ElseIf isAll Then
                        summaryBuffer(i) = 1 'AllSet
                    Else
                        summaryBuffer(i) = &HFF 'Mixed
                    End If
                    prog.ReportProgress(CInt(100 * (i + 1) / rowCount))
                Next
                prog.ReportProgress(100)

                If rw.ExistsAsDataset(summaryPath) Then
                    rw.Delete(summaryPath)
                End If
                rw.WriteArray(summaryPath, summaryBuffer)
                prog.ReportProgress(0)
                prog.ReportMessage("Recompressing datasets for optimal reading")
                rw.Rechunk2D(Of Byte)(maskPath, rowChunk)
                rw.Rechunk2D(Of Single)(perimPath, rowChunk)
            Next

        End Using
    End Sub

    ''' <summary>
    ''' Adds profile points from one raster file. Each polyline segment is rasterized onto the level
    ''' 0 tile grid to list the data tiles it crosses, together with the segment's starting station;
    ''' the mask and perimeter rows of those tiles are read in batches, and then tiles are processed
    ''' in parallel, each thread gathering its own profiles, which are merged at the end.
    ''' </summary>
    Private Sub ComputeProfilesOnRaster(hr As H5Assist.VB.H5Reader, rfi As RasterFileInfo, polylines As List(Of Polyline), profileData() As Profile, filterTol As Single, Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = ProgressReporter.None

        Dim largestRaster = rfi.RenderBlockTiles(0)

        'Find the list of segments we are interested in.
        Dim polylinesOnTile As New Dictionary(Of Integer, List(Of PolylineSegmentStartStation))

        Dim rasteredSegment As New RasterizeSegment(largestRaster)

        For i = 0 To polylines.Count - 1
            Dim station As Double = 0
            Dim currentPolyline As Polyline = polylines(i)
            For j As Integer = 0 To currentPolyline.SegmentCount - 1
                Dim clippedSegment As SegmentM = currentPolyline.Segment(j)
                ' Segments are clipped to the file's grid so cells are computed only inside it;
                ' the station still advances by the unclipped length, so stations are measured
                ' along the whole polyline.
                If clippedSegment.ClipToExtent(largestRaster) Then
                    rasteredSegment.ComputeCells(clippedSegment, Sub(n As Integer)
                                                                     ' Cell indices off the grid and tiles without data
                                                                     ' are dropped.
                                                                     If n < 0 OrElse n > largestRaster.CellMaxIndex Then Return
                                                                     If Not rfi.TileHasAnyData(0)(n) Then Return
                                                                     If Not polylinesOnTile.ContainsKey(n) Then polylinesOnTile(n) = New List(Of PolylineSegmentStartStation)
                                                                     polylinesOnTile(n).Add(New PolylineSegmentStartStation(i, j, station))

                                                                 End Sub)
                End If
                ' For example, segments of length 10 and 15 start at stations 0 and 10.
                station += currentPolyline.Segment(j).Length
            Next
        Next

        ' When no data tile is touched, no HDF5 or TIFF reads happen for this file.
        If polylinesOnTile.Count = 0 Then
            Return
        End If

        Dim hdf5Lock As New Object()

        'We now need to order the dataset rows that oiur polyline points fall on so that we are reading the hdf5 file
        'in a nice, clean manner from top to bottom.

        Dim orderedTiles As List(Of Integer) = polylinesOnTile.Select(Function(kvp) kvp.Key).ToList

        ' Sorting the tile indices makes the HDF5 row reads run from top to bottom.
        orderedTiles.Sort()

        'Break up our tiles into sequential batches of 1000 tiles that are very likely to be contiguous in the HDF5 file
        Dim batchCount As Integer = Math.Ceiling(orderedTiles.Count / 1000)
        Dim hdf5Batches(batchCount - 1)() As Byte
        Dim hdf5Perim(batchCount - 1)() As Single

        If _hdf5PerimeterRowCache Is Nothing Then
            _hdf5PerimeterRowCache = _hdf5Cache.GetRowCache(Of Single)(SourceFilename)
        End If

        If _hdf5MaskRowCache Is Nothing Then
            _hdf5MaskRowCache = _hdf5Cache.GetRowCache(Of Byte)(SourceFilename)
        End If

        For i = 0 To batchCount - 1
            Dim batchIndex As Integer = i * 1000
            Dim count As Integer = Math.Min(orderedTiles.Count - batchIndex, 1000)

            Dim orderedTilesForGroup As List(Of Integer) = orderedTiles.GetRange(batchIndex, count) 'This should be a little faster than using linq because it streams through the elements in order
            Dim maskData As New List(Of Byte)
            Dim perimData As New List(Of Single)
            For j = 0 To orderedTilesForGroup.Count - 1
                ' Each batch concatenates the mask rows (65,536 bytes each) and perimeter rows of
                ' its tiles in sorted order, so a tile's data sits at its position within the
                ' batch.
                Dim maskRow As Byte() = _hdf5MaskRowCache.EnsureGetRow($"{rfi.Groupname}/0/Mask", orderedTilesForGroup(j))

                maskData.AddRange(maskRow)
                Dim perimRow As Single() = _hdf5PerimeterRowCache.EnsureGetRow($"{rfi.Groupname}/0/Perimeter", orderedTilesForGroup(j))
                perimData.AddRange(perimRow)
            Next
            hdf5Batches(i) = maskData.ToArray
            hdf5Perim(i) = perimData.ToArray
        Next

        'Create an ordered dictionary
        Dim tileIndexes As New Dictionary(Of Integer, Integer)
        ' Maps each tile index to its position in the sorted list, which gives its batch and
        ' offset.
        For i = 0 To orderedTiles.Count - 1
            tileIndexes(orderedTiles(i)) = i
        Next

        Using ftr As New TiffBinaryReader.TiffFile(rfi.Filename, Nothing)

            ' Modifications are loaded before the parallel loop.
            ForceLoadObstructions()

            ' Per-thread profile dictionaries keyed by polyline index, so threads never share a
            ' Profile while adding points.
            Dim profileDic As New Threading.ThreadLocal(Of Dictionary(Of Integer, Profile))(Function() New Dictionary(Of Integer, Profile), True)

            ' Per-thread buffers sized for a 256 × 256 tile: 65,536 mask bytes and 513 perimeter
            ' values, since New Single(512) has 513 elements.
            Dim mask As New Threading.ThreadLocal(Of Byte())(Function() New Byte(65535) {}, True)
            Dim perimeter As New Threading.ThreadLocal(Of Single())(Function() New Single(512) {}, True)
            Dim values As New Threading.ThreadLocal(Of Single())(Function() New Single(65535) {}, True)

            Parallel.ForEach(polylinesOnTile,
              Sub(t2p)
                  Dim tileIndex As Integer = t2p.Key
                  If Not rfi.TileHasAnyData(0)(tileIndex) Then Return
                  Dim pd = profileDic.Value
                  Dim polyplinesToCalc As List(Of PolylineSegmentStartStation) = t2p.Value

                  Dim raster As New RasterM()
                  ' Each task positions its own RasterM and RasterizeSegment on the tile.
                  largestRaster.SetCellTileRasterM(tileIndex, rfi.TileSize(0), raster)
                  Dim prs As New RasterizeSegment(raster)

                  Dim perimTileData = perimeter.Value
                  Dim tileValues = values.Value
                  Dim maskData = mask.Value
                  tileValues = ftr.Directories(0).GetTileVB(Of Single)(tileIndex)

                  ' For example, sorted position 2,100 is batch 2, offset 100, so its mask starts
                  ' at byte 100 × 65,536 and its perimeter at byte 100 × 513 × 4 of that batch.
                  Dim tileIdx As Integer = tileIndexes(tileIndex)
                  Dim batchIdx As Integer = tileIdx \ 1000
                  Dim singleBatch As Byte() = hdf5Batches(batchIdx)
                  Dim singlePerimBatch As Single() = hdf5Perim(batchIdx)
                  tileIdx = tileIdx Mod 1000
                  Buffer.BlockCopy(singleBatch, tileIdx * maskData.Length, maskData, 0, maskData.Length)
                  Buffer.BlockCopy(singlePerimBatch, tileIdx * perimTileData.Length * 4, perimTileData, 0, perimTileData.Length * 4)

                  Dim tileBlock As New RenderBlock()
                  tileBlock.SetTile(raster, tileValues, perimTileData, maskData, Nothing)

                  For Each pt2s In polyplinesToCalc
                      Dim polylineIndex As Integer = pt2s.PolylineIndex
                      Dim segmentIndex As Integer = pt2s.SegmentIndex

                      Dim prof As Profile = Nothing
                      If Not pd.TryGetValue(polylineIndex, prof) Then
                          prof = New Profile
                          pd(polylineIndex) = prof
                      End If

                      Dim segment As SegmentM = polylines(polylineIndex).Segment(segmentIndex)
                      Dim startingStation As Double = pt2s.SegmentStartingStation

                      ' Station and elevation pairs for this segment on this tile; when filterTol
                      ' is positive, only the points kept by FilterKeepList are added.
                      Dim ps As Profile = ComputeProfilesOnTile(raster, prs, tileBlock, segment, startingStation)

                      If Single.IsNaN(filterTol) Or filterTol <= 0 Then
                          prof.AddRange(ps)
                      Else
                          Dim keepList As List(Of Integer) = ps.FilterKeepList(filterTol)
                          For Each keepIndex In keepList
                              prof.Add(ps(keepIndex))
                          Next
                      End If

                  Next

              End Sub)

            ' Per-thread results are appended to the caller's profiles, and ComputeProfiles sorts
            ' them afterwards.
            For Each threadProfileDic In profileDic.Values
                For Each kvp In threadProfileDic
                    profileData(kvp.Key).AddRange(kvp.Value)
                Next
            Next

        End Using

    End Sub

    Private Sub ComputeProfilesOnTile(tile As RasterM, tileRS As RasterizeSegment, tileBlock As RenderBlock, segment As SegmentM, startingStation As Double, tileProfile As Profile)
        'Instead of the Start and EndStation, just use a single startingStation.  We can just add the length of the segment to get the ending station.  This means we don't keep looping every time we find another profile segment that needs to be calculated on the tile.

        tileProfile.Clear()

        Dim segLength As Double = segment.Length

        If tile.Contains(segment.A) Then
            Dim zAtA As Single = ComputePointElevationOnTile(tile, tileBlock, segment.A)
            If zAtA <> NoData Then
                tileProfile.Add(startingStation, zAtA)
            End If
        End If

        If tile.Contains(segment.B) Then
            Dim zAtB As Single = ComputePointElevationOnTile(tile, tileBlock, segment.B)
            If zAtB <> NoData Then
                tileProfile.Add(startingStation + segLength, zAtB)
            End If
        End If

        Dim actPerCell = Sub(rbRow As Integer, rbCol As Integer)
                             If Not tileBlock.SetRowCol(rbRow, rbCol) Then
                                 Return
                             End If
                             Dim ps As PointM = tileBlock.PointA(rbRow, rbCol)
                             Dim pn As PointM = tileBlock.PointB(rbRow, rbCol)
                             Dim pe As PointM = tileBlock.PointC(rbRow, rbCol)
                             Dim pw As PointM = tileBlock.PointD(rbRow, rbCol)
                             Dim pc As PointM = tileBlock.PointE(rbRow, rbCol)

                             Dim seg As New SegmentM
                             For i = 0 To 7
                                 Select Case i
                                     Case 0
                                         seg.Assign(pc, ps)
                                     Case 1 : seg.B = pn
                                     Case 2 : seg.B = pe
                                     Case 3 : seg.B = pw
                                     Case 4 : seg.Assign(ps, pn)
                                     Case 5 : seg.Assign(pn, pe)
                                     Case 6 : seg.Assign(pe, pw)
                                     Case 7 : seg.Assign(pw, ps)
                                 End Select

                                 Dim xInt As Double, yInt As Double, fracA As Double, fracB As Double
                                 If segment.Intersects(seg, xInt, yInt, fracA, fracB, 0.000001) Then
                                     Dim zVal As Single = seg.ZAtFraction(fracB)
                                     tileProfile.Add(CSng(startingStation + segLength * fracA), zVal)
                                 End If

                             Next
                         End Sub

        tileRS.ComputeCells(segment, actPerCell, 0)
        tileProfile.SortByStation()

    End Sub


    ''' <summary>
    ''' Builds the profile of one segment over one tile. End points inside the tile (within 1e-7)
    ''' are interpolated directly. For each render block the segment crosses, it is intersected with
    ''' eight lines: four from centre point E to points A to D, and the edges A-B, B-C, C-D and D-A.
    ''' Each hit gives station startingStation + length × fracA and the elevation of the block line
    ''' at fracB; for example, start 100, length 20 and fracA 0.25 give station 105.
    ''' </summary>
    Private Function ComputeProfilesOnTile(tile As RasterM, tileRS As RasterizeSegment, tileBlock As RenderBlock, segment As SegmentM, startingStation As Double) As Profile
        'Instead of the Start and EndStation, just use a single startingStation.  We can just add the length of the segment to get the ending station.  This means we don't keep looping every time we find another profile segment that needs to be calculated on the tile.

        Dim tileProfile As New Profile()

        Dim segLength As Double = segment.Length
        Dim tExt As Extent = tile.ComputeExtent()
        If tExt.RoughlyContains(segment.A, 0.0000001) Then
            Dim zAtA As Single = ComputePointElevationOnTile(tile, tileBlock, segment.A)
            If zAtA <> NoData Then
                tileProfile.Add(startingStation, zAtA)
            End If
        End If

        If tExt.RoughlyContains(segment.B, 0.0000001) Then
            Dim zAtB As Single = ComputePointElevationOnTile(tile, tileBlock, segment.B)
            If zAtB <> NoData Then
                tileProfile.Add(startingStation + segLength, zAtB)
            End If
        End If

        Dim actPerCell = Sub(rbRow As Integer, rbCol As Integer)
                             If Not tileBlock.SetRowCol(rbRow, rbCol) Then
                                 Return
                             End If
                             Dim ps As PointM = tileBlock.PointA(rbRow, rbCol)
                             Dim pn As PointM = tileBlock.PointB(rbRow, rbCol)
                             Dim pe As PointM = tileBlock.PointC(rbRow, rbCol)
                             Dim pw As PointM = tileBlock.PointD(rbRow, rbCol)
                             Dim pc As PointM = tileBlock.PointE(rbRow, rbCol)

                             Dim seg As New SegmentM
                             For i = 0 To 7
                                 Select Case i
                                     Case 0
                                         seg.Assign(pc, ps)
                                     ' Cases 1 to 3 change only the end point, so the centre point
                                     ' stays the start.
                                     Case 1 : seg.B = pn
                                     Case 2 : seg.B = pe
                                     Case 3 : seg.B = pw
                                     Case 4 : seg.Assign(ps, pn)
                                     Case 5 : seg.Assign(pn, pe)
                                     Case 6 : seg.Assign(pe, pw)
                                     Case 7 : seg.Assign(pw, ps)
                                 End Select

                                 Dim xInt As Double, yInt As Double, fracA As Double, fracB As Double
                                 If segment.Intersects(seg, xInt, yInt, fracA, fracB, 0.000001) Then
                                     Dim zVal As Single = seg.ZAtFraction(fracB)
                                     tileProfile.Add(CSng(startingStation + segLength * fracA), zVal)
                                 End If

                             Next

                         End Sub

        ' Visits each render block the segment passes, with the same small tolerance.
        tileRS.ComputeCells(segment, actPerCell, 0.0000001)
        tileProfile.SortByStation()

        Return tileProfile

    End Function

    ''' <summary>
    ''' Builds an elevation-volume table for a polygon. The terrain is resampled onto a raster over
    ''' the polygon's bounds, cells inside the polygon are kept, and cell area is accumulated per
    ''' elevation in a histogram; the cumulative area is scaled to the polygon area and integrated
    ''' over elevation. Points are (volume / volumeFactor, elevation), starting at (0, minimum
    ''' elevation). Returns Nothing for an invalid polygon, and an empty collection when the
    ''' resample fails or no inside cell has data.
    ''' </summary>
    Public Function ComputeElevationVolumeTable(polygon As Polygon, Optional VolumeElevationFilterTol As Double = 1 / 100, Optional volumeFactor As Double = 1, Optional verticalHistogramCount As Integer = 65536) As Point2DCollection
        If Not Polygon.IsValidPolygon(polygon) Then Return Nothing

        Dim area As Double = polygon.Area

        Dim areaFeatures As Double
        ' The size thresholds use square feet, so SI areas in square metres are divided by 0.3048
        ' twice.
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            areaFeatures = area / 0.3048 / 0.3048
        Else
            areaFeatures = area
        End If

        ' The raster grows with area: more than 1e8 square feet uses 5,000,000 cells and more than
        ' 5e8 uses 10,000,000; for example, 2e8 square feet gives 5,000,000.
        Dim firstLevelPixels = 1000000
        'Use a first level raster of a certain resolution and then rasterize the polygon to it.
        'Then stream through the values it collects
        If areaFeatures > 100000000 Then
            firstLevelPixels = 5000000
        End If
        If areaFeatures > 500000000 Then
            firstLevelPixels = 10000000
        End If

        Dim rasterValues(firstLevelPixels - 1) As Boolean
        Dim elevations(firstLevelPixels - 1) As Single

        Dim polyArea As Double

        polyArea = Math.Abs(polygon.Area)

        Dim r As RasterM = RasterM.ComputeRasterM(firstLevelPixels, polygon.MaxX, polygon.MinX, polygon.MaxY, polygon.MinY)

        ' Uses the layer's own Resample, so stitches and modifications are included.
        If Not Resample(r, elevations) Then Return New Point2DCollection
        ' Marks the cells inside the polygon; both arrays are indexed like the raster.
        polygon.Rasterize(r, rasterValues)

        Dim maxValue As Single = Single.MinValue, minValue As Single = Single.MaxValue
        Dim nLiveCells As Long = 0, nDataCells As Long = 0

        For i = 0 To r.Cols * r.Rows - 1
            If rasterValues(i) Then
                nLiveCells += 1
                Dim z As Single = elevations(i)
                If z <> NoData Then
                    nDataCells += 1
                    If z > maxValue Then maxValue = z
                    If z < minValue Then minValue = z
                End If
            End If
        Next

        If nDataCells = 0 Then Return New Point2DCollection

        Dim planArea As Double = area

        ' When some inside cells lack data, the plan area is the total area of the data cells
        ' instead of the polygon area; for example, 900 data cells of area 4 give 3,600.
        If nLiveCells <> nDataCells Then
            planArea = nDataCells * r.CellArea
        End If

        Dim volumeTable As New Point2DCollection()
        volumeTable.Add(0, minValue)

        If maxValue > minValue Then
            Dim histo As New Histogram(minValue, maxValue, verticalHistogramCount)

            Dim cellArea As Double = r.CellArea

            Dim cellHistoValue As Single = Single.MinValue
            Dim cellHistoCount As Integer = 0

            For i = 0 To r.Cols * r.Rows - 1
                Dim cellElev As Single = elevations(i)
                If rasterValues(i) AndAlso cellElev <> NoData Then
                    ' Consecutive cells of equal elevation are added as one run; the first call
                    ' adds zero area at Single.MinValue because the count is still 0.
                    If cellElev = cellHistoValue Then
                        cellHistoCount += 1
                    Else
                        histo.AddArea(cellHistoValue, cellArea * cellHistoCount)
                        cellHistoValue = cellElev
                        cellHistoCount = 1
                    End If
                End If
            Next
            histo.AddArea(cellHistoValue, cellArea * cellHistoCount)

            Dim hp As New Point2DCollection()
            ' In the cumulative values, X is the area up to each elevation Y.
            histo.ComputeCumulativeValues(hp)


            ' Scales every cumulative area so the last equals the polygon's area; for example,
            ' cells summing to 980 in a polygon of area 1,000 give a factor of about 1.0204.
            Dim sf As Single = polyArea / hp.Last.X
            hp.RatioX(sf)

            Dim cumVol As Single = 0
            For i = 1 To hp.Count - 1
                ' Trapezoid step: the mean of two consecutive areas times the rise in elevation;
                ' for example, areas 100 and 300 over a rise of 1 add 200.
                Dim deltaV As Single = 0.5 * (hp(i - 1).X + hp(i).X)
                Dim deltaA As Single = hp(i).Y - hp(i - 1).Y
                cumVol += deltaA * deltaV
                volumeTable.Add(cumVol / volumeFactor, hp(i).Y)
            Next

            ' Points within the tolerance are thinned out.
            volumeTable = volumeTable.Filter(VolumeElevationFilterTol, Nothing)

        End If

        Dim lastPt As Point2D = volumeTable.Last
        Dim lastSta As Single = lastPt.X
        Dim lastElev As Single = lastPt.Y

        ' The last row adds one unit of depth over the full plan area; for example, volume 5,000
        ' at elevation 12 with plan area 3,600 adds (8,600, 13) when volumeFactor is 1.
        volumeTable.Add(lastSta + planArea / volumeFactor, lastElev + 1)

        Return volumeTable

    End Function

    ''' <summary>
    ''' Reads the stitch segments from the source on first call. On failure the error is shown on
    ''' the node, Nothing is returned, and the read is tried again next time.
    ''' </summary>
    Friend Function Level0Stitches() As List(Of SegmentM)
        If _level0Stitches Is Nothing Then
            Try
                _level0Stitches = ReadLevel0Stitches(SourceFilename)
            Catch ex As Exception
                ErrorMessage = ex.Message
                DrawNode()
            End Try
        End If

        Return _level0Stitches
    End Function

    ''' <summary>
    ''' Reads the stitch dataset, seven doubles per row: X, Y and Z of both end points and a shared
    ''' M; a missing dataset gives an empty list. Rows are read in chunks of 25,000; for example,
    ''' 60,000 rows are read as two full chunks and a final 10,000 from row 50,000.
    ''' </summary>
    Public Shared Function ReadLevel0Stitches(terrainFilename As String) As List(Of SegmentM)

        Dim result As New List(Of SegmentM)

        Using hs As New H5Assist.VB.H5Reader(terrainFilename)

            If Not hs.ExistsAsDataset(Geospatial.Terrain.Terrain.GetStitchesName) Then
                Return result
            End If

            Dim stitchSet(,) As Double = New Double(0, 0) {}

            Dim dsName As String = Geospatial.Terrain.Terrain.GetStitchesName
            Dim dims = hs.GetDatasetDimensions(dsName)

            Dim fullChunkCount As Integer = Math.Floor(dims(0) / 25000)

            For i = 0 To fullChunkCount - 1
                Dim startRow As Integer = i * 25000
                hs.ReadRows(dsName, startRow, 25000, stitchSet)
                For k = 0 To stitchSet.GetLength(0) - 1
                    Dim aXA As Double = stitchSet(k, 0)
                    Dim aYA As Double = stitchSet(k, 1)
                    Dim aZA As Double = stitchSet(k, 2)
                    Dim aXB As Double = stitchSet(k, 3)
                    Dim aYB As Double = stitchSet(k, 4)
                    Dim aZB As Double = stitchSet(k, 5)
                    Dim aM As Double = stitchSet(k, 6)

                    ' Both points of the segment get the row's M value.
                    Dim stitch As New SegmentM(New PointM(aXA, aYA, aZA, aM), New PointM(aXB, aYB, aZB, aM))

                    result.Add(stitch)
                Next
            Next
            ' The remaining rows after the full chunks are read in one last call when there are
            ' any.
            Dim startRow2 As Integer = fullChunkCount * 25000
            Dim ct2 As Integer = dims(0) - startRow2

            If ct2 <> 0 Then
                hs.ReadRows(dsName, fullChunkCount * 25000, ct2, stitchSet)
                For k = 0 To stitchSet.GetLength(0) - 1
                    Dim aXA As Double = stitchSet(k, 0)
                    Dim aYA As Double = stitchSet(k, 1)
                    Dim aZA As Double = stitchSet(k, 2)
                    Dim aXB As Double = stitchSet(k, 3)
                    Dim aYB As Double = stitchSet(k, 4)
                    Dim aZB As Double = stitchSet(k, 5)
                    Dim aM As Double = stitchSet(k, 6)

                    Dim stitch As New SegmentM(New PointM(aXA, aYA, aZA, aM), New PointM(aXB, aYB, aZB, aM))

                    result.Add(stitch)
                Next
            End If

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Reads the level-0 stitch TIN once and indexes each triangle's extent spatially;
    ''' ReadMaskedTileInternal needs that index. _triedStitchReading is set before reading, so a
    ''' failure or a missing TIN is not retried. Returns Nothing when the file has no stitch TIN.
    ''' </summary>
    Public Function Level0StitchTIN() As Tin
        If _level0StitchTIN Is Nothing AndAlso Not _triedStitchReading Then
            Try
                _triedStitchReading = True
                _level0StitchTIN = ReadLevel0StitchTIN(SourceFilename)
                If _level0StitchTIN Is Nothing Then
                    Return Nothing
                End If

                Dim stitchTinExtent As Extent
                If _level0StitchTIN.TriangleCount > 0 Then
                    stitchTinExtent = _level0StitchTIN.ComputeExtent
                Else
                    ' An empty TIN still gets an index, over a fixed extent, since it has none to
                    ' compute.
                    stitchTinExtent = New Extent(1, 0, 1, 0)
                End If

                _stitchTINSpatialIndex = New DistinctSpatialIndex(stitchTinExtent, _level0StitchTIN.TriangleCount, 4096)
                For i = 0 To _level0StitchTIN.TriangleCount - 1
                    _stitchTINSpatialIndex.Add(_level0StitchTIN.TriangleExtent(i), i)
                Next

            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End If

        Return _level0StitchTIN
    End Function

    ''' <summary>
    ''' Reads vertices (X, Y, Z, M per row) and triangles (three vertex indices per row) from the
    ''' stitch TIN's "Points" and "Triangles" datasets; returns Nothing when the Points dataset is
    ''' absent.
    ''' </summary>
    Public Shared Function ReadLevel0StitchTIN(terrainFilename As String) As Tin

        Using hs As New H5Assist.VB.H5Reader(terrainFilename)

            If hs.ExistsAsDataset(Geospatial.Terrain.Terrain.GetStitchTinName & " Points") Then
                Dim vertices As New PointMs
                Dim vert As PointM

                Using hbr As New HDFBufferedReader(Of Double)(hs, Geospatial.Terrain.Terrain.GetStitchTinName & " Points")
                    For i = 0 To hbr.Rows - 1
                        hbr.ReadRow(vert.X, vert.Y, vert.Z, vert.M)
                        vertices.Add(vert)
                    Next
                End Using

                Dim tris() As TinHelpers.TriangleStruct

                Using hbr As New HDFBufferedReader(Of Integer)(hs, Geospatial.Terrain.Terrain.GetStitchTinName & " Triangles")
                    ReDim tris(hbr.Rows - 1)

                    For i = 0 To hbr.Rows - 1
                        hbr.ReadRow(tris(i).p0, tris(i).p1, tris(i).p2)
                    Next
                End Using

                Return New Tin(vertices, tris)
            End If
        End Using

        Return Nothing
    End Function

    Private Sub ClipTerrainToExtent(clipArea As Extent,
                 prog As ProgressReporter,
                 checkIfCancelled As Func(Of Boolean),
                 addItemsToSpIdx As Action(Of SpatialIndex(Of Integer)),
                 newRFIs As List(Of String),
                 ByRef md As TiffAssist.TiffMetadata(Of Single))

        If prog Is Nothing Then prog = ProgressReporter.None

        Dim count As Integer = 0
        Dim rfiCount = RasterFilesInfo.Count

        If checkIfCancelled.Invoke Then Return

        For Each rfi In RasterFilesInfo

            Dim cellSize As Double = rfi.CellSize(0)

            Dim filename As String = IO.Path.Combine(IO.Path.GetDirectoryName(rfi.Filename), IO.Path.GetFileNameWithoutExtension(rfi.Filename)) & "_clip"
            filename = filename.Replace(Name & ".", "")
            filename = FileHelpers.GetUniqueFileName(filename, sGeoTiffExtension, Nothing)

            Dim clipExtent = clipArea.IntersectionXY(rfi.Extent)

            If clipExtent Is Nothing Then
                Continue For
            Else
                Dim outputDataCellIndexes As New HashSet(Of Integer)
                Dim outputBufferCellIndexes As New HashSet(Of Integer)

                Dim appliedRaster As RasterM = rfi.TileRasters(0)
                Dim rasterSpIdx As New SpatialIndex(Of Integer)(appliedRaster)

                'Add applied structures' cells
                'Paint Tile Rasters with elevation (Modifications)
                addItemsToSpIdx.Invoke(rasterSpIdx)

                Dim firstOutputDataColIndex As Integer = Integer.MaxValue
                Dim lastOutputDataColIndex As Integer = Integer.MinValue
                Dim firstOutputDataRowIndex As Integer = Integer.MaxValue
                Dim lastOutputDataRowIndex As Integer = Integer.MinValue

                Dim ol As Double = Double.MaxValue
                Dim ot As Double = Double.MinValue

                For r = 0 To appliedRaster.Rows - 1
                    For c = 0 To appliedRaster.Cols - 1
                        Dim cellIndex As Integer = appliedRaster.CellIndex(r, c)
                        Dim cellExtent As Extent = appliedRaster.CellExtent(cellIndex)
                        Dim resultAtCell As List(Of Integer) = rasterSpIdx.GetElements(CType(cellExtent.CenterPoint, IExtent), True)
                        If resultAtCell.Count > 0 Then
                            If c < firstOutputDataColIndex Then firstOutputDataColIndex = c
                            If c > lastOutputDataColIndex Then lastOutputDataColIndex = c
                            If r < firstOutputDataRowIndex Then firstOutputDataRowIndex = r
                            If r > lastOutputDataRowIndex Then lastOutputDataRowIndex = r

                            If cellExtent.MinX < ol Then ol = cellExtent.MinX
                            If cellExtent.MaxY > ot Then ot = cellExtent.MaxY

                            outputDataCellIndexes.Add(cellIndex)
                        End If
                    Next
                Next

                For r = firstOutputDataRowIndex To lastOutputDataRowIndex
                    For c = firstOutputDataColIndex To lastOutputDataColIndex
                        Dim cellIndex As Integer = appliedRaster.CellIndex(r, c)
                        If Not outputDataCellIndexes.Contains(cellIndex) Then
                            outputBufferCellIndexes.Add(cellIndex)
                            outputDataCellIndexes.Add(cellIndex)
                        End If
                    Next
                Next

                Dim outputIndexes As List(Of Integer) = (From cellIndex In outputDataCellIndexes Order By cellIndex).ToList

                Dim t As Integer = 256
                Dim outputRows As Integer = (lastOutputDataRowIndex - firstOutputDataRowIndex + 1) * t
                Dim outputCols As Integer = (lastOutputDataColIndex - firstOutputDataColIndex + 1) * t
                Dim or_ As Double = ol + outputCols * cellSize
                Dim ob As Double = ot - outputRows * cellSize

                If or_ > rfi.Extent.MaxX Then
                    Dim redu As Double = or_ - rfi.Extent.MaxX
                    outputCols -= CInt(redu / cellSize)
                End If

                If ob < rfi.Extent.MinY Then
                    Dim redu As Double = rfi.Extent.MinY - ob
                    outputRows -= CInt(redu / cellSize)
                End If

                If md Is Nothing Then
                    md = New TiffAssist.TiffMetadata(Of Single)(NoData, RoundTo.None)
                    md.DataType = DataType
                    md.DataUnits = DataUnits

                    If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                        md.Rounding = RoundTo.Millimeters7
                    Else
                        md.Rounding = RoundTo.Feet5
                    End If
                    md.TileHeight = t
                    md.TileWidth = t
                End If

                prog.ReportMessage($"Exporting Terrain {count + 1}/{rfiCount}")

                Dim readers As New Dictionary(Of String, TiffBinaryReader.TiffFile)
                readers.Add(rfi.Filename, New TiffBinaryReader.TiffFile(rfi.Filename, Nothing))

                newRFIs.Add(filename)

                Throw New NotImplementedException("Need to migrate tiffassist method here")
            End If

            count += 1

        Next

    End Sub
    Private Sub CopyTerrainModificationsToTerrainLayer(other As TerrainLayer)

        If other.Modifications.AllModifiers.Count = 0 AndAlso Not other.Nodes.Contains(other.Modifications) Then
            other.Nodes.Insert(0, other.Modifications)
        End If
        other.Modifications.CopyModificationsFrom(New IElevationModificationLayer() {Modifications})
        other.Modifications.WriteModificationsToHDF()

    End Sub

    ''' <summary>
    ''' Writes the whole terrain, resampled at cellSize, into one tiled float GeoTIFF, then adds a
    ''' histogram, georeferencing and overviews. Default metadata uses 256-cell tiles and the
    ''' rounding chosen for the current unit system.
    ''' </summary>
    Public Sub ExportResampleToSingleFile(newFilename As String, cellSize As Double, Optional md As TiffAssist.TiffMetadata(Of Single) = Nothing, Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None

        Dim ext As Extent = Extent
        ' For example, an extent 1,000 wide and 600 high at cell size 2 gives 500 columns and 300
        ' rows.
        Dim rowCount As Integer = Math.Ceiling(ext.Height / cellSize)
        Dim colCount As Integer = Math.Ceiling(ext.Width / cellSize)

        Dim tileSize As Integer = 256
        Dim fromX As Double = Extent.MinX
        Dim fromY As Double = Extent.MaxY

        If md Is Nothing Then
            md = New TiffAssist.TiffMetadata(Of Single)(NoData, RoundTo.None)
            md.DataType = DataType
            md.DataUnits = DataUnits

            If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                md.Rounding = RoundTo.Millimeters7
            Else
                md.Rounding = RoundTo.Feet5
            End If
            md.TileHeight = tileSize
            md.TileWidth = tileSize
        End If

        prog.ReportMessage("Exporting Terrain")

        Using ftw As New TiffAssist.FloatTiffWriter(newFilename, colCount, rowCount, True, md, "", True)
            Dim numTilesWide As Integer = ftw.GetNumTilesWide
            Dim numTilesTall As Integer = ftw.GetNumTilesTall
            Dim totalTiles As Integer = numTilesWide * numTilesTall

            ' The tile grid can reach past the extent; for example, 2 tiles wide at cell size 2
            ' puts maxX at fromX + 1,024.
            Dim maxX As Double = fromX + numTilesWide * cellSize * tileSize
            Dim minY As Double = fromY - numTilesTall * cellSize * tileSize

            ' Each cell of r is one output tile, and SetCellTileRasterM gives that tile's own 256
            ' × 256 raster.
            Dim r As New RasterM(numTilesTall, numTilesWide, maxX, fromX, fromY, minY)
            Dim tileRaster As New RasterM()
            Dim values() As Single = Nothing
            For rN = 0 To numTilesTall - 1
                For cN = 0 To numTilesWide - 1
                    Dim tN = r.CellIndex(rN, cN)
                    r.SetCellTileRasterM(tN, tileSize, tileRaster)
                    ' Each tile goes through the layer's Resample, so stitches and modifications
                    ' are included; values is reused between tiles.
                    Resample(tileRaster, values)
                    ftw.WriteTile(tN, values)
                    prog.ReportProgress(CInt(100 * (tN + 1) / totalTiles))
                Next
            Next
        End Using

        prog.ReportMessage("Exporting Terrain (creating histogram)")

        AddHistogram(newFilename, Nothing, Nothing)

        prog.ReportMessage("Exporting Terrain (adding overlays)")

        AddSRSGeorefAddo(newFilename, colCount, rowCount, fromX, fromY, cellSize, False, Nothing, Nothing, Nothing)

        prog.ReportMessage("Terrain Export (complete)")

    End Sub

    Public Sub GenerateContours(sender As Object, e As EventArgs)

        Dim top, bottom As Double

        Dim levelCount As Integer = 0

        If Double.TryParse(InputBox("Enter Top value"), top) AndAlso Double.TryParse(InputBox("Enter Bottom value"), bottom) Then
            Dim bandLayer As New PolygonFeatureLayer("Contour Band")
            ContourBand(bandLayer, top, bottom, levelCount)
            SharedData.RasMapper.StatusMessageAdd("Contour band generation time: " & Utilities.Form.MillisecondsToString(levelCount), False)
            SharedData.RasMapper.MapLayersGroup.Nodes.Add(bandLayer)
            bandLayer.Checked = True
        End If

    End Sub

    Public Sub ContourBand(layer As PolygonFeatureLayer, rangeHi As Double, rangelo As Double, ByRef ProcessTimeMS As Integer)

        Dim ProcessTimeStart As Integer = Environment.TickCount
        Try
            ProcessTimeMS = Environment.TickCount - ProcessTimeStart
        Catch ex As Exception
            'Nothing to do
        End Try
        Throw New NotImplementedException()

    End Sub

    ''' <summary>
    ''' Renames the terrain HDF and its TIFF files; tiffFilenameMap maps old TIFF file names to new
    ''' ones in the terrain's folder. All checks run before anything changes: each old file must
    ''' exist, no new name may exist, and each old name must match a group under the Terrain group.
    ''' Then each matching group gets a new File attribute and name, the HDF is moved, its VRT
    ''' deleted, and the TIFFs moved.
    ''' </summary>
    Public Sub Rename(newTerrainName As String, tiffFilenameMap As Dictionary(Of String, String), updateLayerName As Boolean)

        'Assumes that we've determined that we're okay to proceed with the renaming via VerifyExpectedFiles
        Dim terPath As String = IO.Path.GetDirectoryName(SourceFilename)

        'First, ensure that all the filenames and their hdf5 counterparts in the Terrain filename are accounted for
        For Each kvp In tiffFilenameMap
            If Not IO.File.Exists(IO.Path.Combine(terPath, kvp.Key)) Then
                Throw New IO.FileNotFoundException($"{kvp.Key} wasn't found in {terPath}")
            End If
            If IO.File.Exists(IO.Path.Combine(terPath, kvp.Value)) Then
                Throw New ArgumentException($"{kvp.Value} already exists in {terPath}")
            End If
        Next

        If updateLayerName Then
            Name = IO.Path.GetFileNameWithoutExtension(newTerrainName)
        End If

        Using hr As New H5Assist.VB.H5Reader(SourceFilename)
            If Not hr.ExistsAsGroup(sTerrainFolder) Then
                Throw New Exception("Malformed terrain file.")
            End If

            Dim groupNames = hr.GetGroupNames(sTerrainFolder)

            For Each kvp In tiffFilenameMap
                If Not groupNames.Contains(IO.Path.GetFileNameWithoutExtension(kvp.Key)) Then
                    Throw New ArgumentException("Requested filenames don't match terrain file references.")
                End If

            Next


        End Using

        Using hw As New H5Assist.VB.H5Writer(SourceFilename)
            Dim groupNames = hw.GetGroupNames(sTerrainFolder)
            For Each sName In groupNames
                Dim newTiffName As String = ""
                ' A group is renamed when its name plus the GeoTIFF extension is a key of the map,
                ' so group "a" matches key "a" followed by that extension.
                If tiffFilenameMap.TryGetValue(sName & sGeoTiffExtension, newTiffName) Then
                    Dim oldPath As String = sTerrainFolder & "/" & sName
                    Dim newHDFname As String = IO.Path.GetFileNameWithoutExtension(newTiffName)
                    Dim newPath As String = sTerrainFolder & "/" & newHDFname
                    hw.WriteAttribute(oldPath, "File", newTiffName)
                    hw.RenameGroup(oldPath, newPath)
                End If
            Next
        End Using

        ' ".hdf" is appended when missing.
        If Not newTerrainName.EndsWith(".hdf") Then
            newTerrainName &= ".hdf"
        End If

        IO.File.Move(SourceFilename, IO.Path.Combine(terPath, newTerrainName))
        ' The VRT named after the old HDF is deleted; ReadRasterFilesInfo builds a VRT when none
        ' exists.
        IO.File.Delete(SourceFilename.Replace(".hdf", ".vrt"))

        For Each kvp In tiffFilenameMap
            IO.File.Move(IO.Path.Combine(terPath, kvp.Key), IO.Path.Combine(terPath, kvp.Value))
        Next

    End Sub

    ''' <summary>
    ''' VRT path sharing the HDF's name.
    ''' </summary>
    Public ReadOnly Property VRTFilename As String
        Get
            Return IO.Path.ChangeExtension(SourceFilename, ".vrt")
        End Get
    End Property

    ''' <summary>
    ''' For example, "terrain.hdf" gives "terrain.tiles.db", since ChangeExtension adds the dot.
    ''' </summary>
    Public ReadOnly Property TileDatabaseFilename As String
        Get
            Return IO.Path.ChangeExtension(SourceFilename, "tiles.db")
        End Get
    End Property

    ''' <summary>
    ''' False when the HDF or any raster file is missing.
    ''' </summary>
    Public Overrides Function AllSourceFilesExist() As Boolean
        If Not IO.File.Exists(SourceFilename) Then Return False
        Dim rfi As RasterFileInfo() = RasterFilesInfo
        If rfi.Any(Function(n) Not IO.File.Exists(n.Filename)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The HDF, its VRT and every raster file, whether or not they exist.
    ''' </summary>
    Public Overrides Function GetAllSourceFiles() As List(Of String)
        Dim pFiles As New List(Of String)
        pFiles.Add(SourceFilename)
        pFiles.Add(VRTFilename)
        For Each rfi As RasterFileInfo In RasterFilesInfo()
            pFiles.Add(rfi.Filename)
        Next
        Return pFiles
    End Function

    ''' <summary>
    ''' When the Terrain group is an external link, the raster files are removed from the base list.
    ''' </summary>
    Public Overrides Function GetAllVirtualizingFiles() As List(Of String)
        Dim hdf5VirtuFilePaths = MyBase.GetAllVirtualizingFiles()
        Using hr As New H5Assist.VB.H5Reader(SourceFilename)
            If hr.PathIsExternalLink(sTerrainFolder) Then
                For Each rfi As RasterFileInfo In RasterFilesInfo()
                    hdf5VirtuFilePaths.Remove(rfi.Filename)
                Next
            End If
        End Using
        Return hdf5VirtuFilePaths
    End Function


    ''' <summary>
    ''' Finds other terrains whose Terrain group is an external link to this file, compared by file
    ''' name only, and then, recursively, the terrains linking to those.
    ''' </summary>
    Public Overrides Function GetLayersThatDependOnMe() As List(Of Layer)
        Dim dep As New List(Of Layer)
        If SharedData.RasMapper IsNot Nothing Then

            Dim terGrp As TerrainsGroup = SharedData.RasMapper.TerrainsGroup
            For Each item As TerrainLayer In terGrp.Nodes

                If item IsNot Me AndAlso Not dep.Contains(item) Then
                    Using hr As New H5Assist.VB.H5Reader(item.SourceFilename)
                        Dim linkFn As String = ""
                        Dim linkPath As String = ""
                        If hr.TryGetExternalLinkValue(TerrainLayer.sTerrainFolder, linkFn, linkPath) Then
                            If linkFn = IO.Path.GetFileName(SourceFilename) Then
                                dep.Add(item)
                                dep.AddRange(item.GetLayersThatDependOnMe)
                            End If
                        End If
                    End Using
                End If
            Next
        End If

        Return dep
    End Function

    ''' <summary>
    ''' Adds the dependencies of the terrain this one links to. The link's file name is resolved
    ''' against the HDF's folder by switching the process's current directory for the GetFullPath
    ''' call and switching it back.
    ''' </summary>
    Public Overrides Function GetDependencyFiles() As List(Of String)
        Dim dep As New HashSet(Of String)(MyBase.GetDependencyFiles)
        Using hr As New H5Assist.VB.H5Reader(SourceFilename)
            Dim linkFn As String = ""
            Dim linkPath As String = ""
            If hr.TryGetExternalLinkValue(TerrainLayer.sTerrainFolder, linkFn, linkPath) Then
                'Get Path name from SourceFilename
                Dim cd = IO.Directory.GetCurrentDirectory() 'Save this
                IO.Directory.SetCurrentDirectory(IO.Path.GetDirectoryName(SourceFilename))
                Dim relPath As String = IO.Path.GetFullPath(linkFn) 'This should make the path absolute.
                IO.Directory.SetCurrentDirectory(cd)
                If IO.File.Exists(relPath) Then
                    ' A temporary layer is built on the linked file only to collect its
                    ' dependencies.
                    Dim tlr As New TerrainLayer(TerrainLayer.sTerrainFolder, relPath)
                    dep.AddRange(tlr.GetDependencyFiles)
                End If
            End If
        End Using

        Return dep.ToList
    End Function

    ''' <summary>
    ''' Triggers the file read when neither histogram nor records exist; otherwise it returns what
    ''' is there, which can be Nothing.
    ''' </summary>
    Public Function SurfaceHistogram() As Histogram
        If _histogram Is Nothing AndAlso _rasterFilesInfo Is Nothing Then
            ReadRasterFilesInfo()
        End If
        Return _histogram
    End Function

    ''' <summary>
    ''' Rounding description of a GeoTIFF; "(na)" for other extensions, for BigTIFF files, or when
    ''' reading the metadata fails.
    ''' </summary>
    Public Shared Function TiffFileRoundingPrecision(filename As String) As String
        Dim defaultRounding As String = "(na)"
        If IO.Path.GetExtension(filename).ToLower = sGeoTiffExtension Then
            If TiffAssist.TiffBase.IsBigTiff(filename) Then
                Return defaultRounding
            Else
                Using ft As New TiffAssist.FloatTiffReader(filename)
                    Try
                        Return TiffAssist.TiffBase.GetDescription(ft.GetTiffMetadata(0).Rounding)
                    Catch ex As Exception
                        'Nothing to do
                    End Try
                End Using
            End If
        End If
        Return defaultRounding
    End Function

    ''' <summary>
    ''' Holds one tile with its perimeter merged into a 257 × 257 grid, so each render block can
    ''' read its four corner values. Call SetRaster, then SetTile, before SetRenderBlock; the
    ''' buffers are sized for 256-cell tiles.
    ''' </summary>
    Public Class RenderTileData
        Private _hr As H5Assist.VB.H5Reader
        Private _tr As TiffAssist.FloatTiffReader
        Private _rfi As RasterFileInfo
        Private _tileRaster As New RasterM
        Private _tileValues() As Single
        Private _mask(,) As Byte
        Private _perimeterValues(,) As Single
        Public TileWithPerimeterRaster As RasterM
        Public TileWithPerimeterValues() As Single
        Private _tileWithPerimeterMask() As Boolean
        Public IsTileCompletelyMasked As Boolean = False
        Private _valueA As Single
        Private _valueB As Single
        Private _valueC As Single
        Private _valueD As Single
        Private _valueE As Single

        Public Sub New(hr As H5Assist.VB.H5Reader)
            _hr = hr
            Dim tileSize As Integer = 256
            ReDim _tileValues(tileSize * tileSize - 1)
            ReDim _mask(0, tileSize * tileSize - 1)
            ' 513 perimeter values: 256 plus 257.
            ReDim _perimeterValues(0, tileSize * 2)
            Dim extendedCount As Integer = (tileSize + 1) * (tileSize + 1)
            ReDim TileWithPerimeterValues(extendedCount - 1)
            ReDim _tileWithPerimeterMask(extendedCount - 1)
        End Sub

        Public Sub SetRaster(tr As TiffAssist.FloatTiffReader, rfi As RasterFileInfo)
            _tr = tr
            _rfi = rfi
        End Sub

        ''' <summary>
        ''' Loads a tile and returns False without reading when it has no data. Otherwise it reads
        ''' values, mask and perimeter, merges them into TileWithPerimeterValues, and sets to NoData
        ''' every extended value not marked by the mask.
        ''' </summary>
        Public Function SetTile(pyramidLevel As Integer, tileIdx As Integer) As Boolean
            If Not _rfi.TileHasAnyData(pyramidLevel)(tileIdx) Then
                Return False
            End If

            _rfi.TileRasters(pyramidLevel).SetCellTileRasterM(tileIdx, _rfi.TileSize(pyramidLevel), _tileRaster)
            ' The extended raster adds one column and one row to the tile.
            TileWithPerimeterRaster = _tileRaster.ExtendRaster(0, 1, 0, 1)
            _tr.GetTile(pyramidLevel, tileIdx, _tileValues)
            Dim groupPath As String = _rfi.Groupname & "/" & Format(pyramidLevel)
            _hr.ReadRows(groupPath & "/Mask", tileIdx, 1, _mask)
            _hr.ReadRows(groupPath & "/Perimeter", tileIdx, 1, _perimeterValues)
            Geospatial.Terrain.Raster.CombineTileWithPerim(_tileValues, _perimeterValues, 256, 256, TileWithPerimeterValues)
            ArraySetAllVB(_tileWithPerimeterMask, False)

            ' Each data cell marks the four grid points at its corners: its own index, the next,
            ' and the two in the next extended row; for example, tile cell (0, 0) marks extended
            ' 0, 1, 257 and 258.
            Dim maskIdx As Integer = 0
            Dim extendedIdx As Integer = 0
            For row = 0 To _tileRaster.Rows - 1
                For col = 0 To _tileRaster.Cols - 1
                    If (_mask(0, maskIdx) And 1) > 0 Then
                        _tileWithPerimeterMask(extendedIdx) = True
                        _tileWithPerimeterMask(extendedIdx + 1) = True
                        _tileWithPerimeterMask(extendedIdx + TileWithPerimeterRaster.Cols) = True
                        _tileWithPerimeterMask(extendedIdx + TileWithPerimeterRaster.Cols + 1) = True
                    End If
                    maskIdx += 1
                    extendedIdx += 1
                Next
                ' Skips the extra column so that tile row r starts at r × 257 in the extended
                ' grid.
                extendedIdx += 1
            Next

            ' Stays True only when no extended value was kept.
            IsTileCompletelyMasked = True
            For i = 0 To TileWithPerimeterValues.Count - 1
                If Not _tileWithPerimeterMask(i) Then
                    TileWithPerimeterValues(i) = NoData
                Else
                    IsTileCompletelyMasked = False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Loads a block's four corner values and their mean into the fields; returns False when
        ''' the block's cell has no data.
        ''' </summary>
        Public Function SetRenderBlock(rbRow As Integer, rbCol As Integer) As Boolean
            If (_mask(0, _tileRaster.CellIndex(rbRow, rbCol)) And 1) = 0 Then
                Return False
            End If

            ' A is at the block's own index, B the next column, D the next row, and C diagonal to
            ' A; for example, corners 10, 12, 14 and 16 give E = 13.
            Dim cellIdx As Integer = TileWithPerimeterRaster.CellIndex(rbRow, rbCol)
            _valueA = TileWithPerimeterValues(cellIdx)
            _valueB = TileWithPerimeterValues(cellIdx + 1)
            _valueC = TileWithPerimeterValues(cellIdx + TileWithPerimeterRaster.Cols + 1)
            _valueD = TileWithPerimeterValues(cellIdx + TileWithPerimeterRaster.Cols)
            _valueE = (_valueA + _valueB + _valueC + _valueD) * 0.25F
            Return True
        End Function
    End Class

End Class
